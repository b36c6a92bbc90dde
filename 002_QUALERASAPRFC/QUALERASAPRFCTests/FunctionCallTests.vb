Public Class FunctionCallTests
    Inherits StandIn

    <Fact>
    Public Sub CallReceiveSendsTheExportsAndFillsImportsAndTables()
        Using conn As Connection = Logon()
            Dim rfc As RFC = conn.RFCs("STFC_STRUCTURE")
            Assert.True(rfc.Exports.Exists("IMPORTSTRUCT"))
            Assert.True(rfc.Imports.Exists("ECHOSTRUCT"))
            Assert.Equal(143, rfc.Imports("ECHOSTRUCT").InternalLength)
            With rfc.Exports("IMPORTSTRUCT").Fields
                .Item("RFCFLOAT").Value = 2.5
                .Item("RFCCHAR1").Value = "A"
                .Item("RFCINT2").Value = -300
                .Item("RFCINT1").Value = 200
                .Item("RFCINT4").Value = 123456
                .Item("RFCHEX3").Value = New Byte() {1, 2, 255}
                .Item("RFCTIME").Value = "123456"
                .Item("RFCDATE").Value = New Date(2024, 2, 29)
                .Item("RFCDATA1").Value = "hello"
            End With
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

End Class
