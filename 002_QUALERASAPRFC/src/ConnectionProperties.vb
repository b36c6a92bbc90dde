' Holds the settings and live handle of one SAP RFC connection, and reads SAP tables through it.
' Settings are read from the configuration store by LoadSettings and written back by SaveSettings.
' Each logon or routing setter rebuilds the RFC connection string. Connect compares that string
' with the one the open handle was made with, and reopens and clears the RFCs collection when they
' differ. A handle left idle past the ping interval is probed with RFCPING before reuse. The
' DataTypes, Structures and RFCs collections receive a reference to this object, and GetTable
' rewrites a WHERE clause through ParseWhere and the Fix_ helpers before calling the read-table
' function.
Imports QUALERA.License
Imports QUALERA.MIS

Friend Class ConnectionProperties
    Implements IDisposable

    ''' <summary>
    ''' Key given to the cryptography helper both when SaveSettings encrypts the password and when
    ''' LoadSettings decrypts it, so a stored password can only be read back with the same value.
    ''' </summary>
    Private Const PasswordSeed As String = "<PASSWORD-SEED>"

    ''' <summary>
    ''' Set once by Dispose. The properties and connection methods check it first and then throw
    ''' ObjectDisposedException; the WHERE-clause helpers do not check it.
    ''' </summary>
    Private _disposed As Boolean

    ''' <summary>
    ''' Chooses in GetTable between CustomReadTableFunction and RFC_READ_TABLE; the constructor sets
    ''' it to True.
    ''' </summary>
    Private _useCustomReadTable As Boolean

    ''' <summary>
    ''' Built once in the constructor from the SapWindowsCodepagesRFC setting, keyed by the first
    ''' number of each pair with the second as value, both kept as strings. Connect also hands it to
    ''' every RFCException it raises.
    ''' </summary>
    Friend ReadOnly Property CodePageDictionary() As Collections.Hashtable
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _codePageDictionary
        End Get
    End Property
    Dim _codePageDictionary As Collections.Hashtable
    ''' <summary>
    ''' Raw RFC handle, where 0 means no open connection. Setting it directly bypasses
    ''' RfcOpenExSafe, so neither the open-handle count nor the remembered connection string
    ''' changes.
    ''' </summary>
    Friend Property Handle() As Integer
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _rfcHandle
        End Get
        Set(ByVal newVal As Integer)
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            _rfcHandle = newVal
        End Set
    End Property
    Private _rfcHandle As Integer
    ''' <summary>
    ''' Depends only on the handle being non-zero, not on the server still answering; Connect uses
    ''' Ping for that.
    ''' </summary>
    Friend ReadOnly Property IsConnected() As Boolean
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _rfcHandle <> 0
        End Get
    End Property

    Friend ReadOnly Property DataTypes() As DataTypes
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _dataTypes
        End Get
    End Property
    Dim _dataTypes As DataTypes
    Friend ReadOnly Property Structures() As Structures
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _structures
        End Get
    End Property
    Dim _structures As Structures
    Friend ReadOnly Property RFCs() As RFCs
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _rfcs
        End Get
    End Property
    Dim _rfcs As RFCs

    Friend ReadOnly Property Attributes() As Attributes
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _attributes
        End Get
    End Property
    Dim _attributes As Attributes

    ''' <summary>
    ''' When True, MustPing answers True whatever the idle time. Connect sets it back to False on
    ''' every call, so it affects only the next Connect.
    ''' </summary>
    Friend Property ForcePing() As Boolean
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _forcePing
        End Get
        Set(ByVal newVal As Boolean)
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            _forcePing = newVal
        End Set
    End Property
    Dim _forcePing As Boolean

    ''' <summary>
    ''' Normally rebuilt by UpdateConnectionString. A value set here directly lasts until the next
    ''' logon setter or LoadSettings overwrites it. An empty value makes Connect call LoadSettings
    ''' first.
    ''' </summary>
    Friend Property ConnectionString() As String
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _connectionString
        End Get
        Set(ByVal newVal As String)
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            _connectionString = newVal
        End Set
    End Property
    Private _connectionString As String = String.Empty

    ''' <summary>
    ''' Time of the last ResetPingTimeout. Before the first one it holds DateTime's default value,
    ''' so MustPing answers True until a handle has been opened.
    ''' </summary>
    Private _lastTransmission As System.DateTime
    ''' <summary>
    ''' Idle seconds after which MustPing asks for a probe; nothing here changes it from 60.
    ''' </summary>
    Private _pingTimeoutIntervalSecs As Integer = 60
    Private _passwordExpired As Boolean = False
    ''' <summary>
    ''' Throws ApplicationException when no handle is open. While the cached flag is False, each
    ''' read asks the server through IsPasswordExpired. Once it is True it stays cached until
    ''' Disconnect clears it or the setter changes it.
    ''' </summary>
    Friend Property PasswordExpired() As Boolean
        Get

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            If IsConnected Then
                If _passwordExpired = False Then
                    _passwordExpired = IsPasswordExpired()
                End If

                Return _passwordExpired
            Else
                Throw New ApplicationException("Connection is not set")
            End If
        End Get
        Set(ByVal newVal As Boolean)
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            _passwordExpired = newVal
        End Set
    End Property

    ''' <summary>
    ''' This setter and the other logon setters store the value and then rebuild the connection
    ''' string. The next Connect therefore sees that it differs from the string the handle was
    ''' opened with, and reopens the handle.
    ''' </summary>
    Friend Property User() As String
        Get

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _user
        End Get
        Set(ByVal value As String)

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            _user = value
            UpdateConnectionString()
        End Set
    End Property
    Dim _user As String = String.Empty

    Friend Property Client() As String
        Get

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _client
        End Get
        Set(ByVal value As String)

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            _client = value
            UpdateConnectionString()
        End Set
    End Property
    Dim _client As String = String.Empty

    Friend Property Password() As String
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _password
        End Get
        Set(ByVal value As String)

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            _password = value
            UpdateConnectionString()
        End Set
    End Property
    Dim _password As String = String.Empty

    Friend Property Language() As String
        Get

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _language
        End Get
        Set(ByVal value As String)
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            _language = value
            UpdateConnectionString()
        End Set
    End Property
    Dim _language As String = String.Empty

    ''' <summary>
    ''' Only the application-server, load-balanced and SAP logon types are accepted. Any other value
    ''' throws ApplicationException and leaves the current type and connection string unchanged.
    ''' </summary>
    Friend Property ConnectionType() As Connection.RfcConnectionType
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _connectionType
        End Get
        Set(ByVal newVal As Connection.RfcConnectionType)

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Select Case newVal
                Case Connection.RfcConnectionType.RfcConnTypeAppServer, _
                    Connection.RfcConnectionType.RfcConnTypeLoadBalanced, _
                    Connection.RfcConnectionType.RfcConnTypeSAPLogon
                    _connectionType = newVal
                    UpdateConnectionString()
                Case Else
                    Throw New ApplicationException("ConnectionType [PropertyLet]")
            End Select
        End Set
    End Property
    Dim _connectionType As Connection.RfcConnectionType

    Friend Property AppServerHostName() As String
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _appServerHostName
        End Get
        Set(ByVal newVal As String)

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            _appServerHostName = newVal
            UpdateConnectionString()
        End Set
    End Property
    Dim _appServerHostName As String = String.Empty

    ''' <summary>
    ''' UpdateConnectionString writes it into SYSNR padded with zeros to two digits, so 5 is sent as
    ''' 05.
    ''' </summary>
    Friend Property R3SystemNumber() As Integer
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _r3SystemNumber
        End Get
        Set(ByVal value As Integer)

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            _r3SystemNumber = value
            UpdateConnectionString()
        End Set
    End Property
    Dim _r3SystemNumber As Integer

    Friend Property R3SystemName() As String
        Get

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _R3SystemName
        End Get
        Set(ByVal value As String)

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            _R3SystemName = value
            UpdateConnectionString()
        End Set
    End Property
    Dim _R3SystemName As String = String.Empty

    Friend Property MessageServerHostName() As String
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _messageServerHostName
        End Get
        Set(ByVal value As String)

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            _messageServerHostName = value
            UpdateConnectionString()
        End Set
    End Property

    Private _messageServerHostName As String = String.Empty
    Friend Property GroupName() As String
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _groupName
        End Get
        Set(ByVal value As String)
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            _groupName = value
            UpdateConnectionString()
        End Set
    End Property
    Dim _groupName As String = String.Empty

    Friend Property SAPLogonID() As String
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _sapLogonID
        End Get
        Set(ByVal value As String)

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            _sapLogonID = value
            UpdateConnectionString()
        End Set
    End Property
    Dim _sapLogonID As String = String.Empty

    Friend Property GatewayServerHostName() As String
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _gatewayServerHostName
        End Get
        Set(ByVal value As String)

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            _gatewayServerHostName = value
            UpdateConnectionString()
        End Set
    End Property
    Dim _gatewayServerHostName As String = String.Empty

    Friend Property GatewayService() As String
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _gatewayService
        End Get
        Set(ByVal value As String)

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            _gatewayService = value
            UpdateConnectionString()
        End Set
    End Property
    Dim _gatewayService As String = String.Empty

    ''' <summary>
    ''' Sent as LCHECK 1 or 0. LoadSettings and SaveSettings do not store it, so it keeps its
    ''' current value across them; ClearSettings sets it to True.
    ''' </summary>
    Friend Property LogonCheck() As Boolean
        Get

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _logonCheck
        End Get
        Set(ByVal value As Boolean)

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            _logonCheck = value
            UpdateConnectionString()
        End Set
    End Property
    Dim _logonCheck As Boolean = True

    ''' <summary>
    ''' TraceOn and ABAPDebugOn share one stored RFCTrace number: bit value 1 is trace and bit value
    ''' 2 is ABAP debug.
    ''' </summary>
    Friend Property TraceOn() As Boolean
        Get

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _traceOn
        End Get
        Set(ByVal value As Boolean)

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            _traceOn = value
            UpdateConnectionString()
        End Set
    End Property
    Dim _traceOn As Boolean = False

    Friend Property ABAPDebugOn() As Boolean
        Get

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _abapDebugOn
        End Get
        Set(value As Boolean)

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            _abapDebugOn = value
            UpdateConnectionString()
        End Set
    End Property
    Dim _abapDebugOn As Boolean = False

    ''' <summary>
    ''' When False, UpdateConnectionString upper-cases both PASSWD and NEWPASS. When True they are
    ''' sent as typed, with PASSWD trimmed.
    ''' </summary>
    Friend Property AllowLowerCasePassword() As Boolean
        Get

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _allowLowerCasePassword
        End Get
        Set(ByVal value As Boolean)

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            _allowLowerCasePassword = value
            UpdateConnectionString()
        End Set
    End Property
    Dim _allowLowerCasePassword As Boolean = True
    ''' <summary>
    ''' Carried between LoadSettings and SaveSettings under the RFCUseSAPGUI key; ClearSettings
    ''' leaves it unchanged.
    ''' </summary>
    Private _useSAPGUI As Boolean = False
    Private _partnerSystemRelease As String = String.Empty
    ''' <summary>
    ''' When non-blank, UpdateConnectionString adds it as NEWPASS without trimming. LoadSettings,
    ''' SaveSettings and ClearSettings leave it unchanged.
    ''' </summary>
    Friend Property NewPassword() As String
        Get

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _newPassword
        End Get
        Set(ByVal value As String)

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            _newPassword = value
            UpdateConnectionString()
        End Set
    End Property
    Dim _newPassword As String = String.Empty
    ''' <summary>
    ''' Connection string the current handle was opened with, empty when none is open. Connect
    ''' compares it with _connectionString to detect changed settings.
    ''' </summary>
    Private _connectedConnectionString As String = String.Empty

    ''' <summary>
    ''' Configuration section used by LoadSettings and SaveSettings when they get no non-blank
    ''' object type. The constructor and ClearSettings set both it and ObjectID to SAP.
    ''' </summary>
    Friend Property ObjectType() As String
        Get

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _objectType
        End Get
        Set(ByVal value As String)

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            _objectType = value
        End Set
    End Property
    Dim _objectType As String

    Friend Property ObjectID() As String

        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _objectID
        End Get
        Set(ByVal value As String)
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            _objectID = value
        End Set
    End Property
    Dim _objectID As String

    ''' <summary>
    ''' LoadSettings reads it from the object's own section. When it is True, all further settings
    ''' are read from the SAP section instead.
    ''' </summary>
    Friend Property UseGlobalProperties() As Boolean
        Get

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _useGlobalProperties
        End Get
        Set(ByVal value As Boolean)

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            _useGlobalProperties = value
        End Set
    End Property
    Dim _useGlobalProperties As Boolean

    ''' <summary>
    ''' Starts from the stored Release setting. Each time Connect opens a handle, it is replaced by
    ''' the release the partner reports.
    ''' </summary>
    Friend Property PartnerSystemRelease() As String
        Get

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _partnerSystemRelease
        End Get
        Set(ByVal value As String)

            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            _partnerSystemRelease = value
        End Set
    End Property

    ''' <summary>
    ''' Function module that GetTable clones while _useCustomReadTable is True. Both the constructor
    ''' and LoadSettings give it a default.
    ''' </summary>
    Friend Property CustomReadTableFunction() As String
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            Return _customReadTableFunction
        End Get
        Set(ByVal value As String)
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

            _customReadTableFunction = value
        End Set
    End Property
    Dim _customReadTableFunction As String

    ''' <summary>
    ''' Reuses the open handle when it is still valid and otherwise opens a new one. The handle is
    ''' replaced when the connection string changed since it was opened, or when an overdue RFCPING
    ''' probe fails. A new handle is opened only after the license check passes. The attributes are
    ''' then read, the code page is set if the partner needs one, and the string used is remembered.
    ''' It returns True when a handle is open, and throws rather than returning False when the open
    ''' fails.
    ''' </summary>
    Friend Function Connect() As Boolean

        If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

        Dim forceDisconnect As Boolean = False
        Dim refresh As Boolean = False
        Dim rfcErrorInfo As New Win32.RFC_ERROR_INFO_EX
        Dim codepage As String

        ' An empty string means nothing is configured yet, for example after ClearSettings, so the
        ' stored settings are loaded. LoadSettings throws if a handle is already open.
        If (_connectionString Is Nothing) OrElse (_connectionString.Trim.Length = 0) Then LoadSettings()

        ' A handle opened with other settings cannot be reused. It is closed, and the RFCs
        ' collection is cleared once the new handle is open.
        If (Not _connectedConnectionString Is Nothing) AndAlso _
            (_connectedConnectionString.Trim.Length > 0) AndAlso _
            (_connectionString <> _connectedConnectionString) Then

            forceDisconnect = True
            refresh = True

        End If

        If Not forceDisconnect Then
            ' Only a handle that is kept is probed, and only when MustPing says the idle interval
            ' has passed or ForcePing is set. A failed probe closes the handle so that a new one
            ' is opened below.
            If IsConnected Then If MustPing() Then If Ping() = False Then forceDisconnect = True
        End If

        ' Cleared on every call, so a ForcePing request applies to one Connect only.
        ForcePing = False

        If forceDisconnect Then Disconnect()

        If Not IsConnected Then

            ' Throws LicenseException before any open attempt when licenses cannot be loaded, the
            ' SAP license is missing, or the licenses are expired. Its return value is not used.
            IsSAPLicenseValid()

            ' On failure the handle is 0 and the error info filled by the RFC library becomes an
            ' RFCException. The remembered string stays empty, so no half-open state is kept.
            _rfcHandle = RfcOpenExSafe(_connectionString, rfcErrorInfo)

            If _rfcHandle = 0 Then
                _connectedConnectionString = ""
                Throw New RFCException("RfcOpenEx", 0, _
                CType(rfcErrorInfo.Group, RfcErrorGroupEnum), _
                rfcErrorInfo.Key, rfcErrorInfo.Message, _attributes, _codePageDictionary)
            End If

            ' Starts the idle interval that MustPing measures from.
            ResetPingTimeout()

            _attributes.Refresh(_rfcHandle)

            ' A code page is set only when the partner reports a numeric code page and a numeric
            ' character size above 1. For example, PartnerCharSize 2 selects AssignedOwnCodePage,
            ' while 1 or a non-numeric value leaves the code page alone.
            If Not IsNumeric(_attributes.RealPartnerCodePage) Then
                'If no code page is set simply ignore it
                codepage = ""
            ElseIf Not IsNumeric(_attributes.PartnerCharSize) Then
                codepage = ""
            ElseIf CType(_attributes.PartnerCharSize, Integer) <= 1 Then
                codepage = ""
            Else
                codepage = _attributes.AssignedOwnCodePage
            End If

            'Check string length instead of numeric value.
            If codepage.Length > 0 Then
                Win32.RfcSetCodePage(_rfcHandle, codepage)
                ' Attributes are read again so that they reflect the code page just set.
                _attributes.Refresh(_rfcHandle)
            End If

            ' The partner's reported release replaces the configured one.
            _partnerSystemRelease = _attributes.PartnerSystemRelease

            ' Set only when the handle was replaced because the settings changed. A reconnect
            ' after a failed ping keeps the RFCs collection.
            If refresh Then
                RFCs.Clear()
            End If

            ' Recorded only after a successful open, so that the next Connect can tell whether the
            ' settings changed.
            _connectedConnectionString = _connectionString
        End If

        Return IsConnected
    End Function

    ''' <summary>
    ''' Closes the handle and always leaves it 0, even if RfcClose throws, and lowers the
    ''' open-handle count only when a close was attempted. It also clears the cached
    ''' password-expired flag and the remembered connection string, so the next Connect opens a new
    ''' handle without clearing the RFCs collection.
    ''' </summary>
    Friend Sub Disconnect()

        If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

        ' The lock on this object keeps two callers from closing the same handle.
        SyncLock Me 'RFC Handle
            If IsConnected Then
                Try
                    If _rfcHandle Then
                        Win32.RfcClose(_rfcHandle)
                        _handleAllocCount -= 1
                    End If
                Finally
                    _rfcHandle = Nothing
                End Try
            End If
        End SyncLock
        _passwordExpired = False
        _connectedConnectionString = ""
    End Sub

    ''' <summary>
    ''' Calls the RFCPING definition on the current handle with AutoConnect set to False. It returns
    ''' False when the call throws an ApplicationException or a type derived from it. Any other
    ''' exception reaches the caller.
    ''' </summary>
    Friend Function Ping() As Boolean

        If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

        Try
            Dim pingCall As RFC
            pingCall = Me.RFCs("RFCPING")
            pingCall.AutoConnect = False
            pingCall.CallReceive()
            pingCall = Nothing
        Catch ex As System.ApplicationException
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' True when ForcePing is set or the idle interval has passed since the last ResetPingTimeout.
    ''' </summary>
    Friend Function MustPing() As Boolean

        If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

        If _forcePing Then Return True

        ' Example: with the last transmission at time t and a 60-second interval, a call at t + 61
        ' seconds returns True. A call at t + 30 seconds returns False, and so does one at exactly
        ' t + 60.
        Return DateTime.Compare(Now, DateAdd(Microsoft.VisualBasic.DateInterval.Second, _pingTimeoutIntervalSecs, _lastTransmission)) > 0

    End Function

    Friend Sub ResetPingTimeout()

        If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

        _lastTransmission = Now()

    End Sub

    ''' <summary>
    ''' Same as CleanupContext(True): a failed cleanup is followed by a reconnect.
    ''' </summary>
    Friend Function CleanupContext() As Boolean

        If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

        Return CleanupContext(True)

    End Function

    ''' <summary>
    ''' Asks the RFC library to clean up the server context of the handle. With autoReconnect True,
    ''' it returns True if that succeeds and otherwise closes the handle and returns the result of
    ''' Connect, which can throw. With autoReconnect False, a failed cleanup only closes the handle,
    ''' and the result says whether the cleanup succeeded.
    ''' </summary>
    Friend Function CleanupContext(ByVal autoReconnect As Boolean) As Boolean

        If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

        ' With no handle, rc stays RFC_CLOSED, which both branches treat as a failed cleanup.
        Dim rc As RfcRcEnum = RfcRcEnum.RFC_CLOSED

        If _rfcHandle Then
            rc = Win32.RfcCleanupContext(_rfcHandle)
        End If

        If autoReconnect Then
            If _rfcHandle AndAlso rc = RfcRcEnum.RFC_OK Then Return True

            Disconnect()
            Return Connect()

        Else
            If rc <> RfcRcEnum.RFC_OK Then Disconnect()
            Return rc = RfcRcEnum.RFC_OK
        End If
    End Function

    Friend Sub LoadSettings()

        If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

        LoadSettings("", "")

    End Sub

    Friend Sub LoadSettings(ByVal objectType As String)

        If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

        LoadSettings(objectType, "")

    End Sub

    ''' <summary>
    ''' Loads every setting from the configuration store and throws ApplicationException if a handle
    ''' is open. Non-blank arguments replace the stored object type and ID, and blank or Nothing
    ''' ones keep them. Fields are written directly rather than through the setters, so the
    ''' connection string is rebuilt once at the end. LogonCheck and NewPassword are not loaded.
    ''' </summary>
    Friend Sub LoadSettings(ByVal objectType As String, ByVal objectID As String)

        If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

        Dim conf As New Configuration
        If IsConnected Then
            Throw New ApplicationException("Invalid when connected.")
        End If
        If Not ((objectType Is Nothing) OrElse (objectType.Trim.Length <= 0)) Then
            _objectType = objectType
        End If
        If Not ((objectID Is Nothing) OrElse (objectID.Trim.Length <= 0)) Then
            _objectID = objectID
        End If
        conf.ObjectType = _objectType
        conf.ObjectID = _objectID
        ' Read from the object's own section. Its default is True, so a missing setting sends all
        ' further reads to the SAP section, while _objectType and _objectID keep the requested
        ' values.
        UseGlobalProperties = conf.GetParam("UseGlobalProperties", True)
        If UseGlobalProperties Then
            QUALERA.Diagnostics.Trace.Write("Using SAP Global Properties for settings.")
            conf.ObjectID = "SAP"
            conf.ObjectType = "SAP"
        End If
        _user = conf.GetParam("UserID", "")
        ' A non-empty byte array is decrypted with PasswordSeed and decoded as UTF-16, the form
        ' SaveSettings writes. A plain string is used as it is, and any other value gives an empty
        ' password.
        Dim poPass As Object = conf.GetParam("Password")

        If TypeOf poPass Is Byte() AndAlso DirectCast(poPass, Byte()).Length > 0 Then
            Dim poCrypto As New QUALERA.Security.Cryptography.Crypto
            _password = System.Text.Encoding.Unicode.GetString(poCrypto.Decrypt(CType(poPass, Byte()), PasswordSeed))

        ElseIf TypeOf poPass Is String Then
            _password = poPass.ToString

        Else
            _password = String.Empty

        End If

        _client = conf.GetParam("Client", "000")
        _language = conf.GetParam("Language", "E")
        _appServerHostName = conf.GetParam("HostName", "")
        _r3SystemNumber = conf.GetParam("SystemNumber", 0)
        _gatewayServerHostName = conf.GetParam("GatewayHost", "")
        _gatewayService = conf.GetParam("GatewayService", "")
        _R3SystemName = conf.GetParam("ApplicationServer", "")
        _messageServerHostName = conf.GetParam("MessageServer", "")
        _groupName = conf.GetParam("GroupName", "")
        ' Example: RFCTrace 3 turns on both trace (value 1) and ABAP debug (value 2), 2 turns on
        ' only debug, and the default 0 turns on neither.
        _traceOn = (conf.GetParam("RFCTrace", 0) And 1) <> 0
        _abapDebugOn = (conf.GetParam("RFCTrace", 0) And 2) <> 0
        _allowLowerCasePassword = conf.GetParam("AllowLowerCasePassword", True)
        _useSAPGUI = conf.GetParam("RFCUseSAPGUI", False)
        _partnerSystemRelease = conf.GetParam("Release", "31G")
        _sapLogonID = conf.GetParam("SAPLogonID", "")
        _customReadTableFunction = conf.GetParam("CustomReadTableFunction", "Z_PELDEZA_RFC_READ_TABLE")

        ' The default -1 matches no type, so a missing or unknown stored value is inferred. A
        ' non-blank SAP logon ID wins. Otherwise message server, group and system name must all be
        ' non-blank for load balancing. Anything else falls back to an application server.
        Dim ct As Connection.RfcConnectionType _
            = CType(conf.GetParam("ConnectionType", -1), Connection.RfcConnectionType)

        Select Case ct
            Case Connection.RfcConnectionType.RfcConnTypeAppServer, _
                Connection.RfcConnectionType.RfcConnTypeLoadBalanced, _
                Connection.RfcConnectionType.RfcConnTypeSAPLogon
                _connectionType = ct
            Case Else
                If _sapLogonID.Trim.Length > 0 Then
                    _connectionType = Connection.RfcConnectionType.RfcConnTypeSAPLogon

                ElseIf (_messageServerHostName.Trim.Length > 0) And _
                        (_groupName.Trim.Length > 0) And _
                        (_R3SystemName.Trim.Length > 0) Then
                    _connectionType = Connection.RfcConnectionType.RfcConnTypeLoadBalanced
                Else
                    _connectionType = Connection.RfcConnectionType.RfcConnTypeAppServer
                End If
        End Select
        ' The fields above bypass the setters, so the connection string is built once here from
        ' all of them.
        UpdateConnectionString()
    End Sub

    ''' <summary>
    ''' Resets the logon fields to empty defaults and empties the connection string, which makes the
    ''' next Connect call LoadSettings. NewPassword, CustomReadTableFunction and _useSAPGUI keep
    ''' their values, and an open handle stays open.
    ''' </summary>
    Friend Sub ClearSettings()

        If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

        _objectType = "SAP"
        _objectID = "SAP"
        _useGlobalProperties = False
        _user = ""
        _password = ""
        _client = ""
        _language = ""
        _appServerHostName = ""
        _r3SystemNumber = 0
        _gatewayServerHostName = ""
        _gatewayService = ""
        _R3SystemName = ""
        _messageServerHostName = ""
        _groupName = ""
        _traceOn = False
        _logonCheck = True
        _abapDebugOn = False
        _allowLowerCasePassword = True
        _partnerSystemRelease = ""
        _sapLogonID = ""
        _connectionType = Connection.RfcConnectionType.RfcConnTypeAppServer
        _connectionString = ""

    End Sub

    Friend Sub SaveSettings()

        If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

        SaveSettings("", "")
    End Sub

    Friend Sub SaveSettings(ByVal objectType As String)

        If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

        SaveSettings(objectType, "")
    End Sub

    ''' <summary>
    ''' Writes to the section named by _objectType and _objectID after the optional non-blank
    ''' overrides. UseGlobalProperties does not redirect writes the way it redirects reads in
    ''' LoadSettings.
    ''' </summary>
    Friend Sub SaveSettings(ByVal objectType As String, ByVal objectID As String)

        If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

        Dim crypto As New QUALERA.Security.Cryptography.Crypto
        If Not ((objectType Is Nothing) OrElse (objectType.Trim.Length <= 0)) Then _objectType = objectType
        If Not ((objectID Is Nothing) OrElse (objectID.Trim.Length <= 0)) Then _objectID = objectID

        Dim conf As New Configuration(_objectType, _objectID)

        With conf
            ' CInt(True) is -1 in Visual Basic, so a True flag is stored as -1.
            .SetParam("UseGlobalProperties", CInt(_useGlobalProperties))
            .SetParam("UserID", _user)
            ' A non-empty password is stored as encrypted UTF-16 bytes. An empty one is stored as
            ' an empty string, which LoadSettings reads back through its string branch.
            If _password.Length > 0 Then
                .SetParam("Password", crypto.Encrypt(System.Text.Encoding.Unicode.GetBytes(_password), PasswordSeed))
            Else
                .SetParam("Password", _password)
            End If
            .SetParam("Client", _client)
            .SetParam("Language", _language)
            .SetParam("HostName", _appServerHostName)
            .SetParam("SystemNumber", _r3SystemNumber)
            .SetParam("GatewayHost", _gatewayServerHostName)
            .SetParam("GatewayService", _gatewayService)
            .SetParam("ApplicationServer", _R3SystemName)
            .SetParam("MessageServer", _messageServerHostName)
            .SetParam("GroupName", _groupName)

            ' Packs the two flags the way LoadSettings unpacks them: trace alone gives 1, debug
            ' alone gives 2, and both give 3.
            .SetParam("RFCTrace", CType(IIf(_traceOn, 1, 0), Integer) Or CType(IIf(_abapDebugOn, 2, 0), Integer))
            .SetParam("AllowLowerCasePassword", _allowLowerCasePassword)
            .SetParam("RFCUseSAPGUI", CInt(_useSAPGUI))
            .SetParam("Release", _partnerSystemRelease)
            .SetParam("SAPLogonID", _sapLogonID)
            .SetParam("CustomReadTableFunction", _customReadTableFunction)
            .SetParam("ConnectionType", CType(_connectionType, Integer))
        End With
    End Sub

    ' Functions to format the WHERE clause of a table read
    Public Function ParseWhere(ByVal s As String) As String

        ' The order matters. Spacing and upper case are fixed first, so the later steps can find
        ' fields and operators by their surrounding spaces. Fix_EmptyBrackets runs last so it
        ' removes the empty bracket pairs that Fix_MANDT leaves behind. An empty or Nothing input
        ' is returned unchanged.
        If Len(s) > 0 Then
            s = Fix_Spacing(s)
            s = Fix_Language_Codes(s, "SPRAS")
            s = Fix_Language_Codes(s, "LANGU")
            s = Fix_MANDT(s)
            s = Fix_EmptyBrackets(s)
        End If

        ParseWhere = s

    End Function

    ''' <summary>
    ''' Maps a quoted two-letter language literal to a quoted one-character language key, ignoring
    ''' case, so 'de' becomes 'D'. A literal that is not exactly four characters passes through
    ''' unchanged, so an already converted 'D' stays as it is. An unknown four-character literal
    ''' becomes 'E'.
    ''' </summary>
    Public Function ConvertLanguageCode(ByVal s As String) As String

        Dim sReturnString As String

        If Len(s) <> 4 Then
            '4 = 2 language code characters + 2 single quotes
            ConvertLanguageCode = s
            Exit Function
        End If

        Select Case s.ToUpper
            Case "'AR'" : sReturnString = "'A'"           ' Arabic
            Case "'HE'" : sReturnString = "'B'"           ' Hebrew
            Case "'CS'" : sReturnString = "'C'"           ' Czech
            Case "'DE'" : sReturnString = "'D'"           ' German
            Case "'EN'" : sReturnString = "'E'"           ' English
            Case "'FR'" : sReturnString = "'F'"           ' French
            Case "'EL'" : sReturnString = "'G'"           ' Greek
            Case "'HU'" : sReturnString = "'H'"           ' Hungarian
            Case "'IT'" : sReturnString = "'I'"           ' Italian
            Case "'JA'" : sReturnString = "'J'"           ' Japanese
            Case "'DA'" : sReturnString = "'K'"           ' Danish
            Case "'PL'" : sReturnString = "'L'"           ' Polish
            Case "'ZF'" : sReturnString = "'M'"           ' Reserved for multiple language transport (former Finnish = U)
            Case "'NL'" : sReturnString = "'N'"           ' Dutch
            Case "'NO'" : sReturnString = "'O'"           ' Norwegian
            Case "'PT'" : sReturnString = "'P'"           ' Portuguese
            Case "'SK'" : sReturnString = "'Q'"           ' Slovakian
            Case "'RU'" : sReturnString = "'R'"           ' Russian
            Case "'ES'" : sReturnString = "'S'"           ' Spanish
            Case "'TR'" : sReturnString = "'T'"           ' Turkish (former Hebrew = B)
            Case "'FI'" : sReturnString = "'U'"           ' Finnish
            Case "'SV'" : sReturnString = "'V'"           ' Swedish
            Case "'BG'" : sReturnString = "'W'"           ' Bulgarian
            Case "'LT'" : sReturnString = "'X'"           ' Lithuanian
            Case "'LV'" : sReturnString = "'Y'"           ' Latvian
            Case "'Z1'" : sReturnString = "'Z'"           ' Serbo-Croatian
            Case "'SR'" : sReturnString = "'0'"           ' Serb Cyrillic
            Case "'ZH'" : sReturnString = "'1'"           ' Chinese (simplified)
            Case "'TH'" : sReturnString = "'2'"           ' Thai
            Case "'KO'" : sReturnString = "'3'"           ' Korean
            Case "'RO'" : sReturnString = "'4'"           ' Romanian
            Case "'SL'" : sReturnString = "'5'"           ' Slovenian
            Case "'HR'" : sReturnString = "'6'"           ' Croatian
            Case "'MS'" : sReturnString = "'7'"           ' Malay
            Case "'UK'" : sReturnString = "'8'"           ' Ukrainian
            Case "'ET'" : sReturnString = "'9'"           ' Estonian
            Case "'AF'" : sReturnString = "'a'"           ' Afrikaans
            Case "'IS'" : sReturnString = "'b'"           ' Icelandic
            Case "'CA'" : sReturnString = "'c'"           ' Catalan
            Case "'SH'" : sReturnString = "'d'"           ' Serbo-Croatian (Latin Alphabet) (only available in Japan)
            Case "'ID'" : sReturnString = "'i'"           ' Indonesian (only available in Japan)
            Case "'Z3'" : sReturnString = "'y'"           ' Chinese (traditional) (only available in Japan)
            Case "'Z2'" : sReturnString = "'z'"           ' Vietnamese (only available in Japan)
            Case Else : sReturnString = "'E'"           'defaults to English
        End Select

        ConvertLanguageCode = sReturnString

    End Function

    ''' <summary>
    ''' Returns the 1-based position of the first sFind at or after iStart that begins outside
    ''' single quotes, or 0 when there is none, which is the function's default return value. When
    ''' sFind is a single quote, the first quote at or after iStart is returned whatever the quoting
    ''' state.
    ''' </summary>
    Public Function FindString(ByVal iStart As Integer, ByVal s As String, ByVal sFind As String) As Integer

        Dim i As Integer
        Dim outsideQuotes As Boolean

        ' outsideQuotes starts True and flips at every single quote.
        outsideQuotes = True
        ' The scan starts at 1 even when iStart is larger, so quotes before iStart still set the
        ' quoting state correctly. Example: in A = ' OR ' OR B, the " OR " inside the quotes at
        ' position 6 is skipped and 11 is returned.
        For i = 1 To Len(s) - Len(sFind) + 1

            ' Look for a quoted expression
            If Mid(s, i, 1) = "'" Then
                outsideQuotes = Not outsideQuotes

                ' Found it!
                If sFind = "'" And i >= iStart Then FindString = i : Exit Function

            ElseIf outsideQuotes And i >= iStart Then

                If Mid(s, i, Len(sFind)) = sFind Then FindString = i : Exit Function

            End If

        Next

    End Function

    ''' <summary>
    ''' Returns the position of the leading space of the first " OR " or " AND " outside quotes at
    ''' or after iStart, or 0 when there is none. Callers cut clauses at that space.
    ''' </summary>
    Public Function FindLogicalOperator(ByVal iStart As Integer, ByVal s As String) As Integer

        Dim i As Integer
        Dim outsideQuotes As Boolean

        outsideQuotes = True
        ' The bound Len(s) - 5 needs at least one character after " OR " and none after " AND ",
        ' so an operator at the very end of s is not found.
        For i = 1 To Len(s) - 5

            If Mid(s, i, 1) = "'" Then

                outsideQuotes = Not outsideQuotes

            ElseIf outsideQuotes And i >= iStart Then

                If Mid(s, i, 4) = " OR " Then

                    FindLogicalOperator = i
                    Exit Function

                ElseIf Mid(s, i, 5) = " AND " Then

                    FindLogicalOperator = i
                    Exit Function

                End If

            End If

        Next

    End Function

    ''' <summary>
    ''' Normalizes the clause outside quotes: a space is added after each "(" and before each ")",
    ''' runs of spaces shrink to one, and everything is upper-cased. Quoted literals keep their case
    ''' and spacing. Example: mandt = '001' and (spras='de') becomes MANDT = '001' AND ( SPRAS='de'
    ''' ).
    ''' </summary>
    Public Function Fix_Spacing(ByVal s As String) As String

        Dim i As Integer
        Dim sReturnString As String
        Dim outsideQuotes As Boolean

        ' The padding lets the checks at i - 1 and i + 1 read a space at either end. Only the
        ' original characters, positions 2 to Len - 1, are copied.
        s = " " & s & " "
        sReturnString = ""
        outsideQuotes = True

        For i = 2 To Len(s) - 1

            If Mid(s, i, 1) = "'" Then

                outsideQuotes = Not outsideQuotes
                sReturnString = sReturnString & "'"

            ElseIf outsideQuotes And Mid(s, i, 1) = "(" And _
                    Mid(s, i + 1, 1) <> " " Then

                sReturnString = sReturnString & "( "

            ElseIf outsideQuotes And Mid(s, i, 1) = ")" And _
                    Mid(s, i - 1, 1) <> " " Then

                sReturnString = sReturnString & " )"

            ElseIf outsideQuotes And Mid(s, i, 1) = " " And _
                    Mid(s, i + 1, 1) = " " Then

                ' Eliminate duplicate spaces
                sReturnString = sReturnString

            ElseIf outsideQuotes Then

                ' Convert keywords to uppercase
                sReturnString = sReturnString & Mid(s, i, 1).ToUpper

            Else

                ' Otherwise just append the character
                sReturnString = sReturnString & Mid(s, i, 1)

            End If

        Next

        Fix_Spacing = sReturnString.Trim

    End Function

    ''' <summary>
    ''' Rewrites each quoted literal in clauses about sField through ConvertLanguageCode.
    ''' Example: "SPRAS = 'DE'" becomes "SPRAS = 'D'". The field must stand with a space on each
    ''' side, so SPRAS='DE' is left unchanged.
    ''' </summary>
    Public Function Fix_Language_Codes(ByVal s As String, ByVal sField As String) As String

        Dim i As Integer
        Dim start As Integer, finish As Integer
        Dim tokenStart As Integer
        Dim sRoot As String
        Dim sReturnString As String
        Dim more As Boolean

        s = " " & s & " "
        sReturnString = ""
        more = True

        Do While more

            ' Each clause runs from just after the previous one up to and including the space
            ' before the next OR or AND, so the operator word starts the following clause. For A =
            ' 1 AND SPRAS = 'DE' the clauses are " A = 1 " and "AND SPRAS = 'DE' ". When no
            ' operator is left, the rest is the last clause, and the following pass reads an empty
            ' clause and stops.
            finish = FindLogicalOperator(start + 1, s)
            If finish = 0 Then finish = Len(s)
            sRoot = Mid(s, start + 1, finish - start)   ' Extract the clause
            If Len(sRoot) > 0 Then
                ' Is this clause about our field?
                If FindString(1, " " & sRoot & " ", " " & sField & " ") > 0 Then
                    ' Find the string token
                    tokenStart = 0
                    ' Characters from an opening quote to its closing quote are held back, and the
                    ' whole literal with its quotes is replaced by ConvertLanguageCode's result. A
                    ' quote left unclosed drops the rest of the clause.
                    For i = 1 To Len(sRoot)
                        If tokenStart = 0 And Mid(sRoot, i, 1) = "'" Then        ' Token start
                            tokenStart = i
                        ElseIf tokenStart > 0 And Mid(sRoot, i, 1) = "'" Then    ' End of token
                            sReturnString = sReturnString & ConvertLanguageCode(Mid(sRoot, tokenStart, i - tokenStart + 1))
                            tokenStart = 0
                        ElseIf tokenStart = 0 Then                           ' Just a regular character
                            sReturnString = sReturnString & Mid(sRoot, i, 1)
                        End If
                    Next

                Else                                                    ' Nope, let's see if there are more options
                    sReturnString = sReturnString & sRoot
                End If
            Else
                more = False
            End If
            start = start + Len(sRoot)

        Loop

        Fix_Language_Codes = sReturnString

    End Function

    ''' <summary>
    ''' Replaces each client condition on MANDT with an empty "()", using the same clause walk as
    ''' Fix_Language_Codes. Example: MANDT = '001' AND X = 1 becomes () AND X = 1, and
    ''' Fix_EmptyBrackets then reduces it to X = 1. Clauses without " MANDT " are copied unchanged.
    ''' </summary>
    Public Function Fix_MANDT(ByVal s As String) As String
        'this function already checks for INCL_EXCL option --> if the MANDT row has ' = > ' it will remove it
        Dim i As Integer
        Dim start As Integer, finish As Integer
        Dim sRoot As String
        Dim sReturnString As String
        Dim more As Boolean
        Dim iPos As Integer

        sReturnString = ""
        more = True

        Do While more

            finish = FindLogicalOperator(start + 1, s)
            If finish = 0 Then finish = Len(s)
            sRoot = Mid(s, start + 1, finish - start)   ' Extract the clause
            If Len(sRoot) > 0 Then
                'Is this clause about our field?
                iPos = FindString(1, " " & sRoot & " ", " MANDT ")
                ' The match is made in the space-padded clause, and the one-character shift makes
                ' iPos the position of the M of MANDT in sRoot itself.
                If iPos > 0 Then
                    Dim iPos1, iPos2 As Integer
                    iPos1 = FindString(iPos, sRoot, "'")
                    ' For an IN list, the removal runs to the first ")" outside quotes after the
                    ' first literal. Otherwise it runs to that literal's closing quote.
                    If FindString(iPos, sRoot, " IN ") > 0 Then
                        iPos2 = FindString(iPos1 + 1, sRoot, ")")
                    Else
                        iPos2 = FindString(iPos1 + 1, sRoot, "'")
                    End If
                    ' Characters from iPos to iPos2 are dropped, except that the first becomes "("
                    ' and the last becomes ")". Text before MANDT, such as a leading AND, and text
                    ' after the condition are kept.
                    For i = 1 To Len(sRoot)
                        If i < iPos Then                        ' Just a regular character
                            sReturnString = sReturnString & Mid(sRoot, i, 1)
                        ElseIf i > iPos2 Then                        ' Just a regular character
                            sReturnString = sReturnString & Mid(sRoot, i, 1)
                        ElseIf i = iPos Then                        'do not copy this
                            sReturnString = sReturnString & "("
                        ElseIf i = iPos2 Then                        'do not copy this
                            sReturnString = sReturnString & ")"
                        End If
                    Next

                Else                                                'Nope, let's see if there are more options
                    sReturnString = sReturnString & sRoot
                End If
            Else
                more = False
            End If
            start = start + Len(sRoot)

        Loop

        Fix_MANDT = sReturnString

    End Function

    ''' <summary>
    ''' Removes bracket pairs that hold only spaces, together with one neighbouring AND or OR. Each
    ''' pass scans one clause for an empty pair. After a removal the scan restarts from the
    ''' beginning, and otherwise it moves on to the next clause. The trailing padding is trimmed off
    ''' on return.
    ''' </summary>
    Public Function Fix_EmptyBrackets(ByVal s As String) As String

        Dim i As Integer
        Dim start As Integer, finish As Integer
        Dim more As Boolean
        Dim outsideQuotes As Boolean
        Dim haveOpen As Boolean
        Dim haveClose As Boolean
        Dim openIndex As Integer
        Dim prevOpenIndex As Integer
        Dim closeIndex As Integer


        s = s & "      "
        start = 1
        more = True

        Do While more

            finish = FindLogicalOperator(start, s)
            If finish = 0 Then finish = Len(s)
            outsideQuotes = True
            haveClose = False
            haveOpen = False
            openIndex = start
            ' openIndex follows the last "(" and prevOpenIndex the one before it, or start when
            ' there is none. A quote, or any non-space character other than ")" after a "(",
            ' cancels the candidate, so only a "(" followed by spaces and ")" counts as empty.
            For i = start To finish

                If Mid(s, i, 1) = "'" Then
                    outsideQuotes = Not outsideQuotes
                    haveOpen = False
                    haveClose = False
                ElseIf outsideQuotes And Mid(s, i, 1) = "(" Then
                    prevOpenIndex = openIndex
                    openIndex = i
                    haveOpen = True
                ElseIf outsideQuotes And haveOpen And Mid(s, i, 1) = ")" Then
                    closeIndex = i
                    haveClose = True
                    GoTo LookForAnd
                ElseIf outsideQuotes And haveOpen And Mid(s, i, 1) <> " " Then
                    haveOpen = False
                    haveClose = False
                End If

            Next

LookForAnd:
            ' When the empty pair is the first "(" of a clause that does not begin the string,
            ' removal starts at the clause start, taking its leading AND or OR. Example: in " X =
            ' 1 AND () " the clause "AND () " is removed. For the first clause of the string, or
            ' an inner pair after another "(", the AND or OR after ")" is removed instead.
            If haveClose Then           'remove this portion from the WHERE clause
                If prevOpenIndex = start Then
                    openIndex = prevOpenIndex
                Else
                    openIndex = prevOpenIndex + 1
                End If
                If prevOpenIndex > start Or prevOpenIndex = 1 Then
                    If Mid(s, closeIndex + 1, 4) = " OR " Then
                        closeIndex = closeIndex + 4
                    ElseIf Mid(s, closeIndex + 1, 5) = " AND " Then
                        closeIndex = closeIndex + 5
                    End If
                End If
                s = Left(s, openIndex - 1) & Right(s, Len(s) - closeIndex)
                ' Restarting at 1 means positions found before the cut are never reused, and a
                ' pair left empty by a removal is found on a later pass.
                start = 1
            Else                        'no empty brackets, check rest of s
                start = finish + 1
            End If

            'make last check for only spaces left in s and set more to false
            If start >= Len(s) Then
                more = False
            End If

        Loop

        'return s (after trimming)
        Fix_EmptyBrackets = s.Trim

    End Function

    'Used to split long atom where statements from RFC calls like
    ' call 'RFC_READ_TABLES'
    '      exporting
    'QUERY_TABLE   = 'ZMIS1_BL_MONBDR_IN'
    '      tables
    'options       = W_OptionS
    'fields        = W_FieldS
    'data          = W_Records.

    'Returns a collection where where clause is split into tokens.
    Private Function SplitWhere(ByVal statement As String) As ArrayList

        ' Splits a WHERE clause, after ParseWhere, into lines of at most 72 characters wherever
        ' word breaks allow, without breaking a quoted literal.
        If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

        Dim list As ArrayList = New ArrayList
        Dim newString As String = statement
        newString = ParseWhere(newString)
        ' The rewrite is logged as a warning only when ParseWhere changed the text.
        If Not newString = statement Then
            QUALERA.Diagnostics.Log.Write("Parsed Where clause: " & newString & " Original Where Clause: " & statement, Diagnostics.LogEntryTypes.Warning)
        End If

        ' Splitting on quotes puts unquoted text at even indexes and literal contents at odd ones.
        ' The loop therefore steps by 2 and re-attaches each literal, with its quotes restored, to
        ' the last word before it.
        Dim strings As String() = newString.Split("'".ToCharArray)
        Dim atom As String = ""
        Dim tempAtom As String = ""

        ' Example: MATNR = 'X1' splits into MATNR = , X1 and an empty string. The first part's
        ' words and the re-quoted literal come out as the single line MATNR = 'X1'.
        For i As Integer = strings.GetLowerBound(0) To strings.GetUpperBound(0) Step 2

            Dim words As String() = strings(i).Split(" ".ToCharArray)
            Dim separator As String = ""

            For index As Integer = words.GetLowerBound(0) To words.GetUpperBound(0)
                tempAtom &= separator & words(index)

                If index = words.GetUpperBound(0) Then
                    If i < strings.GetUpperBound(0) Then
                        tempAtom &= "'" & strings(i + 1) & "'"
                    End If
                Else
                    ' A line is closed before the finished word that would push it past 72
                    ' characters, and that word starts the next line. A single word or literal
                    ' longer than 72 characters still forms one longer line.
                    If (atom & tempAtom).Length > 72 Then
                        list.Add(atom)
                        atom = tempAtom
                        tempAtom = ""
                    Else
                        atom &= tempAtom
                        tempAtom = ""
                    End If
                End If

                separator = " "
            Next
        Next

        ' The last pending text becomes one line, or two lines when joining it with the current
        ' line would pass 72 characters.
        If (atom & tempAtom).Length > 72 Then
            list.Add(atom)
            list.Add(tempAtom)
        Else
            list.Add(atom & tempAtom)
        End If
        Return list
    End Function

    ''' <summary>
    ''' Reads rows of an SAP table through the read-table function. The WHERE text is rewritten by
    ''' ParseWhere and sent as OPTIONS lines, fieldList is a comma-separated list of field names
    ''' (empty for all), and rowSkips and rowCount limit the rows (0 for no limit). The DATA lines
    ''' come back as a table whose fields carry the SAP table's names and lengths, and whose values
    ''' are converted to the SAP table's types.
    ''' </summary>
    Friend Function GetTable(ByVal tableName As String, ByVal whereList As String, ByVal fieldList As String, ByVal rowSkips As Integer, ByVal rowCount As Integer) As Table

        If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

        Dim readTable As RFC
        ' This branch is taken because the constructor sets _useCustomReadTable to True, so the
        ' configured custom function is used.
        If _useCustomReadTable Then
            readTable = RFCs(_customReadTableFunction).Clone
        Else
            readTable = RFCs("RFC_READ_TABLE").Clone
        End If

        ' The name is sent trimmed and upper-cased, while result.Name below keeps the caller's
        ' spelling.
        readTable.Exports("QUERY_TABLE").Value = tableName.Trim.ToUpper
        readTable.Exports("ROWSKIPS").Value = rowSkips
        readTable.Exports("ROWCOUNT").Value = rowCount
        If Not whereList Is Nothing AndAlso whereList.Trim.Length > 0 Then
            ' Each line from SplitWhere becomes one TEXT row of OPTIONS, and a blank or Nothing
            ' WHERE sends no rows.
            For Each line As String In SplitWhere(whereList)
                readTable.Tables("OPTIONS").Add(New String() {"TEXT"}, New Object() {line})
            Next
        End If
        If Not fieldList Is Nothing AndAlso fieldList.Trim.Length > 0 Then
            ' Each comma-separated name is trimmed and upper-cased, so " matnr, maktx" sends MATNR
            ' and MAKTX.
            For Each fieldName As String In fieldList.Split(","c)
                readTable.Tables("FIELDS").Add(New String() {"FIELDNAME"}, New Object() {fieldName.Trim.ToUpper})
            Next
        End If
        readTable.CallReceive()

        ' Each column lies in the DATA line at the offset and length that FIELDS reports, in
        ' characters.
        Dim columns As New Fields(Me)
        ' Each FIELDS row read after the call gives one column named FIELDNAME, with LENGTH as its
        ' width and TYPE as its SAP type.
        With readTable.Tables("FIELDS")
            If .RecordCount > 0 Then .MoveFirst()
            Do While Not .EOF
                Dim column As Field = columns.Add(Trim(.Fields("FIELDNAME").Value), RfcDataTypeEnum.TYPC, CInt(.Fields("LENGTH").Value))
                ' OFFSET arrives in characters and is scaled by OwnCharSize, so offset 10 becomes
                ' 20 when that size is 2.
                column.Offset = CInt(.Fields("OFFSET").Value) * _attributes.OwnCharSize
                Dim sapType As IDataType = _dataTypes(Trim(.Fields("TYPE").Value))
                ' A TYPE with no entry in DataTypes leaves ConvertToDataType unset for that
                ' column.
                If Not sapType Is Nothing Then column.ConvertToDataType = sapType.DataType
                .MoveNext()
            Loop
        End With

        ' The DATA table is returned with these columns attached, positioned on its first row when
        ' it has one.
        Dim result As Table = readTable.Tables("DATA")
        result.Fields = columns
        result.Name = tableName
        If result.RecordCount > 0 Then result.MoveFirst()
        Return result

    End Function

