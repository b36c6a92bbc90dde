Imports System.Collections.Generic

Public Class TableReadTests
    Inherits StandIn

    <Fact>
    Public Sub GetTableReturnsTheMatchingRowsTyped()
        Using conn As Connection = Logon()
            ' GetTable reads the rows that match the where clause and returns them as a Table
            ' whose fields show the first row.
            Dim t As Table = conn.GetTable("ZRFC_TYPES", "ID = '0001'")
            Assert.Equal(1, t.RecordCount)
            Assert.Equal("0001", t.Fields("ID").Value)
            ' Date and time columns come back as formatted text, while AMOUNT is a Decimal,
            ' QUANTITY an Integer and RATE a Double.
            Assert.Equal("2024-02-29", t.Fields("ENTRY_DATE").Value)
            Assert.Equal("23:59:59", t.Fields("ENTRY_TIME").Value)
            Assert.Equal(-1234.56D, t.Fields("AMOUNT").Value)
            Assert.Equal(42, t.Fields("QUANTITY").Value)
            Assert.Equal(0.5, t.Fields("RATE").Value)
            Assert.Equal("first", t.Fields("NOTE").Value)
        End Using
    End Sub

End Class

Public Class TableReadRuleTests
    Inherits StandIn

    <Fact>
    Public Sub TheWhereClauseIsRewrittenBeforeItReachesSap()
        Using conn As Connection = Logon()
            ' SPRAS 'DE' becomes 'D', and the MANDT condition is dropped: the system reads the
            ' logon client's rows only.
            Dim t As Table = conn.GetTable("MAKT", "spras = 'DE' and mandt = '200'")
            ' Two rows remain for the logon client, read in the order Pumpe, Ventil.
            Assert.Equal(2, t.RecordCount)
            Dim texts As New List(Of String)
            t.MoveFirst()
            Do While Not t.EOF
                texts.Add(CStr(t.Fields("MAKTX").Value))
                t.MoveNext()
            Loop
            Assert.Equal(New String() {"Pumpe", "Ventil"}, texts.ToArray())
        End Using
    End Sub

    ''' <summary>
    ''' The clause is passed in ABAP form, so EQ, NE and GE work. LIKE compares case-sensitively, so
    ''' 'p%' finds no material while 'P%' finds two texts.
    ''' </summary>
    <Theory>
    <InlineData("T002", "SPRAS EQ 'de'", 1)>
    <InlineData("T002", "SPRAS NE 'D' AND LAISO GE 'EN'", 2)>
    <InlineData("MARA", "MATNR LIKE 'p%'", 0)>
    <InlineData("MAKT", "MAKTX LIKE 'P%'", 2)>
    Public Sub SapTakesAbapComparisonWordsAndCaseSensitiveLike(ByVal table As String, ByVal where As String, ByVal rows As Integer)
        Using conn As Connection = Logon()
            Assert.Equal(rows, conn.GetTable(table, where).RecordCount)
        End Using
    End Sub

    <Fact>
    Public Sub RowSkipsRowCountAndFieldListLimitTheRead()
        Using conn As Connection = Logon()
            ' The field list cuts the columns to three. The two trailing arguments, both 1, skip
            ' the first row and return one row, VALVE-200.
            Dim t As Table = conn.GetTable("MARA", "", "MATNR, ERSDA, BRGEW", 1, 1)
            Assert.Equal(1, t.Count)
            Assert.Equal(3, t.Fields.Count)
            Assert.Equal(1, t.AbsolutePosition)
            Assert.Equal("VALVE-200", t.Fields("MATNR").Value)
            ' CopyToDataTable gives the columns .NET types: ERSDA a Date and BRGEW a Decimal.
            Dim dt As System.Data.DataTable = t.CopyToDataTable()
            Assert.Equal(New Date(2023, 11, 15), dt.Rows(0)("ERSDA"))
            Assert.Equal(0.75D, CDec(dt.Rows(0)("BRGEW")))
            Assert.Equal(GetType(Decimal), dt.Columns("BRGEW").DataType)
        End Using
    End Sub

    ''' <summary>
    ''' A missing table, an unknown field and an incomplete condition each come back as an
    ''' application exception named after the ABAP exception, and the connection stays open.
    ''' </summary>
    <Theory>
    <InlineData("NO_SUCH_TABLE", "", "", "TABLE_NOT_AVAILABLE")>
    <InlineData("MARA", "", "NO_SUCH_FIELD", "FIELD_NOT_VALID")>
    <InlineData("MARA", "MATNR = ", "", "OPTION_NOT_VALID")>
    Public Sub AFailedReadComesBackAsRFCException(ByVal table As String, ByVal where As String, ByVal fields As String, ByVal exception As String)
        Using conn As Connection = Logon()
            Dim ex As RFCException = Assert.Throws(Of RFCException)(Function() conn.GetTable(table, where, fields))
            Assert.Equal(RfcErrorGroupEnum.RfcErrorApplicationException, ex.Group)
            Assert.Equal(exception, ex.Message)
            Assert.True(conn.IsConnected)
        End Using
    End Sub

End Class
