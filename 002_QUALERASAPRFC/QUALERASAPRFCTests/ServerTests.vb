Imports System.Diagnostics
Imports System.IO

Public Class ServerTests
    Inherits StandIn

    ''' <summary>
    ''' Runs the stand-in's SAP caller and returns what it printed.
    ''' </summary>
    Private Shared Function CallFromSap(ByVal ParamArray args As String()) As String
        ' Walks up from the base directory of the tests until the sapcaller program is found next
        ' to it.
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until File.Exists(Path.Combine(dir.FullName, "stubs", "librfc32", "sapcaller"))
            dir = dir.Parent
        Loop
        Dim info As New ProcessStartInfo(Path.Combine(dir.FullName, "stubs", "librfc32", "sapcaller"), String.Join(" ", args))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using p As Process = Process.Start(info)
            ' The output is read to its end before WaitForExit, so a full pipe cannot keep the
            ' caller blocked while the test waits.
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    <Fact>
    Public Sub RegisteredServerAnswersTheCallerWithWhatTheHandlerSets()
        Using client As Connection = Logon()
            Using server As New Server(client)
                ' Accept takes the program ID, the gateway host and the service that the caller
                ' below uses to reach this server.
                server.Accept("-a QUALERA.TEST -g localhost -x sapgw47")
                ' Echo is registered before Start so that the incoming STFC_CONNECTION call finds
                ' a handler.
                server.ServerFunctions.Add("STFC_CONNECTION", "Echo", AddressOf Echo)
                server.Start()
                Dim output As String = CallFromSap("-g", "localhost", "-x", "sapgw47", "-a", "QUALERA.TEST", "-f", "STFC_CONNECTION", "REQUTEXT=ping")
                Assert.True(server.IsRunning)
                ' After Stop and Disconnect the server is no longer running. The caller's printed
                ' output shows the values that Echo set.
                server.Stop()
                server.Disconnect()
                Assert.Contains("ECHOTEXT=ping", output)
                Assert.Contains("RESPTEXT=answered by QUALERA.TEST", output)
                Assert.False(server.IsRunning)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The caller's REQUTEXT arrives as an import of the server, and ECHOTEXT and RESPTEXT are sent
    ''' back as exports.
    ''' </summary>
    Private Shared Function Echo(ByVal sapCall As ServerFunction) As Boolean
        sapCall.Exports("ECHOTEXT").Value = sapCall.Imports("REQUTEXT").Value
        sapCall.Exports("RESPTEXT").Value = "answered by QUALERA.TEST"
        Return True
    End Function

End Class
