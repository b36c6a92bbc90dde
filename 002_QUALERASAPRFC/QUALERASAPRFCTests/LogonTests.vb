Imports QUALERA.License

Public Class LogonTests
    Inherits StandIn

    <Fact>
    Public Sub LogonReportsThePartnerAnswersPingsAndDisconnects()
        ' Logon opens the session directly. Its attributes describe the partner system, and it
        ' answers a ping until Disconnect closes it.
        Using conn As Connection = Logon()
            Assert.Equal("620", conn.Attributes.PartnerSystemRelease)
            Assert.Equal("NSP", conn.Attributes.R3SystemName)
            Assert.Equal("100", conn.Attributes.Client)
            Assert.Equal("DEVELOPER", conn.Attributes.User)
            Assert.True(conn.ConnectionProps.Ping())
            conn.Disconnect()
            Assert.False(conn.IsConnected)
        End Using
    End Sub

    ''' <summary>
    ''' A load-balanced logon needs the message server, the system name and the group. Only NSP is
    ''' expected to open; any other name fails with a communication error.
    ''' </summary>
    <Theory>
    <InlineData("NSP", True)>
    <InlineData("QAS", False)>
    Public Sub ALoadBalancedLogonGoesToTheSystemNamed(ByVal system As String, ByVal opens As Boolean)
        Using conn As Connection = Settings("DEVELOPER", "Secret1")
            conn.ConnectionType = Connection.RfcConnectionType.RfcConnTypeLoadBalanced
            conn.MessageServerHostName = "localhost"
            conn.R3SystemName = system
            conn.GroupName = "PUBLIC"
            Dim info As Win32.RFC_ERROR_INFO_EX = Open(conn)
            Assert.Equal(opens, conn.IsConnected)
            If opens Then
                Assert.Equal("localhost", conn.Attributes.PartnerHostName)
                Assert.Equal("NSP", conn.Attributes.R3SystemName)
            Else
                Assert.Equal(RfcErrorGroupEnum.RfcErrorCommunication, info.Group)
            End If
        End Using
    End Sub

    <Fact>
    Public Sub AWrongPasswordIsALogonFailureWithTheSystemsMessage()
        Using conn As Connection = Settings("DEVELOPER", "wrong")
            Dim info As Win32.RFC_ERROR_INFO_EX = Open(conn)
            Assert.False(conn.IsConnected)
            ' The exception is built from the returned error information so that its Group and
            ' Message can be checked; the message is the system's own text.
            Dim ex As New RFCException("RfcOpenEx", 0, info.Group, info.Key, info.Message, conn.Attributes, conn.ConnectionProps.CodePageDictionary)
            Assert.Equal(RfcErrorGroupEnum.RfcErrorLogonFailure, ex.Group)
            Assert.Equal("Name or password is incorrect (repeat logon)", ex.Message)
        End Using
    End Sub

    <Fact>
    Public Sub ChangingALogonSettingMakesTheNextConnectReconnect()
        Using conn As Connection = Logon()
            ' Connect returns True while the settings still match the open session. After Language
            ' changes, it must reconnect, meets the licence check, throws and leaves the
            ' connection closed.
            Assert.True(conn.Connect())
            conn.Language = "D"
            Assert.Throws(Of LicenseException)(Function() conn.Connect())
            Assert.False(conn.IsConnected)
        End Using
    End Sub

    <Fact>
    Public Sub ChangePasswordLogsOnWithTheNewPassword()
        Using conn As Connection = Logon()
            ' ChangePassword throws at the licence check, yet the new password is in force
            ' afterwards. Open logs on again, the old password fails and Fresh9 succeeds.
            Assert.Throws(Of LicenseException)(Function() conn.ChangePassword("Fresh9"))
            Open(conn)
            Assert.True(conn.IsConnected)
        End Using
        Assert.Equal(RfcErrorGroupEnum.RfcErrorLogonFailure, Open(Settings("DEVELOPER", "Secret1")).Group)
        Logon("DEVELOPER", "Fresh9").Dispose()
    End Sub

    ''' <summary>
    ''' PasswordExpired asks the system about the logged-on user, and only the EXPIRED user is
    ''' expected to report True.
    ''' </summary>
    <Theory>
    <InlineData("EXPIRED", "Old1", True)>
    <InlineData("DEVELOPER", "Secret1", False)>
    Public Sub PasswordExpiredAsksTheSystem(ByVal user As String, ByVal password As String, ByVal expired As Boolean)
        Using conn As Connection = Logon(user, password)
            Assert.Equal(expired, conn.PasswordExpired)
        End Using
    End Sub

End Class
