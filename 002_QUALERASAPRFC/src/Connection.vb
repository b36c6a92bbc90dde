' Wraps a ConnectionProperties instance as the public face of an SAP RFC connection. Nearly every
' property and method first checks whether the object has been disposed, then forwards to the
' same-named member of _connectionProps, which holds the settings, the session and the RFCs and
' Structures collections. The main logic added here is transaction handling: BeginTransaction only
' raises a flag, while CommitTransaction and RollbackTransaction run a clone of the matching BAPI
' from the RFCs collection and then reset the session through CleanupContext. Settings can be
' loaded or saved, and the connection can be opened, closed or reopened with a new password.
' Tables are read through GetTable overloads that all end in one five-argument call. Dispose
' releases the owned ConnectionProperties, after which guarded members throw
' ObjectDisposedException, and Clone builds a new Connection that copies configuration but not
' session state.
Option Explicit On 

Imports System.Runtime.InteropServices

Public Class Connection
   Implements IDisposable       'Since this class uses ConnectionProperties's functions, IDisposable support is needed here too
   Implements ICloneable
#Region " Variables "
   ''' <summary>
   ''' Created in the constructor and owned by this object; Dispose disposes it and sets it to
   ''' Nothing, which is why every guarded member checks _disposed before touching it.
   ''' </summary>
   Private _connectionProps As ConnectionProperties   'The properties of the connection
   Private _errorInfo As Win32.RFC_ERROR_INFO_EX      'Extended errors
   Private _listeners As Hashtable                    'Hashtable that has a listener for each of our registered RFCs
   Private _providerObject As Object                  'The provider that exposes the registered RFCs
   Private _providerArgs() As Object

   ''' <summary>
   ''' Set True by BeginTransaction and False by the constructor, CommitTransaction and
   ''' RollbackTransaction; the two ending methods clear it before their BAPI call is made.
   ''' </summary>
   Private _inTransaction As Boolean                  'Is this connection open within a transaction?
   ''' <summary>
   ''' Set once by Dispose(Boolean) and never reset, so a disposed Connection cannot be brought
   ''' back; the guard at the top of each public member reads it.
   ''' </summary>
   Private _disposed As Boolean = False               'Has this object been disposed?
#End Region

