''' <summary>
''' Exercises the cursor of a Table built in memory without a logon. Lines creates a two-column
''' table with one row per value, and Column walks it from first to last, joining the LINE values.
''' The tests check that Add moves to the new row and keeps a modified flag per row. They also check
''' that Sort changes both the reading order and which row AbsolutePosition and Remove refer to.
''' </summary>
Public Class TableTests

    Private Shared Function Lines(ByVal conn As Connection, ByVal ParamArray values As String()) As Table
        Dim t As Table = New Tables(conn.ConnectionProps).Add("LINES")
        t.Fields.Add("LINE", RfcDataTypeEnum.TYPC, 4)
        t.Fields.Add("NO", RfcDataTypeEnum.TYPINT, 4)
        For i As Integer = 0 To values.Length - 1
            ' NO records the insertion order starting at 1, so a row can still be identified after
            ' sorting.
            t.Add(New String() {"LINE", "NO"}, New Object() {values(i), i + 1})
        Next
        Return t
    End Function

    Private Shared Function Column(ByVal t As Table) As String
        Dim result As String = ""
        t.MoveFirst()
        Do While Not t.EOF
            result &= CStr(t.Fields("LINE").Value) & ";"
            t.MoveNext()
        Loop
        Return result
    End Function

    <Fact>
    Public Sub AddAppendsARowAndMovesToItWithOnlyWhatIsSetFlagged()
        Using conn As New Connection
            Dim t As Table = Lines(conn, "a", "b", "c")
            t.AbsolutePosition = 2
            t.Add(New String() {"LINE"})
            ' Add appends after the last row whatever the current position, then moves to the new
            ' row.
            Assert.Equal(4, t.AbsolutePosition)
            ' Naming LINE in Add without giving a value leaves it unmodified. The flag belongs to
            ' the row, so it reads False again on the first row.
            Assert.False(t.Fields("LINE").Modified)
            t.Fields("LINE").Value = "d"
            Assert.True(t.Fields("LINE").Modified)
            Assert.False(t.Fields("NO").Modified)
            ' The Value of the field collection is the raw row buffer, as long as the table's
            ' internal length.
            Assert.Equal(t.InternalLength, CType(t.Fields.Value, Byte()).Length)
            t.MoveFirst()
            Assert.False(t.Fields("LINE").Modified)
            Assert.Equal("a;b;c;d;", Column(t))
        End Using
    End Sub

    <Fact>
    Public Sub ASortedTableReadsAndRemovesInSortOrder()
        Using conn As New Connection
            Dim t As Table = Lines(conn, "b", "c", "a", "b")
            t.Sort = "LINE DESC, NO"
            Assert.Equal("c;b;b;a;", Column(t))
            ' Position 3 in the sorted order is the second b, which was added fourth.
            t.AbsolutePosition = 3
            Assert.Equal(4, t.Fields("NO").Value)
            t.Remove()
            Assert.Equal("c;b;a;", Column(t))
            ' A new row takes its place among the others before its values are set.
            t.Sort = "LINE"
            t.Add(New String() {"LINE"}, New Object() {"z"})
            Assert.Equal("z;a;b;c;", Column(t))
        End Using
    End Sub

End Class
