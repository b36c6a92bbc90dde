Public Class TableReadTests
    Inherits StandIn

    <Fact>
    Public Sub GetTableReturnsTheMatchingRowsTyped()
        Using conn As Connection = Logon()
            Dim t As Table = conn.GetTable("ZRFC_TYPES", "ID = '0001'")
            Assert.Equal(1, t.RecordCount)
            Assert.Equal("0001", t.Fields("ID").Value)
            Assert.Equal("2024-02-29", t.Fields("ENTRY_DATE").Value)
            Assert.Equal("23:59:59", t.Fields("ENTRY_TIME").Value)
            Assert.Equal(-1234.56D, t.Fields("AMOUNT").Value)
            Assert.Equal(42, t.Fields("QUANTITY").Value)
            Assert.Equal(0.5, t.Fields("RATE").Value)
            Assert.Equal("first", t.Fields("NOTE").Value)
        End Using
    End Sub

End Class
