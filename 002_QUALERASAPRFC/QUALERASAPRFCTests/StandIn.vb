Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Gives each test its own stand-in SAP database and settings folder, and opens logons behind the
''' licence check the way ConnectionProperties.Connect does after it.
''' </summary>
Public MustInherit Class StandIn
    Implements IDisposable

    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "rfctest-" & Guid.NewGuid().ToString("N"))

    Protected Sub New()
        Directory.CreateDirectory(Folder)
        Environment.SetEnvironmentVariable("RFC_STUB_DB", Path.Combine(Folder, "sap.db"))
        Environment.SetEnvironmentVariable("QUALERA_CONFIG_DIR", Folder)
    End Sub

    Friend Shared Function Settings(ByVal user As String, ByVal password As String) As Connection
        Dim conn As New Connection
        conn.AppServerHostName = "localhost"
        conn.R3SystemNumber = 0
        conn.Client = "100"
        conn.User = user
        conn.Password = password
        conn.Language = "E"
        Return conn
    End Function

    ''' <summary>
    ''' RfcOpenEx with the settings' connection string, then Handle and Attributes, as Connect does
    ''' once the licence check has passed. Returns the error information of a refused logon.
    ''' </summary>
    Friend Shared Function Open(ByVal conn As Connection) As Win32.RFC_ERROR_INFO_EX
        Dim props As ConnectionProperties = conn.ConnectionProps
        Dim info As New Win32.RFC_ERROR_INFO_EX
        props.Handle = Win32.RfcOpenEx(props.ConnectionString, info)
        If props.Handle <> 0 Then
            props.ResetPingTimeout()
            props.Attributes.Refresh(props.Handle)
            props.PartnerSystemRelease = props.Attributes.PartnerSystemRelease
            GetType(ConnectionProperties).GetField("_connectedConnectionString", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(props, props.ConnectionString)
        End If
        Return info
    End Function

    Friend Shared Function Logon(Optional ByVal user As String = "DEVELOPER", Optional ByVal password As String = "Secret1") As Connection
        Dim conn As Connection = Settings(user, password)
        Open(conn)
        Assert.True(conn.IsConnected)
        Return conn
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub

End Class
