Imports System.IO
Imports QUALERA.License

Public Class SettingsTests
    Inherits StandIn

    <Fact>
    Public Sub SavedSettingsLoadIntoANewConnectionWithTheirPasswordEncrypted()
        Using conn As Connection = Settings("DEVELOPER", "Secret1")
            conn.R3SystemNumber = 5
            conn.GatewayServerHostName = "localhost"
            conn.GatewayService = "sapgw05"
            ' The settings are stored under the pair SAPR and JOB1, and no file in the test folder
            ' may hold the password as plain text afterwards.
            conn.SaveSettings("SAPR", "JOB1")
        End Using
        For Each file As String In Directory.GetFiles(Folder)
            Assert.DoesNotContain("Secret1", System.IO.File.ReadAllText(file))
        Next
        Using loaded As New Connection
            loaded.LoadSettings("SAPR", "JOB1")
            Assert.Equal("DEVELOPER", loaded.User)
            Assert.Equal("Secret1", loaded.Password)
            Assert.Equal("100", loaded.Client)
            Assert.Equal(Connection.RfcConnectionType.RfcConnTypeAppServer, loaded.ConnectionType)
            ' The rebuilt string shows the stored values in a fixed order. SYSNR is padded to two
            ' digits, so 5 becomes 05, and the password is decrypted back into PASSWD.
            Assert.Equal("CLIENT=""100"" USER=""DEVELOPER"" PASSWD=""Secret1"" LANG=""E"" LCHECK=""1"" ASHOST=""localhost"" SYSNR=""05"" GWHOST=""localhost"" GWSERV=""sapgw05""", loaded.ConnectionString)
            ' A clone yields the same connection string as its source.
            Dim copy As Connection = CType(loaded.Clone(), Connection)
            Assert.Equal(loaded.ConnectionString, copy.ConnectionString)
        End Using
    End Sub

    <Fact>
    Public Sub UseGlobalPropertiesReadsTheSapEntry()
        Using sapEntry As Connection = Settings("GLOBALUSER", "pw")
            ' The SAP/SAP entry holds the global properties. An entry saved with
            ' UseGlobalProperties takes its user from there on load, so GLOBALUSER replaces
            ' OWNUSER.
            sapEntry.SaveSettings("SAP", "SAP")
        End Using
        Using own As Connection = Settings("OWNUSER", "pw")
            own.UseGlobalProperties = True
            own.SaveSettings("SAPR", "JOB2")
        End Using
        Using loaded As New Connection
            loaded.LoadSettings("SAPR", "JOB2")
            Assert.Equal("GLOBALUSER", loaded.User)
        End Using
    End Sub

    ''' <summary>
    ''' With no ConnectionType stored, LoadSettings infers it. A SAPLogonID gives a SAP Logon
    ''' connection, and a non-empty GroupName gives a load-balanced one using MessageServer. An
    ''' empty GroupName falls back to an application-server connection with an empty ASHOST and
    ''' SYSNR 00.
    ''' </summary>
    <Theory>
    <InlineData("SAPLogonID", "NSP", Connection.RfcConnectionType.RfcConnTypeSAPLogon, " SAPLOGON_ID=""NSP""")>
    <InlineData("GroupName", "PUBLIC", Connection.RfcConnectionType.RfcConnTypeLoadBalanced, " R3NAME=""NSP"" MSHOST=""localhost"" GROUP=""PUBLIC""")>
    <InlineData("GroupName", "", Connection.RfcConnectionType.RfcConnTypeAppServer, " ASHOST="""" SYSNR=""00""")>
    Public Sub AnUnsetConnectionTypeIsInferredFromTheStoredSettings(ByVal name As String, ByVal value As String, ByVal expected As Connection.RfcConnectionType, ByVal tail As String)
        ' The parameters are written straight into the configuration, without a Connection, so the
        ' entry has no ConnectionType.
        Dim conf As New QUALERA.MIS.Configuration("SAPR", "JOB3")
        conf.SetParam("UseGlobalProperties", 0)
        conf.SetParam("MessageServer", "localhost")
        conf.SetParam("ApplicationServer", "NSP")
        conf.SetParam(name, value)
        Using loaded As New Connection
            loaded.LoadSettings("SAPR", "JOB3")
            Assert.Equal(expected, loaded.ConnectionType)
            Assert.EndsWith(tail, loaded.ConnectionString)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectRefusesWhileNoLicenceExists()
        Using conn As Connection = Settings("DEVELOPER", "Secret1")
            ' Without a licence, Connect throws LicenseException, and the connection stays closed.
            Dim ex As LicenseException = Assert.Throws(Of LicenseException)(Function() conn.Connect())
            Assert.StartsWith("No licenses found.", ex.Message)
            Assert.False(conn.IsConnected)
            ' A call connects by itself, and meets the same check each time.
            Dim ping As RFC = conn.RFCs.Add("RFCPING")
            Assert.Throws(Of LicenseException)(Function() ping.CallReceive())
            Assert.Throws(Of LicenseException)(Function() ping.CallReceive())
        End Using
    End Sub

End Class