#Region " Check for password expiration "
    ''' <summary>
    ''' Calls SUSR_LOGIN_CHECK_RFC and returns False when it succeeds. It returns True only for an
    ''' application error with the message PASSWORD_EXPIRED. Any other RFCException is thrown again
    ''' to the caller of PasswordExpired.
    ''' </summary>
    Private Function IsPasswordExpired() As Boolean

        If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

        Dim r As RFC
        Dim rfce As RFCException

        r = Me.RFCs("SUSR_LOGIN_CHECK_RFC").Clone
        With r
            Try
                .CallReceive()

            Catch ex As RFCException
                rfce = CType(ex, RFCException)

                If rfce.Group = RfcErrorGroupEnum.RfcErrorApplicationException Then
                    If rfce.Message = "PASSWORD_EXPIRED" Then
                        Return True
                    Else
                        Throw rfce
                    End If
                Else
                    Throw rfce
                End If

            End Try
        End With

        Return False

    End Function
#End Region

    ''' <summary>
    ''' Builds the space-separated KEY="value" list used by RfcOpenEx. Example: client 100, user
    ''' user1, password pw, language e and application server host1 with system number 0 give
    ''' CLIENT="100" USER="USER1" PASSWD="pw" LANG="E" LCHECK="1" ASHOST="host1" SYSNR="00".
    ''' </summary>
    Private Sub UpdateConnectionString()

        If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

        Dim s As String = Nothing

        ' Client, user and language are sent trimmed and upper-cased. Host names, group and logon
        ' ID are trimmed only.
        s &= " CLIENT=" & """" & Client.Trim.ToUpper & """"
        s &= " USER=" & """" & User.Trim.ToUpper & """"
        s &= " PASSWD="""
        If AllowLowerCasePassword Then
            s &= Password.Trim & """"
        Else
            s &= Password.Trim.ToUpper & """"
        End If
        s &= " LANG=" & """" & Language.Trim.ToUpper & """"
        s &= " LCHECK=" & """" & IIf(LogonCheck, "1", "0").ToString & """"

        ' NEWPASS is added only for a non-blank new password.
        If Not ((_newPassword Is Nothing) OrElse (_newPassword.Trim.Length <= 0)) Then
            If AllowLowerCasePassword Then
                s &= " NEWPASS=" & """" & _newPassword & """"
            Else
                s &= " NEWPASS=" & """" & _newPassword.ToUpper & """"
            End If
        End If

        ' Each build writes a trace line naming the connection type, and only that type's routing
        ' keys are added.
        Select Case _connectionType
            Case Connection.RfcConnectionType.RfcConnTypeAppServer
                QUALERA.Diagnostics.Trace.Write("No Load Balancing")
                ' The count of leading zeros is 2 minus the digit count, so 5 becomes 05 and 12
                ' stays 12. A number of three or more digits makes the count negative, and New
                ' String then throws ArgumentOutOfRangeException.
                s &= " ASHOST=" & """" & AppServerHostName.Trim & """" & _
                    " SYSNR=" & """" & New String("0"c, 2 - Len(CStr(R3SystemNumber))) & R3SystemNumber & """"

            Case Connection.RfcConnectionType.RfcConnTypeLoadBalanced
                QUALERA.Diagnostics.Trace.Write("Using Load Balancing")
                s &= " R3NAME=" & """" & R3SystemName.Trim & """" & _
                    " MSHOST=" & """" & MessageServerHostName.Trim & """" & _
                    " GROUP=" & """" & GroupName.Trim & """"

            Case Connection.RfcConnectionType.RfcConnTypeSAPLogon
                QUALERA.Diagnostics.Trace.Write("Using SAP Logon")
                s &= " SAPLOGON_ID=" & """" & SAPLogonID.Trim & """"
        End Select

        ' Gateway keys are added only when both gateway host and service are non-blank.
        If GatewayServerHostName.Trim.Length > 0 And GatewayService.Trim.Length > 0 Then
            s &= " GWHOST=" & """" & GatewayServerHostName.Trim & """" & _
                 " GWSERV=" & """" & GatewayService.Trim & """"
        End If

        If TraceOn Then s &= " TRACE=" & """" & "1" & """"
        If ABAPDebugOn Then s &= " ABAP_DEBUG=" & """" & "1" & """"

        _connectionString = s.Trim
    End Sub

