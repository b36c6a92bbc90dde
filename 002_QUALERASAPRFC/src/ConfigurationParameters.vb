''' <summary>
''' Pairs each configuration setting name with a constant of the same prefix ending in Default,
''' grouped by purpose: logon credentials, destination client and language, network addresses, RFC
''' tracing and SAP GUI use, release, multiple logons, SNC, and a custom table-reading function. The
''' class holds only Public constants, so callers read them through the class name without creating
''' an instance. Setting names are String constants, while defaults use String, Integer or Boolean
''' to match each setting.
''' </summary>
Friend Class ConfigurationParameters
    'Password
    Public Const tekSAPUserID As String = "UserID"
    Public Const tekSAPUserIDDefault As String = ""
    Public Const tekSAPPassword As String = "Password"
    Public Const tekSAPPasswordDefault As String = ""
    Public Const tekSAPAllowLowerCasePassword As String = "AllowLowerCasePassword"
    Public Const tekSAPAllowLowerCasePasswordDefault As Boolean = True

    'destination
    Public Const tekSAPClient As String = "Client"
    ''' <summary>
    ''' The client default is a String, so its leading zeros survive. As an Integer, "000" would
    ''' become 0.
    ''' </summary>
    Public Const tekSAPClientDefault As String = "000"
    Public Const tekSAPLanguage As String = "Language"
    Public Const tekSAPLanguageDefault As String = "E"

    'Network
    Public Const tekSAPHostname As String = "HostName"
    Public Const tekSAPHostnameDefault As String = ""
    Public Const tekSAPSystemNumber As String = "SystemNumber"
    ''' <summary>
    ''' The system number default is an Integer, unlike the client, which is kept as text.
    ''' </summary>
    Public Const tekSAPSystemNumberDefault As Integer = 0
    Public Const tekSAPGatewayHost As String = "GatewayHost"
    Public Const tekSAPGatewayHostDefault As String = ""
    Public Const tekSAPGatewayService As String = "GatewayService"
    Public Const tekSAPGatewayServiceDefault As String = ""
    Public Const tekSAPApplicationServer As String = "ApplicationServer"
    Public Const tekSAPApplicationServerDefault As String = ""
    Public Const tekSAPMessageServer As String = "MessageServer"
    Public Const tekSAPMessageServerDefault As String = ""
    Public Const tekSAPGroupName As String = "GroupName"
    Public Const tekSAPGroupNameDefault As String = ""

    'RFC Settingd
    Public Const tekSAPRFCTrace As String = "RFCTrace"
    Public Const tekSAPRFCTraceDefault As Integer = 0

    Public Const tekSAPRFCUseSAPGUI As String = "RFCUseSAPGUI"
    Public Const tekSAPRFCUseSAPGUIDefault As Boolean = False

    'SAP Release
    Public Const tekSAPRelease As String = "Release"
    ''' <summary>
    ''' The release default is a String because release codes mix digits and a letter.
    ''' </summary>
    Public Const tekSAPReleaseDefault As String = "31G"

    'Multilogon
    Public Const tekSAPUseGlobal As String = "UseGlobalProperties"
    ''' <summary>
    ''' In the multilogon group, UseGlobalProperties defaults to True; SAPLogonID and ConnectionType
    ''' are the other settings in this group.
    ''' </summary>
    Public Const tekSAPUseGlobalDefault As Boolean = True
    Public Const tekSAPLogonID As String = "SAPLogonID"
    Public Const tekSAPLogonIDDefault As String = ""
    Public Const tekSAPConnectionType As String = "ConnectionType"
    Public Const tekSAPConnectionTypeDefault As Integer = -1

    'SNC
    Public Const tekSAPSncMode As String = "SncMode"
    ''' <summary>
    ''' SNC mode defaults to False; the partner name, library path, own name and QOP settings below
    ''' belong to the same group.
    ''' </summary>
    Public Const tekSAPSncModeDefault As Boolean = False
    Public Const tekSAPSncPartnerName As String = "SncPartnerName"
    Public Const tekSAPSncPartnerNameDefault As String = ""
    Public Const tekSAPSncLibraryPath As String = "SncLibraryPath"
    Public Const tekSAPSncLibraryPathDefault As String = ""
    Public Const tekSAPSncMyName As String = "SncMyName"
    Public Const tekSAPSncMyNameDefault As String = ""
    Public Const tekSAPSncQOP As String = "SncQOP"
    Public Const tekSAPSncQOPDefault As Integer = 8

    'Custom Read Table function
    Public Const tekCustomReadTableFunction As String = "CustomReadTableFunction"
    Public Const tekCustomReadTableFunctionDefault As String = "Z_PTXGS_RFC_READ_TABLE"
End Class