#Region " Public Properties "
   ''' <summary>
   ''' The values are written out explicitly, so each connection type keeps the same integer (0, 1,
   ''' 2) even if members are reordered or new ones are added.
   ''' </summary>
   Public Enum RfcConnectionType
      RfcConnTypeAppServer = 0
      RfcConnTypeLoadBalanced = 1
      RfcConnTypeSAPLogon = 2
   End Enum

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' The properties of the connection
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Friend ReadOnly Property ConnectionProps() As ConnectionProperties
      Get
         ' Friend access lets other classes in the assembly reach the same ConnectionProperties
         ' this object delegates to; it is guarded like the public members, because after Dispose
         ' the field is Nothing.
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
         Return _connectionProps
      End Get
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' Sets the current connection context to be within a transaction
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Function BeginTransaction() As Boolean
    ' Only marks the connection as being inside a transaction; no call goes to SAP here, so this
    ' method has no effect on the server by itself. It always returns True.
    If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

      _inTransaction = True
      Return (True)
   End Function

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' Commits/ends a transaction
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Function CommitTransaction() As Boolean
      If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

      ' Forwards with wait = False, so a WAIT parameter, when present, is sent as an empty flag.
      Return (CommitTransaction(False))
   End Function

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' Commits/ends a transaction
   ''' </summary>
   ''' <param name="wait">Should SAP commit to application server or database?</param>
   ''' -----------------------------------------------------------------------------
   Public Function CommitTransaction(ByVal wait As Boolean) As Boolean
      If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

      Dim rfcCopy As RFC
      Dim internalRfc As RFC

      ' Cleared before the BAPI runs, so if the lookup or CallReceive throws, the flag stays False
      ' and the CleanupContext step below is never reached.
      _inTransaction = False

      ' Looks the commit BAPI up by name in the RFCs collection and works on the object returned
      ' by Clone, so AutoConnect and WAIT are set on that object rather than on the stored entry.
      rfcCopy = RFCs("BAPI_TRANSACTION_COMMIT").Clone
      With rfcCopy
         internalRfc = rfcCopy
         ' BAPI_TRANSACTION_COMMIT only affects updates made earlier in the same SAP session, so
         ' automatic connecting is switched off for this call.
         internalRfc.AutoConnect = False

         ' The parameter is set only if the function's export list has it; otherwise the commit
         ' runs without WAIT.
         If internalRfc.Exports.Exists("WAIT") Then
            ' Uses the ABAP flag convention: wait = True sends "X", wait = False sends an empty
            ' string.
            internalRfc.Exports("WAIT").Value = IIf(wait, "X", "")
         End If
         ' Sends the call and waits for the reply. Any exception propagates out of
         ' CommitTransaction before the context cleanup.
         internalRfc.CallReceive()
      End With
      internalRfc = Nothing

      ' Resets the SAP-side context with autoReconnect = True, through the parameterless overload
      ' below.
      CleanupContext()
      ' The only return is True, so callers learn of a failure only through an exception.
      Return (True)
   End Function

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' Rolls back a transaction
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Function RollbackTransaction() As Boolean
    If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

      Dim rfcCopy As RFC
      Dim internalRfc As RFC

      _inTransaction = False

      ' Same flow as CommitTransaction, but with the rollback BAPI and no parameters to fill in.
      rfcCopy = RFCs("BAPI_TRANSACTION_ROLLBACK").Clone
      With rfcCopy
         internalRfc = rfcCopy
         ' Kept off for the same reason as in the commit: the rollback must act on the session
         ' that holds the pending work.
         internalRfc.AutoConnect = False
         internalRfc.CallReceive()
      End With
      internalRfc = Nothing

      ' After the rollback the context is cleaned up and a reconnect is requested, exactly as
      ' after a commit.
      CleanupContext()
      Return (True)
   End Function
#End Region

#Region " Initialization "
   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' Constructor
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Sub New()
      ' Each Connection gets its own ConnectionProperties; Clone relies on this, so a copy never
      ' shares settings or session with its source.
      _connectionProps = New ConnectionProperties
      _inTransaction = False
   End Sub
#End Region

#Region " Properties "
   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.ABAPDebugOn
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Property ABAPDebugOn() As Boolean
      Get
         ' Each public property in this region follows the same pattern: throw if disposed, then
         ' read or write the same-named member of _connectionProps. OwnCodePage is the one
         ' exception, as it goes through Attributes.
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         Return (_connectionProps.ABAPDebugOn)
      End Get
      Set(ByVal Value As Boolean)
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         _connectionProps.ABAPDebugOn = Value
      End Set
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.AllowLowerCasePassword
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Property AllowLowerCasePassword() As Boolean
      Get
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         Return (_connectionProps.AllowLowerCasePassword)
      End Get
      Set(ByVal Value As Boolean)
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         _connectionProps.AllowLowerCasePassword = Value
      End Set
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.AppServerHostName
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Property AppServerHostName() As String
      Get
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         Return (_connectionProps.AppServerHostName)
      End Get
      Set(ByVal Value As String)
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         _connectionProps.AppServerHostName = Value
      End Set
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.Attributes
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public ReadOnly Property Attributes() As Attributes
      Get
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         Return (_connectionProps.Attributes)
      End Get
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.IsConnected
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public ReadOnly Property IsConnected() As Boolean
      Get
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         Return (_connectionProps.IsConnected)
      End Get
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.ConnectionType
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Property ConnectionType() As RfcConnectionType
      Get
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         Return (_connectionProps.ConnectionType)
      End Get
      Set(ByVal Value As RfcConnectionType)
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         _connectionProps.ConnectionType = Value
      End Set
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.Client
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Property Client() As String
      Get
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         Return (_connectionProps.Client)
      End Get
      Set(ByVal Value As String)
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         _connectionProps.Client = Value
      End Set
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.GatewayServerHostName
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Property GatewayServerHostName() As String
      Get
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         Return (_connectionProps.GatewayServerHostName)
      End Get
      Set(ByVal Value As String)
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         _connectionProps.GatewayServerHostName = Value
      End Set
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.GatewayService
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Property GatewayService() As String
      Get
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         Return (_connectionProps.GatewayService)
      End Get
      Set(ByVal Value As String)
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         _connectionProps.GatewayService = Value
      End Set
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.GroupName
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Property [GroupName]() As String
      Get
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         Return (_connectionProps.GroupName)
      End Get
      Set(ByVal Value As String)
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         _connectionProps.GroupName = Value
      End Set
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.Handle
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public ReadOnly Property Handle() As Integer
      Get
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         Return (_connectionProps.Handle)
      End Get
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.Language
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Property Language() As String
      Get
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         Return (_connectionProps.Language)
      End Get
      Set(ByVal Value As String)
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         _connectionProps.Language = Value
      End Set
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.LogonCheck
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Property LogonCheck() As Boolean
      Get
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         Return (_connectionProps.LogonCheck)
      End Get
      Set(ByVal Value As Boolean)
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         _connectionProps.LogonCheck = Value
      End Set
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.MessageServerHostName
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Property MessageServerHostName() As String
      Get
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         Return (_connectionProps.MessageServerHostName)
      End Get
      Set(ByVal Value As String)
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         _connectionProps.MessageServerHostName = Value
      End Set
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.Attributes.OwnCodePage
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Property OwnCodePage() As String
      Get
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         ' Reaches one level deeper than the other properties, into the Attributes object held by
         ' _connectionProps.
         Return (_connectionProps.Attributes.OwnCodePage)
      End Get
      Set(ByVal Value As String)
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         _connectionProps.Attributes.OwnCodePage = Value
      End Set
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.PartnerSystemRelease
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Property [PartnerSystemRelease]() As String
      Get
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         Return (_connectionProps.PartnerSystemRelease)
      End Get
      Set(ByVal Value As String)
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         _connectionProps.PartnerSystemRelease = Value
      End Set
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.Password
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Property Password() As String
      Get
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         Return (_connectionProps.Password)
      End Get
      Set(ByVal Value As String)
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         _connectionProps.Password = Value
      End Set
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.R3SystemName
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Property [R3SystemName]() As String
      Get
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         Return (_connectionProps.R3SystemName)
      End Get
      Set(ByVal Value As String)
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         _connectionProps.R3SystemName = Value
      End Set
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.R3SystemNumber
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Property [R3SystemNumber]() As Integer
      Get
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         Return (_connectionProps.R3SystemNumber)
      End Get
      Set(ByVal Value As Integer)
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         _connectionProps.R3SystemNumber = Value
      End Set
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.RFCs
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public ReadOnly Property RFCs() As RFCs
      Get
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         ' CommitTransaction and RollbackTransaction look up their BAPIs by name in this
         ' collection, so those entries must be present before a transaction ends.
         Return (_connectionProps.RFCs)
      End Get
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.SAPLogonID
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Property [SAPLogonID]() As String
      Get
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         Return (_connectionProps.SAPLogonID)
      End Get
      Set(ByVal Value As String)
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         _connectionProps.SAPLogonID = Value
      End Set
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.Structures
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public ReadOnly Property Structures() As Structures
      Get
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         Return (_connectionProps.Structures)
      End Get
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.UseGlobalProperties
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Property UseGlobalProperties() As Boolean
      Get
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         Return (_connectionProps.UseGlobalProperties)
      End Get
      Set(ByVal Value As Boolean)
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         _connectionProps.UseGlobalProperties = Value
      End Set
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.User
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Property [User]() As String
      Get
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         Return (_connectionProps.User)
      End Get
      Set(ByVal Value As String)
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         _connectionProps.User = Value
      End Set
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.ConnectionString
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Property ConnectionString() As String
      Get
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         Return (_connectionProps.ConnectionString)
      End Get
      Set(ByVal Value As String)
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         _connectionProps.ConnectionString = Value
      End Set
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' Internal implementation. Adds a custom method for reading SAP tables with RFCs.
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Friend Property CustomReadTableFunction() As String
      Get
         ' Unlike the public members, this property has no disposed check. Clone copies it through
         ' this accessor.
         Return (_connectionProps.CustomReadTableFunction)
      End Get
      Set(ByVal Value As String)
         _connectionProps.CustomReadTableFunction = Value
      End Set
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.PasswordExpired
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public ReadOnly Property PasswordExpired() As Boolean
      Get
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         Return (_connectionProps.PasswordExpired)
      End Get
   End Property

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.TraceOn
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Property TraceOn() As Boolean
      Get
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         Return (_connectionProps.TraceOn)
      End Get
      Set(ByVal Value As Boolean)
         If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

         _connectionProps.TraceOn = Value
      End Set
   End Property
#End Region

#Region " Methods "
   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' Cleans up connection state and resources on the SAP side; also resets this object. Using this
   ''' function implies autoreconnect to be true.
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Function CleanupContext() As Boolean
      If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

      ' Forwards with autoReconnect = True; CommitTransaction and RollbackTransaction both end
      ' through this overload.
      Return (CleanupContext(True))
   End Function

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' Cleans up connection state and resources on the SAP side; also resets this object.
   ''' </summary>
   ''' <param name="autoReconnect">True if reestablishing the connection after completion of this method is wanted</param>
   ''' -----------------------------------------------------------------------------
   Public Function CleanupContext(ByVal autoReconnect As Boolean) As Boolean
      If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

      ' Returns whatever ConnectionProperties.CleanupContext reports; this class adds only the
      ' disposed check.
      Return (_connectionProps.CleanupContext(autoReconnect))
   End Function

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.ClearSettings
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Sub ClearSettings()
      If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

      _connectionProps.ClearSettings()
   End Sub

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.LoadSettings
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Sub LoadSettings()
      If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

      ' The shorter LoadSettings overloads fill the missing arguments with empty strings and
      ' funnel into the two-argument form, which alone reaches ConnectionProperties.
      LoadSettings("", "")
   End Sub

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.LoadSettings
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Sub LoadSettings(ByVal objectType As String)
      If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

      LoadSettings(objectType, "")
   End Sub

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.LoadSettings
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Sub LoadSettings(ByVal objectType As String, ByVal objectID As String)
      If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

      ' The arguments are passed through unchanged, including empty strings from the shorter
      ' overloads.
      _connectionProps.LoadSettings(objectType, objectID)
   End Sub

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.SaveSettings
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Sub SaveSettings()
      If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

      ' Mirrors LoadSettings: both shorter overloads fill the missing arguments with empty strings
      ' and end in the two-argument call.
      SaveSettings("", "")
   End Sub

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.SaveSettings
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Sub SaveSettings(ByVal objectType As String)
      If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

      SaveSettings(objectType, "")
   End Sub

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.SaveSettings
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Sub SaveSettings(ByVal objectType As String, ByVal objectID As String)
      If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

      _connectionProps.SaveSettings(objectType, objectID)
   End Sub

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' Establish the connection to the backend SAP system
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Function Connect() As Boolean
      If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

      ' The Boolean result comes straight from ConnectionProperties.Connect, which ChangePassword
      ' also uses as its own result.
      Return (_connectionProps.Connect())
   End Function

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' Disconnect from the SAP system
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Sub Disconnect()
      If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

      ' Calls Disconnect only while the owned ConnectionProperties is still present.
      If Not _connectionProps Is Nothing Then
         _connectionProps.Disconnect()
      End If
   End Sub

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' Changes the user's password in the SAP system
   ''' </summary>
   ''' <param name="newPassword">The new password</param>
   ''' -----------------------------------------------------------------------------
   Public Function ChangePassword(ByVal newPassword As String) As Boolean
      If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

      ' The new password is stored first, so it is already set when the reconnect below runs.
      _connectionProps.NewPassword = newPassword
      ' Dropping the session before reconnecting means the change is made through a new logon
      ' rather than on the open session.
      Disconnect()
      ' Returns the result of the reconnect, so False means the logon that should apply the new
      ' password did not succeed.
      Return (Connect)
   End Function
#End Region

#Region " GetTable and OpenSQL-type methods "
   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.GetTable
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Function GetTable(ByVal tableName As String) As Table
      If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

      ' Each shorter GetTable overload fills the missing arguments with empty strings for the
      ' where and field lists and 0 for the row skip and row count, then ends in the five-argument
      ' form.
      Return (GetTable(tableName, "", "", 0, 0))
   End Function

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.GetTable
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Function GetTable(ByVal tableName As String, ByVal whereList As String) As Table
      If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

      Return (GetTable(tableName, whereList, "", 0, 0))
   End Function

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.GetTable
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Function GetTable(ByVal tableName As String, ByVal whereList As String, ByVal fieldList As String) As Table
      If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

      Return (GetTable(tableName, whereList, fieldList, 0, 0))
   End Function

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.GetTable
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Function GetTable(ByVal tableName As String, ByVal whereList As String, ByVal fieldList As String, ByVal rowSkips As Integer) As Table
      If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

      Return (GetTable(tableName, whereList, fieldList, rowSkips, 0))
   End Function

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' See ConnectionProperties.GetTable
   ''' </summary>
   ''' -----------------------------------------------------------------------------
   Public Function GetTable(ByVal tableName As String, ByVal whereList As String, ByVal fieldList As String, ByVal rowSkips As Integer, ByVal rowCount As Integer) As Table
      If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

      ' This is the only GetTable that reaches ConnectionProperties, so any change to how tables
      ' are read belongs there, not in the overloads.
      Return _connectionProps.GetTable(tableName, whereList, fieldList, rowSkips, rowCount)
   End Function

   ''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' Parses an SQL SELECT statement into its fractions to extract parameters for
   ''' appropriate GetTable(..) calls.
   ''' </summary>
   ''' <param name="sStatement">The SQL statement</param>
   ''' <param name="sFields">The fields that were passed</param>
   ''' <param name="sTable">The table that was passed</param>
   ''' <param name="sWhere">The WHERE clause that was passed</param>
   ''' <param name="sOrder">The ORDER BY clause that was passed</param>
   ''' <returns>Whether or not parsing was successful</returns>
   ''' -----------------------------------------------------------------------------
   Private Function ParseSQLStatement(ByRef sStatement As String, _
           ByRef sFields As String, _
           ByRef sTable As String, _
           ByRef sWhere As String, _
           ByRef sOrder As Object) As Boolean
      ' All results come back through the ByRef arguments; sOrder is typed Object and is written
      ' only when an ORDER BY clause is found, so a caller's earlier value survives otherwise.
      If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

      ' Starts False and becomes True only on one of the two accepted shapes, so every other input
      ' reaches the exception at the end.
      Dim parseOK As Boolean = False
      Dim parseRegex As System.Text.RegularExpressions.Regex
      Dim remainder As String

      'Now parse the string according to the constraints to build the filter
      parseRegex = New System.Text.RegularExpressions.Regex("\s*SELECT\s+([*]|(\w+(\s*[,]\s*\w+)*))\s+FROM\s+[[]?((\w|[/-])+)[]]?(.*)")

      ' The pattern is case-sensitive (no IgnoreCase option), so "select" or "from" in lower case
      ' fails the match. The groups are: 1 holds "*" or a comma-separated word list; 4 holds the
      ' table name of word characters, "/" or "-", with optional square brackets; 6 holds
      ' everything after it.
      If parseRegex.IsMatch(sStatement) Then
         ' Each Replace swaps the whole match for one group. For "SELECT matnr, maktx FROM [mara]
         ' WHERE X = 1" this gives sFields "MATNR, MAKTX" and sTable "MARA", and the remainder
         ' becomes "WHERE X = 1".
         sFields = parseRegex.Replace(sStatement, "$1").Trim.ToUpper
         sTable = parseRegex.Replace(sStatement, "$4").Trim.ToUpper
         ' The remainder keeps its case, so values in the WHERE text are passed on as written,
         ' while fields, table and order are upper-cased.
         remainder = parseRegex.Replace(sStatement, "$6").Trim

         ' The WHERE pattern is not anchored, so it matches wherever "WHERE" plus whitespace
         ' occurs in the remainder, and everything after it becomes the clause.
         If System.Text.RegularExpressions.Regex.IsMatch(remainder, "WHERE\s+(.*)") Then
            sWhere = System.Text.RegularExpressions.Regex.Replace(remainder, "WHERE\s+(.*)", "$1").Trim

            ' The greedy first group makes this split at the last "ORDER BY" in the clause. For
            ' example, "X = 1 ORDER BY MATNR" gives sOrder "MATNR" and sWhere "X = 1".
            If System.Text.RegularExpressions.Regex.IsMatch(sWhere, "(.*)ORDER\s+BY\s+(.*)") Then
               sOrder = System.Text.RegularExpressions.Regex.Replace(sWhere, "(.*)ORDER\s+BY\s+(.*)", "$2").Trim.ToUpper
               sWhere = System.Text.RegularExpressions.Regex.Replace(sWhere, "(.*)ORDER\s+BY\s+(.*)", "$1").Trim
            End If

            ' Any remainder that contains WHERE is accepted here; the clause text itself is not
            ' checked.
            parseOK = True
         Else
            ' Without a WHERE clause the remainder may only be an ORDER BY clause; its field list
            ' is taken as in the WHERE branch.
            If System.Text.RegularExpressions.Regex.IsMatch(remainder, "(.*)ORDER\s+BY\s+(.*)") Then
               sOrder = System.Text.RegularExpressions.Regex.Replace(remainder, "(.*)ORDER\s+BY\s+(.*)", "$2").Trim.ToUpper
            End If

            ' Strips a trailing ORDER BY part and accepts the statement only if nothing is left.
            ' For "ORDER BY MATNR" the leftover is empty and parsing succeeds; for "GROUP BY X"
            ' the leftover is not empty, so it fails.
            If System.Text.RegularExpressions.Regex.Replace(remainder, "(.*)ORDER\s+BY\s+(.*)", "$1").Trim = "" Then
               parseOK = True
            End If
         End If
      End If

      ' Failure is reported by throwing an exception that shows the accepted syntax, not by
      ' returning False.
      If Not parseOK Then
         Throw New ApplicationException("Syntax: " & _
                 "SELECT * | FieldList" & _
                 " FROM TableName" & _
                 " [WHERE WhereClause]" & _
                 " [ORDER BY FieldList]")
      End If
      ' Because of the throw above, this always returns True when it is reached.
      Return (parseOK)
   End Function
#End Region

#Region " IDisposable implementation "
   Public Overloads Sub Dispose() Implements IDisposable.Dispose
      ' Does the managed cleanup, then tells the GC that this object needs no finalization.
      Dispose(True)
      ' Called after Dispose(True), so suppressing finalization follows the release of the owned
      ' ConnectionProperties.
      System.GC.SuppressFinalize(Me)
   End Sub

   Private Overloads Sub Dispose(ByVal disposing As Boolean)
      ' A second Dispose call finds _disposed set and does nothing, so the ConnectionProperties is
      ' disposed at most once.
      If Not Me._disposed Then
         If disposing Then
            ' Only the managed branch does work: the owned ConnectionProperties is disposed and
            ' the reference cleared.
            If Not _connectionProps Is Nothing Then
               _connectionProps.Dispose()
               _connectionProps = Nothing
            End If
         End If
      End If

      ' Set even when disposing is False, so the object is marked dead in every path and all
      ' guarded members throw from now on.
      Me._disposed = True
   End Sub

#End Region

#Region " ICloneable Members, other IDs "


   ''' <summary>
   ''' Returns an independent copy of this object
   ''' </summary>
   ''' <returns>Copy of this object as an object</returns>
   ''' <remarks>Cast to this class after invoking this method, e.g. 
   ''' <code>Dim buf As Connection = CType(connection.Clone, Connection)</code>. 
   ''' This method does not copy the connection and internal state of
   ''' this connection.</remarks>
   Public Function Clone() As Object Implements ICloneable.Clone
      If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

      ' The new Connection's constructor creates its own ConnectionProperties. Only the settings
      ' copied below through the public setters carry over; IsConnected, Handle, RFCs, Structures,
      ' Attributes (OwnCodePage included) and the transaction flag do not.
      Dim buf As Connection = New Connection
      With buf
         ' Each line reads this object's property and writes the copy's, so every read passes this
         ' object's disposed check and every write goes through the copy's own delegation.
         .ABAPDebugOn = ABAPDebugOn
         .AllowLowerCasePassword = AllowLowerCasePassword
         .AppServerHostName = AppServerHostName
         .Client = Client
         .ConnectionString = ConnectionString
         .ConnectionType = ConnectionType
         ' The only Friend member in the list; it is reachable here because Clone runs inside the
         ' same class.
         .CustomReadTableFunction = CustomReadTableFunction
         .GatewayServerHostName = GatewayServerHostName
         .GatewayService = GatewayService
         .GroupName = GroupName
         .Language = Language
         .LogonCheck = LogonCheck
         .MessageServerHostName = MessageServerHostName
         .PartnerSystemRelease = PartnerSystemRelease
         ' The password is copied in plain form along with the logon data, so the copy can connect
         ' as the same user without being set up again.
         .Password = Password
         .R3SystemName = R3SystemName
         .R3SystemNumber = R3SystemNumber
         .SAPLogonID = SAPLogonID
         .TraceOn = TraceOn
         .UseGlobalProperties = UseGlobalProperties
         .User = User
      End With

      ' Returned as Object to meet ICloneable; callers cast it back to Connection, as the remarks
      ' above show.
      Return buf
   End Function

#End Region

End Class