#Region " RFC Wrappers "
    ''' <summary>
    ''' Number of handles opened through RfcOpenExSafe and not yet closed by Disconnect.
    ''' </summary>
    Dim _handleAllocCount As Long = 0

    ''' <summary>
    ''' Returns the raw handle from RfcOpenEx, or 0 on failure with errorInfo filled in. Only
    ''' successful opens are counted.
    ''' </summary>
    Private Function RfcOpenExSafe( _
            ByVal connectionString As String, _
            ByRef errorInfo As Win32.RFC_ERROR_INFO_EX) As Integer

        If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

        Dim h As Integer = Win32.RfcOpenEx(connectionString, errorInfo)
        If (h <> 0) Then
            _handleAllocCount += 1
        End If

        Return h

    End Function
#End Region

    ''' <summary>
    ''' Signals failure only by throwing LicenseException: when licenses cannot be loaded, when no
    ''' SAP license is found, or when the licenses are expired. The license collection is disposed
    ''' whether or not a check fails.
    ''' </summary>
    Private Function IsSAPLicenseValid() As Boolean

        If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

        Dim licenses As MISLicenses = Nothing
        Dim sapLicense As License.License

        Try
            licenses = New MISLicenses
            If Not licenses.LoadLicenses Then _
                Throw New LicenseException("No licenses found." & vbCrLf & "Please install valid licenses and try again.")

            sapLicense = licenses(License.EnumProductNumber.SAP)
            If sapLicense Is Nothing Then _
                Throw New LicenseException("No SAP licenses found." & vbCrLf & "Please install valid licenses and try again.")

            ' The expiry test is made on the loaded collection, while the message shows the SAP
            ' license's expiry date.
            If licenses.IsExpired Then _
                Throw New LicenseException("License expired on " & sapLicense.ExpiryDate & ".")

        Finally
            If Not licenses Is Nothing Then licenses.Dispose()
        End Try

        Return True

    End Function

