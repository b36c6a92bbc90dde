Imports System.IO
Imports Mono.Data.Sqlite

''' <summary>
''' A fresh job database, built from the schema that ships with the replicator, and the SAP logon
''' settings saved for it; the replicator's own SAP logon is opened behind the licence check.
''' </summary>
Public MustInherit Class JobStore
    Inherits StandIn

    Protected ReadOnly Jobs As New Factory

    Protected Sub New()
        Dim database As String = Path.Combine(Folder, "jobs.db")
        Environment.SetEnvironmentVariable("QUALERA_SQL_DB", database)
        Using conn As New SqliteConnection("Data Source=" & database)
            conn.Open()
            Using cmd As New SqliteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "saprReplicator.sql")), conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Settings("DEVELOPER", "Secret1").SaveSettings("SAP", "SAP")
    End Sub

    Protected Sub Execute(ByVal sql As String)
        Using conn As New SqliteConnection("Data Source=" & Environment.GetEnvironmentVariable("QUALERA_SQL_DB"))
            conn.Open()
            Using cmd As New SqliteCommand(sql, conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Friend Shared Function LoggedOn(ByVal rep As Replicator) As Replicator
        Open(rep.SapConnection)
        Assert.True(rep.SapConnection.IsConnected)
        Return rep
    End Function

End Class
