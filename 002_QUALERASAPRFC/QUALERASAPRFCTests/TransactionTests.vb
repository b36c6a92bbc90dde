''' <summary>
''' Checks that writes through STFC_WRITE_TO_TCPIC follow transactions. WriteLines sends its lines
''' in one call, BeginTransaction opens a unit, and RollbackTransaction or CommitTransaction ends it
''' before TCPIC is read back. The second test lets the call chain BAPI_TRANSACTION_COMMIT by itself
''' through AfterCall.
''' </summary>
Public Class TransactionTests
    Inherits StandIn

    Private Shared Sub WriteLines(ByVal conn As Connection, ByVal ParamArray lines As String())
        Dim rfc As RFC = conn.RFCs("STFC_WRITE_TO_TCPIC").Clone
        For Each line As String In lines
            rfc.Tables("TCPICDAT").Add(New String() {"LINE"}, New Object() {line})
        Next
        rfc.CallReceive()
    End Sub

    <Fact>
    Public Sub RowsSentInATableAreCommittedOrRolledBack()
        Using conn As Connection = Logon()
            conn.BeginTransaction()
            WriteLines(conn, "rolled back")
            Assert.True(conn.RollbackTransaction())
            conn.BeginTransaction()
            WriteLines(conn, "first", "second")
            Assert.True(conn.CommitTransaction(True))
            Assert.True(conn.IsConnected)
            ' Only the two committed lines are found, and the rolled-back line is gone.
            Dim t As Table = conn.GetTable("TCPIC")
            Assert.Equal(2, t.RecordCount)
            Assert.Equal("first", t.Fields("LINE").Value)
        End Using
    End Sub

    <Fact>
    Public Sub AfterCallCommitChainsTheCommit()
        Using conn As Connection = Logon()
            Dim rfc As RFC = conn.RFCs("STFC_WRITE_TO_TCPIC").Clone
            rfc.AfterCall = RFC.AfterCallEnum.AfterCallCommit
            ' Choosing AfterCallCommit sets NextRFC to the commit function.
            Assert.Equal("BAPI_TRANSACTION_COMMIT", rfc.NextRFC.Name)
            rfc.Tables("TCPICDAT").Add(New String() {"LINE"}, New Object() {"kept"})
            rfc.CallReceive()
            ' Ending the context rolls back only what was not committed.
            Assert.True(conn.CleanupContext())
            Assert.Equal(1, conn.GetTable("TCPIC", "LINE = 'kept'").RecordCount)
        End Using
    End Sub

End Class
