''' <summary>
''' Runs function calls over a logged-on connection. An RFC object comes from conn.RFCs with its
''' interface already filled in. The test sets its exports and table rows, CallReceive sends them,
''' and the imports and tables are read afterwards. Further tests cover exception texts and optional
''' flags taken from the interface, an unknown function name, and structure definitions read from
''' the dictionary with their field layout.
''' </summary>
Public Class FunctionCallTests
    Inherits StandIn

    <Fact>
    Public Sub CallReceiveSendsTheExportsAndFillsImportsAndTables()
        Using conn As Connection = Logon()
            Dim rfc As RFC = conn.RFCs("STFC_STRUCTURE")
            Assert.True(rfc.Exports.Exists("IMPORTSTRUCT"))
            Assert.True(rfc.Imports.Exists("ECHOSTRUCT"))
            ' The native size of ECHOSTRUCT is already known from its definition, before any value
            ' is set.
            Assert.Equal(143, rfc.Imports("ECHOSTRUCT").InternalLength)
            With rfc.Exports("IMPORTSTRUCT").Fields
                .Item("RFCFLOAT").Value = 2.5
                .Item("RFCCHAR1").Value = "A"
                ' RFCINT2 and RFCINT1 are set from Integer values, but they come back as Short and
                ' Byte, matching their native widths.
                .Item("RFCINT2").Value = -300
                .Item("RFCINT1").Value = 200
                .Item("RFCINT4").Value = 123456
                .Item("RFCHEX3").Value = New Byte() {1, 2, 255}
                ' RFCTIME is set from text and read back as a TimeSpan, while RFCDATE goes in and
                ' comes out as a Date.
                .Item("RFCTIME").Value = "123456"
                .Item("RFCDATE").Value = New Date(2024, 2, 29)
                .Item("RFCDATA1").Value = "hello"
            End With
            ' One row is sent. The function reports one row received, yet the table is expected to
            ' come back holding two.
            rfc.Tables("RFCTABLE").Add(New String() {"RFCCHAR2"}, New Object() {"ZZ"})
            Assert.True(rfc.CallReceive())
            With rfc.Imports("ECHOSTRUCT").Fields
                Assert.Equal(2.5, .Item("RFCFLOAT").Value)
                Assert.Equal("A", .Item("RFCCHAR1").Value)
                Assert.Equal(CShort(-300), .Item("RFCINT2").Value)
                Assert.Equal(CByte(200), .Item("RFCINT1").Value)
                Assert.Equal(123456, .Item("RFCINT4").Value)
                Assert.Equal(New Byte() {1, 2, 255}, .Item("RFCHEX3").Value)
                Assert.Equal(New TimeSpan(12, 34, 56), .Item("RFCTIME").Value)
                Assert.Equal(New Date(2024, 2, 29), .Item("RFCDATE").Value)
                Assert.Equal("hello", .Item("RFCDATA1").Value)
            End With
            Assert.Contains("Rows received: 1", CStr(rfc.Imports("RESPTEXT").Value))
            Assert.Equal(2, rfc.Tables("RFCTABLE").RecordCount)
        End Using
    End Sub

    <Fact>
    Public Sub TheInterfaceComesFromSapWithItsExceptionTexts()
        Using conn As Connection = Logon()
            Dim rfc As RFC = conn.RFCs("STFC_CONNECTION")
            ' STFC_CONNECTION has a single export, REQUTEXT, declared with a length of 255.
            Assert.Equal(1, rfc.Exports.Count)
            Assert.Equal(255, rfc.Exports("REQUTEXT").Length)
            Assert.True(rfc.Imports.Exists("ECHOTEXT") AndAlso rfc.Imports.Exists("RESPTEXT"))
            rfc.Exports("REQUTEXT").Value = "Hello"
            rfc.CallReceive()
            Assert.Equal("Hello", rfc.Imports("ECHOTEXT").Value)
            ' RESPTEXT names the user of the logon.
            Assert.Contains("User: DEVELOPER", CStr(rfc.Imports("RESPTEXT").Value))
            ' Blank exception texts are told apart by the dictionary: one without a text there
            ' gets its own name.
            With conn.RFCs("SUSR_LOGIN_CHECK_RFC").Exceptions
                Assert.Equal("", .Item("PASSWORD_EXPIRED").Text)
                Assert.Equal("WAIT", .Item("WAIT").Text)
            End With
            ' The optional flag of an export is also taken from the interface.
            Assert.True(conn.RFCs("RFC_READ_TABLE").Exports("ROWCOUNT").IsOptional)
        End Using
    End Sub

    <Fact>
    Public Sub AnUnknownFunctionIsAnAbapException()
        Using conn As Connection = Logon()
            ' Asking the collection for a missing function throws at once, with the ABAP exception
            ' name as its message.
            Dim ex As RFCException = Assert.Throws(Of RFCException)(Function() conn.RFCs("Z_NO_SUCH_FUNCTION"))
            Assert.Equal("FU_NOT_FOUND", ex.Message)
        End Using
    End Sub

    <Fact>
    Public Sub StructuresGiveTheDictionaryFields()
        Using conn As Connection = Logon()
            Dim mara As [Structure] = conn.Structures("MARA")
            Assert.Equal(6, mara.Fields.Count)
            With mara.Fields("BRGEW")
                Assert.Equal(RfcDataTypeEnum.TYPP, .DataType)
                ' The 13 digits of BRGEW take 7 packed bytes. Since 36 + 7 = 43, the structure's
                ' internal length checked below, BRGEW ends the structure.
                Assert.Equal(13, .Length)
                Assert.Equal(7, .InternalLength)
                Assert.Equal(36, .Offset)
                Assert.Equal(3, .Decimals)
                Assert.False(.IsKey)
            End With
            ' The key flag and the check table come from the dictionary along with the layout.
            Assert.True(mara.Fields("MATNR").IsKey)
            Assert.Equal("T134", mara.Fields("MTART").SapCheckTable)
            Assert.Equal(43, mara.InternalLength)
            Assert.NotEqual(0, mara.TypeHandle)
            ' An unknown structure name throws, with NOT_FOUND as the message.
            Dim ex As RFCException = Assert.Throws(Of RFCException)(Function() conn.Structures("NO_SUCH_STRUCTURE"))
            Assert.Equal("NOT_FOUND", ex.Message)
        End Using
    End Sub

End Class