#Region " Class initialize and terminate "
    ''' <summary>
    ''' Creates the attributes first so that OwnCodePage can be set, then builds the code page map
    ''' from configuration. It then creates the DataTypes, Structures and RFCs collections, each
    ''' given a reference to this object. Logon fields start with their declared defaults.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        _attributes = New Attributes

        _useCustomReadTable = True

        'Would like this to be done by a custom codeset, but RFC API doesn't support it because of a bug
        _attributes.OwnCodePage = "4103"

        Dim c As String()
        Dim arr As String()

        ' The code page map is always read from the SAP section, independent of ObjectType.
        Dim sapConfig As New Configuration
        With sapConfig
            .ObjectType = "SAP"
            .ObjectID = "SAP"  ' Allow custom versions to override SAP defaults

        End With
        ' The setting is a semicolon-separated list of comma-separated pairs. The default list is
        ' used when the setting is absent.
        Dim codepages As String = sapConfig.GetParam("SapWindowsCodepagesRFC", "1100,1252;" & _
                                                                   "1400,28592;" & _
                                                                   "1500,28595;" & _
                                                                   "1610,28599;" & _
                                                                   "1800,28598;" & _
                                                                   "1900,28594;" & _
                                                                   "6570,28597;" & _
                                                                   "8000,932;" & _
                                                                   "8300,950;" & _
                                                                   "8400,936;" & _
                                                                   "8500,949;" & _
                                                                   "8600,874;" & _
                                                                   "8700,28596")

        arr = codepages.Split(";".ToCharArray)

        _codePageDictionary = New Collections.Hashtable

        ' Pairs with a blank part are skipped. An entry without a comma, including an empty entry
        ' left by a trailing semicolon, makes c(1) throw IndexOutOfRangeException. A repeated key
        ' makes Hashtable.Add throw ArgumentException.
        For i As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
            c = arr(i).Split(",".ToCharArray)
            If c(0).Trim.Length > 0 And c(1).Trim.Length > 0 Then
                _codePageDictionary.Add( _
                    c(0), _
                    c(1))
            End If
        Next

        _dataTypes = New DataTypes
        _dataTypes.ConnectionProps = Me

        _structures = New Structures(Me)

        _rfcs = New RFCs
        _rfcs.ConnectionProps = Me


        _logonCheck = True
        _abapDebugOn = False
        _objectType = "SAP"
        _objectID = "SAP"
        _customReadTableFunction = "Z_PELDEZA_RFC_READ_TABLE"
    End Sub
