' Stand-in for the maker's QUALERA.Data.SQLTools, which can't be had: it runs a command's text and
' parameters (the OleDb stand-in of OleDb.vb) on the SQLite database named by the environment
' variable QUALERA_SQL_DB, through Mono.Data.Sqlite. A database that can't be reached is reported as
' the COM error the callers expect.
Imports System.Data
Imports Mono.Data.Sqlite

Namespace QUALERA.Data

    Public NotInheritable Class SQLTools

        Public Const ServerNotAvailable As Integer = -2147201022

        Public Shared Function ExecuteFillDataTable(ByVal command As QUALERA.OleDbCommand) As DataTable
            Dim path As String = Environment.GetEnvironmentVariable("QUALERA_SQL_DB")
            Dim result As New DataTable
            Try
                Using conn As New SqliteConnection("Data Source=" & path & ";FailIfMissing=True")
                    conn.Open()
                    Using cmd As New SqliteCommand(command.CommandText, conn)
                        For Each p As QUALERA.OleDbParameter In command.Parameters
                            Dim value As New SqliteParameter()
                            value.Value = p.Value
                            cmd.Parameters.Add(value)
                        Next
                        Using adapter As New SqliteDataAdapter(cmd)
                            adapter.Fill(result)
                        End Using
                    End Using
                End Using
            Catch ex As Exception When TypeOf ex Is SqliteException OrElse String.IsNullOrEmpty(path)
                Throw New System.Runtime.InteropServices.COMException("Server Object is not Available: " & ex.Message, ServerNotAvailable)
            End Try
            Return result
        End Function

    End Class

End Namespace