#End Region

#Region "  IDispose  "
    ''' <summary>
    ''' Closes the handle and releases the references. A second call does nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The handle is closed whatever the value of disposing, and references are dropped only when
    ''' it is True. The Finally block marks the object disposed even if Disconnect throws, so the
    ''' properties and connection methods throw ObjectDisposedException afterwards.
    ''' </summary>
    Private Sub Dispose(ByVal disposing As Boolean)
        If Not Me._disposed Then
            Try
                ' Disconnect runs before _disposed is set, because it checks that flag itself.
                Disconnect()
                If disposing Then
                    _dataTypes = Nothing
                    _structures = Nothing
                    _rfcs = Nothing
                    _attributes = Nothing
                    _connectionString = Nothing
                    _objectType = Nothing
                    _objectID = Nothing
                    _client = Nothing
                    _password = Nothing
                    _language = Nothing
                    _user = Nothing
                    _connectionType = Nothing
                    _appServerHostName = Nothing
                    _R3SystemName = Nothing
                    _messageServerHostName = Nothing
                    _groupName = Nothing
                    _sapLogonID = Nothing
                    _gatewayServerHostName = Nothing
                    _gatewayService = Nothing
                    _partnerSystemRelease = Nothing
                    _newPassword = Nothing
                    _connectedConnectionString = Nothing
                    _customReadTableFunction = Nothing
                    _codePageDictionary = Nothing

                End If
            Finally
                Me._disposed = True
            End Try
        End If
    End Sub

#End Region

End Class
