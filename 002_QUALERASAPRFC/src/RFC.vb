' Wraps one remote function call through the native RFC library. It holds the function's export
' fields, import fields, tables and exception list, writes them into a native parameter space,
' sends the call, optionally polls for the reply, and reads the results back. GetInterface fills
' those lists, either from fixed layouts for a few metadata functions or by calling
' RFC_GET_FUNCTION_INTERFACE_P and converting each returned parameter row. CallReceive takes the
' handle, structure type handles and error attributes from the shared ConnectionProperties, and
' may chain to a follow-up RFC such as a commit. The instance owns the native parameter space and
' frees it at the next call or on Dispose. All properties and all methods except Dispose throw
' ObjectDisposedException once disposed.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports System.Threading
Imports QUALERA

Public Class RFC
    Implements IDisposable

#Region "Members"

    Private _name As String
    Private _autoConnect As Boolean
    Private _connectionProps As ConnectionProperties
    Private _exportFields As Fields
    Private _importFields As Fields
    Private _tables As Tables
    Private _exceptions As ABAPExceptions

    ''' <summary>
    ''' Native parameter space from RfcAllocParamSpace, where IntPtr.Zero means none is held. It
    ''' outlives a CallReceive and is freed at the start of the next CallReceive or in Dispose.
    ''' </summary>
    Private _paramSpace As IntPtr

    ''' <summary>
    ''' Optional follow-up call that CallReceive runs after a successful receive. AfterCall sets it
    ''' to a clone of a commit or rollback function.
    ''' </summary>
    Private _nextRFC As RFC
    Private _autoRTrimValues As Boolean
    Private _providerColumnNames() As String
    Private _RFCListener As IRFCListener
    ''' <summary>
    ''' Pause between RfcListen polls in the timed wait of CallReceive, 100 ms by default.
    ''' </summary>
    Private _sleepTimeMilliSecs As Integer

    Private _disposed As Boolean = False

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Builds empty export, import and table lists tied to the same connection properties, so
    ''' GetInterface or a caller must fill them before CallReceive. The export and import lists get
    ''' their field type so that fields added later know their direction. Defaults are auto-connect
    ''' on, right-trimming on, a 100 ms poll interval and no parameter space.
    ''' </summary>
    Friend Sub New(ByVal rfcName As String, ByVal connProps As ConnectionProperties)
        Me._exportFields = New Fields(connProps)
        Me._exportFields.FieldType = Field.FieldTypeEnum.FieldTypeExport
        Me._importFields = New Fields(connProps)
        Me._importFields.FieldType = Field.FieldTypeEnum.FieldTypeImport
        Me._tables = New Tables(connProps)
        Me._exceptions = New ABAPExceptions()
        Me._paramSpace = IntPtr.Zero
        Me._autoConnect = True
        Me._providerColumnNames = Split("Type,Name,Value", ",")
        Me._sleepTimeMilliSecs = 100
        Me._autoRTrimValues = True
        Me._name = rfcName
        Me._connectionProps = connProps
    End Sub

#End Region

#Region " Properties "
    Public Property Name() As String
        Get
            ' Every accessor throws after Dispose because Dispose sets the collections and the
            ' connection to Nothing.
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
            Return _name
        End Get
        Set(ByVal Value As String)
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
            _name = Value
        End Set
    End Property
    Public Property Exports() As Fields
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
            Return _exportFields
        End Get
        Set(ByVal Value As Fields)
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
            _exportFields = Value
        End Set
    End Property
    Public Property [Imports]() As Fields
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
            Return _importFields
        End Get
        Set(ByVal Value As Fields)
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
            _importFields = Value
        End Set
    End Property
    Public Property Tables() As Tables
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
            Return _tables
        End Get
        Set(ByVal Value As Tables)
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
            _tables = Value
        End Set
    End Property
    Public Property Exceptions() As ABAPExceptions
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
            Return _exceptions
        End Get
        Set(ByVal Value As ABAPExceptions)
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
            _exceptions = Value
        End Set
    End Property
    Public Property AutoConnect() As Boolean
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
            Return _autoConnect
        End Get
        Set(ByVal Value As Boolean)
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
            _autoConnect = Value
        End Set
    End Property

    ''' <summary>
    ''' Optional hooks around the call and the receive. When no timeout is given and the listener's
    ''' SleepTimeMilliSecs is not -1, CallReceive polls through it.
    ''' </summary>
    Public Property RFCListener() As IRFCListener
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
            Return _RFCListener
        End Get
        Set(ByVal Value As IRFCListener)
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
            _RFCListener = Value
        End Set
    End Property
    Public Property SleepTimeMilliSecs() As Integer
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
            Return _sleepTimeMilliSecs
        End Get
        Set(ByVal Value As Integer)
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
            _sleepTimeMilliSecs = Value
        End Set
    End Property
    ''' <summary>
    ''' The getter reports AfterCallUnknown when NextRFC holds some other function. Passing it to
    ''' the setter matches no case and leaves NextRFC unchanged.
    ''' </summary>
    Enum AfterCallEnum
        AfterCallUnknown = -1
        AfterCallNone = 0
        AfterCallCommit
        AfterCallRollback
    End Enum
    ''' <summary>
    ''' Derived from NextRFC by name rather than stored. Example: setting AfterCallCommit stores a
    ''' clone of BAPI_TRANSACTION_COMMIT from the connection's RFC list, so the getter reads that
    ''' name back and returns AfterCallCommit. Assigning NextRFC any other function makes it return
    ''' AfterCallUnknown.
    ''' </summary>
    Public Property AfterCall() As AfterCallEnum
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
            If _nextRFC Is Nothing Then
                Return AfterCallEnum.AfterCallNone
            Else
                Select Case _nextRFC.Name
                    Case "BAPI_TRANSACTION_COMMIT"
                        Return AfterCallEnum.AfterCallCommit
                    Case "BAPI_TRANSACTION_ROLLBACK"
                        Return AfterCallEnum.AfterCallRollback
                    Case Else
                        Return AfterCallEnum.AfterCallUnknown
                End Select
            End If
        End Get
        Set(ByVal Value As AfterCallEnum)
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
            Select Case Value
                Case AfterCallEnum.AfterCallCommit
                    ' A clone is chained, which comes from the Clone method below with its own
                    ' parameter space, rather than the registered instance itself.
                    _nextRFC = _connectionProps.RFCs.Item("BAPI_TRANSACTION_COMMIT").Clone
                Case AfterCallEnum.AfterCallRollback
                    _nextRFC = _connectionProps.RFCs.Item("BAPI_TRANSACTION_ROLLBACK").Clone
                Case AfterCallEnum.AfterCallNone
                    _nextRFC = Nothing
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Any RFC can be chained here. Setting it directly bypasses AfterCall, whose getter then
    ''' classifies it by name.
    ''' </summary>
    Public Property NextRFC() As RFC
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
            Return _nextRFC
        End Get
        Set(ByVal Value As RFC)
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
            _nextRFC = Value
        End Set
    End Property
    Public Property AutoRTrimValues() As Boolean
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
            Return _autoRTrimValues
        End Get
        Set(ByVal Value As Boolean)
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
            ' The flag is pushed to every field that exists now, including each table's fields.
            ' Fields added after this assignment are not touched by this setter.
            _autoRTrimValues = Value
            Dim fld As Field
            For Each fld In _exportFields
                fld.AutoRTrimValue = _autoRTrimValues
            Next
            For Each fld In _importFields
                fld.AutoRTrimValue = _autoRTrimValues
            Next
            For Each tbl As Table In _tables
                For Each fld In tbl.Fields
                    fld.AutoRTrimValue = _autoRTrimValues
                Next
            Next
        End Set
    End Property
    Friend Property ConnectionProps() As ConnectionProperties
        Get
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
            Return _connectionProps
        End Get
        Set(ByVal Value As ConnectionProperties)
            If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
            ' The export, import, table and exception lists are pointed at the same connection, so
            ' structure lookups for every part of this call use one source.
            _connectionProps = Value
            _exportFields.ConnectionProps = _connectionProps
            _importFields.ConnectionProps = _connectionProps
            _tables.ConnectionProps = _connectionProps
            _exceptions.ConnectionProps = _connectionProps
        End Set
    End Property
#End Region

#Region " Methods "

    ''' <summary>
    ''' Passing -1 skips the timed polling loop, so the wait is decided by the listener, if any, or
    ''' by RfcReceiveExt.
    ''' </summary>
    Public Function CallReceive() As Boolean
        If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
        Return CallReceive(-1)
    End Function

    ''' <summary>
    ''' The flag lets a call made while the connection is being set up skip the auto-connect
    ''' step instead of entering Connect again. It is cleared again below whether a connect
    ''' happened, failed or was skipped.
    ''' </summary>
    Private _connecting As Boolean
    ''' <summary>
    ''' Returns True after a completed receive and False only when a wait timed out and the call was
    ''' cancelled; every other failure throws. Order: connect if needed, free any earlier parameter
    ''' space, allocate a new one sized by the three stack lists, write exports and tables, send,
    ''' bind import slots, optionally poll, receive, then copy results into fields and tables and
    ''' run NextRFC.
    ''' </summary>
    Public Function CallReceive(ByVal timeoutSecs As Integer) As Boolean

        If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)

        Dim result As Boolean
        Dim timeOutOccurred As Boolean = False
        Dim rc As RfcRcEnum

        If Me.AutoConnect And Not _connecting Then
            _connecting = True
            Try
                ' A False from Connect becomes an ApplicationException, so no parameter space is
                ' allocated without a connection.
                If Not _connectionProps.Connect Then
                    Throw New ApplicationException("Connection is not set")
                End If
            Finally
                _connecting = False
            End Try
        End If
        _connecting = False

        ' The space from the previous call is released here, so each call starts with a fresh
        ' space sized for the current parameter lists. A failed free throws before anything new is
        ' allocated.
        If Not _paramSpace.Equals(IntPtr.Zero) Then
            rc = RfcFreeParamSpace(_paramSpace)
            If rc <> RfcRcEnum.RFC_OK Then
                Throw New ApplicationException(String.Format("Call to {0} failed: {1}", "RfcFreeParamSpace", rc))
            End If
            _paramSpace = IntPtr.Zero
        End If

        ' The stack lists decide which parameters are sent and in what order. The slot index i
        ' used below is the position in these lists, so it must stay within the counts given to
        ' RfcAllocParamSpace.
        Dim exportsStack As ArrayList = _exportFields.GetStackCollection()
        Dim importsStack As ArrayList = _importFields.GetStackCollection()
        Dim tablesStack As ArrayList = _tables.GetStackCollection

        ' Example: 2 exports, 1 import and 3 tables give export slots 0 to 1, import slot 0 and
        ' table slots 0 to 2, and the loops below fill them by index.
        _paramSpace = RfcAllocParamSpace(exportsStack.Count, importsStack.Count, tablesStack.Count)

        If _paramSpace.Equals(IntPtr.Zero) Then
            ' A zero handle from the allocation stops the call before any slot is written.
            Throw New ApplicationException("100")
        End If

        Dim i As Integer
        Dim fld As Field
        i = 0
        For Each fld In exportsStack
            fld.AddExportToStack(_paramSpace, i)
            i = i + 1
        Next
        i = 0
        Dim tbl As Table
        For Each tbl In tablesStack
            ' A table without a native handle gets one from ItCreate using its internal row
            ' length. A table that already has a handle reuses it.
            Dim h As IntPtr = tbl.Handle
            If (h = IntPtr.Zero) Then
                tbl.Handle = ItCreate(tbl.Name, tbl.InternalLength, 0, 0)
            End If
            ' The row type handle is looked up by the table's StructureName in the connection's
            ' structure list, so StructureName must be set before the call.
            rc = CType(RfcAddTable(_paramSpace, i, tbl.Name, tbl.Name.Length, _
                _connectionProps.Structures.Item(tbl.StructureName).TypeHandle, tbl.InternalLength, tbl.Handle), RfcRcEnum)
            If rc <> RfcRcEnum.RFC_OK Then
                Throw New ApplicationException(String.Format("Call to {0} failed: {1}", "RfcAddTable", rc))
            End If
            i = i + 1
        Next

        ' The listener's OnBeforeCall runs just before the request is sent.
        If RFCListener IsNot Nothing Then
            RFCListener.OnBeforeCall()
        End If
        ' RfcCallExt only sends the request. The reply is collected later by RfcReceiveExt, which
        ' lets the polling below run in between.
        rc = CType(RfcCallExt(_connectionProps.Handle, _paramSpace, _name), RfcRcEnum)
        If rc <> RfcRcEnum.RFC_OK Then
            Throw New ApplicationException(String.Format("Call to {0} failed: {1}", "RfcCallExt", rc))
        End If

        ' Import slots are bound after sending and before the receive that writes the returned
        ' values into them. Import copies those values into the fields later.
        i = 0
        For Each fld In importsStack
            fld.AddImportToStack(Me._paramSpace, i)
            i = i + 1
        Next
        Dim msg As Text.StringBuilder = New Text.StringBuilder(512)
        ' Timed wait, where an RfcListen result of RFC_RETRY means no reply yet. Example: with
        ' timeoutSecs 5 and a 100 ms sleep, it polls about fifty times. The first RFC_RETRY seen
        ' after start plus 5 seconds triggers a soft cancel and sets timeOutOccurred, so no
        ' receive is attempted and the method returns False.
        If (timeoutSecs <> -1) Then

            Dim loopStartTime As Date = Now
            While (True)
                rc = RfcListen(_connectionProps.Handle)
                Select Case rc
                    Case RfcRcEnum.RFC_RETRY
                        If Now > DateAdd(DateInterval.Second, timeoutSecs, loopStartTime) Then
                            timeOutOccurred = True
                            ' Only RFC_CANCELED keeps the connection. RFC_CLOSED and the Case Else
                            ' branch both disconnect it.
                            rc = CType(RfcCancel(_connectionProps.Handle, RfcCancelTypeEnum.RfcCancelTypeSoft), RfcRcEnum)
                            Select Case rc
                                Case RfcRcEnum.RFC_CANCELED

                                Case RfcRcEnum.RFC_CLOSED
                                    _connectionProps.Disconnect()
                                Case Else
                                    _connectionProps.Disconnect()
                            End Select
                            Exit While
                        Else
                            Thread.Sleep(Me.SleepTimeMilliSecs)
                        End If
                    Case RfcRcEnum.RFC_OK
                        Exit While
                    Case Else
                        ' Any listen result other than retry or OK raises an RFCException built
                        ' from the connection's attributes and code page dictionary.
                        Throw New RFCException("RfcListen", rc, _connectionProps.Attributes, _connectionProps.CodePageDictionary)
                End Select
            End While

        ElseIf RFCListener IsNot Nothing AndAlso RFCListener.SleepTimeMilliSecs <> -1 Then
            ' In this loop timeOutOccurred is set nowhere but the OnNoDataAvailable call, so
            ' only the listener can end the wait early. A listener SleepTimeMilliSecs of -1
            ' skips polling, and RfcReceiveExt is then reached directly.
            While (True)
                rc = RfcListen(_connectionProps.Handle)
                Select Case rc
                    Case RfcRcEnum.RFC_RETRY
                        ' The listener decides the timeout by setting the ByRef flag. While it
                        ' stays False, the loop sleeps for the listener's own interval and polls
                        ' again.
                        Me.RFCListener.OnNoDataAvailable(timeOutOccurred)
                        If timeOutOccurred Then
                            ' The cancel is handled the same way as in the timed loop: a cancel
                            ' keeps the connection and any other result disconnects.
                            rc = CType(RfcCancel(_connectionProps.Handle, RfcCancelTypeEnum.RfcCancelTypeSoft), RfcRcEnum)
                            Select Case rc
                                Case RfcRcEnum.RFC_CANCELED

                                Case RfcRcEnum.RFC_CLOSED
                                    _connectionProps.Disconnect()
                                Case Else
                                    _connectionProps.Disconnect()
                            End Select
                            Exit While
                        Else
                            Thread.Sleep(Me.RFCListener.SleepTimeMilliSecs)
                        End If
                    Case RfcRcEnum.RFC_OK
                        Exit While
                    Case Else
                        Throw New RFCException("RfcListen", rc, _connectionProps.Attributes, _connectionProps.CodePageDictionary)
                End Select
            End While
        End If

        ' The receive runs only when no timeout occurred. With timeoutSecs -1 and no polling
        ' listener, this block is reached right after the import slots are bound.
        If Not timeOutOccurred Then

            If RFCListener IsNot Nothing Then
                RFCListener.OnBeforeReceive()
            End If
            rc = RfcReceiveExt(_connectionProps.Handle, _paramSpace, msg)
            If RFCListener IsNot Nothing Then
                RFCListener.OnAfterRecieve()
            End If
            If (rc <> RfcRcEnum.RFC_OK) Then
                Dim rfcError As RFCException = New RFCException("RfcReceiveExt", rc, _connectionProps.Attributes, _connectionProps.CodePageDictionary)
                ' Logon failures and application exceptions keep the connection open. Every other
                ' error group disconnects before the exception is thrown.
                Select Case rfcError.Group
                    Case RfcErrorGroupEnum.RfcErrorLogonFailure, RfcErrorGroupEnum.RfcErrorApplicationException
                        'These error codes are at least resulted by an established connection.
                    Case Else
                        _connectionProps.Disconnect()
                End Select
                Throw rfcError
            End If

            ' The connection's ping timeout is reset only after a successful receive.
            _connectionProps.ResetPingTimeout()

            ' Each table's row count comes from ItFill on its handle, and tables with rows are
            ' moved to their first row. This loop covers all of _tables, not only the stack list
            ' used for sending.
            For Each tbl In _tables
                tbl.RecordCount = ItFill(tbl.Handle)
                If tbl.RecordCount > 0 Then tbl.MoveFirst()
            Next


            ' Fields copy their values out of the bound import slots only now, after the receive
            ' succeeded.
            For Each fld In importsStack
                fld.Import()
            Next

            ' The chained call uses the parameterless overload, so it waits without a timeout. Its
            ' failure throws out of this method even though this call already completed.
            If Not _nextRFC Is Nothing Then _nextRFC.CallReceive()

            result = True
        Else
        End If
        ' result is still False on the timeout path.
        Return result

    End Function

    ''' <summary>
    ''' Copies the parameter lists and any chained call into a new instance on the same connection.
    ''' The copy starts with no parameter space, auto-connect on, a 100 ms poll interval and no
    ''' listener, because only the members listed here are copied. AutoRTrimValues is set last so it
    ''' reaches every copied field.
    ''' </summary>
    Public Function Clone() As RFC
        If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
        Dim copy As RFC = New RFC(_name, _connectionProps)
        copy.Exports = Exports.Clone
        copy.Imports = [Imports].Clone
        copy.Tables = Tables.Clone
        copy.Exceptions = Exceptions.Clone
        If Not _nextRFC Is Nothing Then
            copy.NextRFC = _nextRFC.Clone
        End If
        copy.AutoRTrimValues = _autoRTrimValues
        Return copy
    End Function



    ''' <summary>
    ''' Fills the export, import, table and exception lists for _name. RFCPING gets nothing, and
    ''' three metadata functions get fixed layouts. Every other name is described by calling a clone
    ''' of RFC_GET_FUNCTION_INTERFACE_P, so that function's own layout cannot come from itself.
    ''' </summary>
    Friend Sub GetInterface()
        If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
        Dim paramsTable As Table

        Select Case _name
            Case "RFCPING"
                ' Special case because no parameters and no exceptions

            Case "RFC_GET_FUNCTION_INTERFACE_P"

                ' Connecting first makes the partner release available for the version checks
                ' below.
                If Not _connectionProps.IsConnected Then
                    _connectionProps.Connect()
                End If
                ' Exports
                _exportFields.Add("FUNCNAME", RfcDataTypeEnum.TYPC, 30)
                _exportFields.Add("LANGUAGE", RfcDataTypeEnum.TYPC, 1).IsOptional = True
                ' Release checks compare text, not numbers. The first character of
                ' PartnerSystemRelease is compared with a digit, so a release beginning with 6 or
                ' higher adds NONE_UNICODE_LENGTH.
                If Left(_connectionProps.Attributes.PartnerSystemRelease, 1) >= "6" Then
                    ' This feature is new ($RFC_ALLOW_NONUC_PARAM_LENGTH), which
                    ' allows a length of 500 chars instead of 70 chars (what we would
                    ' have with non-UC DB during field list retrieval 
                    _exportFields.Add("NONE_UNICODE_LENGTH", RfcDataTypeEnum.TYPC, 1)
                End If

                ' Tables
                paramsTable = _tables.Add("PARAMS_P")
                ' StructureName is set before Fields because CallReceive later looks up the
                ' table's type handle by this name.
                paramsTable.StructureName = "RFC_FINT_P"
                paramsTable.Fields = _connectionProps.Structures("RFC_FINT_P").Fields.Clone

                ' Exceptions
                With _exceptions.Add("FU_NOT_FOUND")
                    .Text = "Function module not available"
                End With
                With _exceptions.Add("NAMETAB_FAULT")
                    .Text = "Error in opening/editing the NAMETAB"
                End With

            Case "RFC_GET_STRUCTURE_DEFINITION_P"
                If Not _connectionProps.IsConnected Then
                    _connectionProps.Connect()
                End If

                ' Exports
                _exportFields.Add("TABNAME", RfcDataTypeEnum.TYPC, 30)

                ' Imports
                _importFields.Add("TABLENGTH", RfcDataTypeEnum.TYPNUM, 6)

                ' Tables
                paramsTable = Me.Tables.Add("FIELDS")
                paramsTable.StructureName = "RFC_FLDS_P"
                paramsTable.Fields = _connectionProps.Structures("RFC_FLDS_P").Fields.Clone

                ' Exceptions
                With _exceptions.Add("TABLE_NOT_ACTIVE")
                    .Text = "Table is not active"
                End With

            Case "DDIF_FIELDINFO_GET"
                If Not _connectionProps.IsConnected Then
                    _connectionProps.Connect()
                End If
                ' Example: release 46C starts with 4 and takes the longer list with defaults,
                ' while 31I takes the older list with FIELDNAME and TABNAME lengths of 10 instead
                ' of 30.
                If Left(_connectionProps.Attributes.PartnerSystemRelease, 1) >= "4" Then
                    ' These parameters were introduced in R/3 4.0
                    _exportFields.Add("ALL_TYPES", RfcDataTypeEnum.TYPC, 1, 0, "' '")
                    _exportFields.Add("FIELDNAME", RfcDataTypeEnum.TYPC, 30, 0, "' '") ' FIELD command needs a value
                    If Left(_connectionProps.Attributes.PartnerSystemRelease, 1) >= "6" Then
                        _exportFields.Add("GROUP_NAMES", RfcDataTypeEnum.TYPC, 1)
                    End If
                    _exportFields.Add("LANGU", RfcDataTypeEnum.TYPC, 1, 0, "SY-LANGU")
                    _exportFields.Add("LFIELDNAME", RfcDataTypeEnum.TYPC, 132, 0, "' '") ' FIELD command needs a value
                    _exportFields.Add("TABNAME", RfcDataTypeEnum.TYPC, 30)
                    If Left(_connectionProps.Attributes.PartnerSystemRelease, 1) >= "6" Then
                        _exportFields.Add("UCLEN", RfcDataTypeEnum.TYPX, 1)
                    End If
                    _importFields.Add("DDOBJTYPE", RfcDataTypeEnum.TYPC, 8)
                Else
                    _exportFields.Add("FIELDNAME", RfcDataTypeEnum.TYPC, 10)
                    _exportFields.Add("LANGU", RfcDataTypeEnum.TYPC, 1)
                    _exportFields.Add("TABNAME", RfcDataTypeEnum.TYPC, 10)
                    _exportFields.Add("DDOBJTYPE", RfcDataTypeEnum.TYPC, 8)
                End If

                Dim importStructure As Field
                ' Both structured imports take their field layout from the connection's structure
                ' of the same name.
                importStructure = _importFields.Add("DFIES_WA", RfcDataTypeEnum.TYPSTRUCT)
                importStructure.StructureName = "DFIES"
                importStructure.Fields = _connectionProps.Structures("DFIES").Fields.Clone
                importStructure = _importFields.Add("X030L_WA", RfcDataTypeEnum.TYPSTRUCT)
                importStructure.StructureName = "X030L"
                importStructure.Fields = _connectionProps.Structures("X030L").Fields.Clone

                ' Tables
                Dim tbl As Table
                tbl = _tables.Add("DFIES_TAB")
                tbl.StructureName = "DFIES"
                tbl.Fields = _connectionProps.Structures("DFIES").Fields.Clone

                tbl = _tables.Add("FIXED_VALUES")
                tbl.StructureName = "DDFIXVALUES"
                tbl.Fields = _connectionProps.Structures("DDFIXVALUES").Fields.Clone

                Dim exp As ABAPException = _exceptions.Add("INTERNAL_ERROR")
                exp.Text = "Internal Error Occurred"

                exp = _exceptions.Add("NOT_FOUND")
                exp.Text = "Nothing found"

            Case "RFC_GET_UNICODE_STRUCTURE"
                If Not _connectionProps.IsConnected Then
                    _connectionProps.Connect()
                End If
                ' Releases whose first character is below 6 are refused before any parameter is
                ' added.
                If Left(_connectionProps.Attributes.PartnerSystemRelease, 1) < "6" Then
                    Throw New System.ApplicationException("RFC not supported on this system")
                End If

                ' Exports
                _exportFields.Add("ALLOW_HALF_DEEP", RfcDataTypeEnum.TYPC, 1)
                _exportFields.Add("SKIP_UCS_4_INFO", RfcDataTypeEnum.TYPC, 1)
                _exportFields.Add("SKIP_UTF16_INFO", RfcDataTypeEnum.TYPC, 1)
                _exportFields.Add("TABNAME", RfcDataTypeEnum.TYPC, 30)

                ' Imports
                _importFields.Add("B1_TABLENGTH", RfcDataTypeEnum.TYPINT, 4)
                _importFields.Add("B2_TABLENGTH", RfcDataTypeEnum.TYPINT, 4)
                _importFields.Add("B4_TABLENGTH", RfcDataTypeEnum.TYPINT, 4)
                _importFields.Add("CHAR_LENGTH", RfcDataTypeEnum.TYPINT, 4)
                _importFields.Add("UUID", RfcDataTypeEnum.TYPX, 16)

                ' Tables
                Dim paramsTable2 As Table = _tables.Add("FIELDS")
                paramsTable2.StructureName = "RFC_FLDS_U"
                paramsTable2.Fields = _connectionProps.Structures("RFC_FLDS_U").Fields.Clone

                ' Exceptions
                With _exceptions.Add("CANNOT_GENERATE1")
                    .Text = "Grösse in 1-Byte-per-Charakter-System lässt sich nicht ermitteln"
                End With
                With _exceptions.Add("CANNOT_GENERATE2")
                    .Text = "Grösse in 2-Bytes-per-Charakter-System lässt sich nicht ermitteln"
                End With
                With _exceptions.Add("CANNOT_GENERATE4")
                    .Text = "Grösse in 4-Bytes-per-Charakter-System lässt sich nicht ermitteln"
                End With
                With _exceptions.Add("TABLE_NOT_ACTIVE")
                    .Text = "Tabelle/Struktur ist nicht aktiv vorhanden"
                End With
                With _exceptions.Add("UNSUPPORTED_TYPE")
                    .Text = "Stuktur beinhaltet Typen, die nicht unterstützt sind"
                End With

            Case Else
                Dim rfcDescribeFunction As RFC
                ' The describing call is a separate clone with its own fields and parameter space,
                ' and it is disposed once its rows are read.
                rfcDescribeFunction = _connectionProps.RFCs("RFC_GET_FUNCTION_INTERFACE_P").Clone
                rfcDescribeFunction.Exports("FUNCNAME").Value = _name
                With _connectionProps
                    ' The flag is set only for release 6 or higher together with a one-byte own
                    ' character size.
                    If Left(.Attributes.PartnerSystemRelease, 1) >= "6" And .Attributes.OwnCharSize = 1 Then
                        ' This feature is new ($RFC_ALLOW_NONUC_PARAM_LENGTH), which
                        ' allows a length of 500 chars instead of 70 chars (what we would
                        ' have with non-UC DB during field list retrieval 
                        rfcDescribeFunction.Exports("NONE_UNICODE_LENGTH").Value = "X"
                    End If
                End With
                ' CallReceive throws on failure, so nothing is added when the description cannot
                ' be fetched.
                rfcDescribeFunction.CallReceive()

                Dim paramsRecordSet As Table = rfcDescribeFunction.Tables("PARAMS_P")
                If paramsRecordSet.RecordCount > 0 Then paramsRecordSet.MoveFirst()

                While Not paramsRecordSet.EOF
                    Dim paramClass As String
                    paramClass = rfcDescribeFunction.Tables("PARAMS_P").Fields("PARAMCLASS").Value.ToString()
                    ' Directions are swapped. A parameter the remote function exports (E) is
                    ' received here, so it becomes an import field, and a remote import (I) is
                    ' sent from here, so it becomes an export field. The EXID code picks the data
                    ' type from the connection's DataTypes list.
                    Select Case paramClass
                        Case "E"    'Export parameter
                            Dim es_dataType As RfcDataTypeEnum
                            es_dataType = _connectionProps.DataTypes(Trim(CStr(paramsRecordSet.Fields("EXID").Value))).DataType
                            With _importFields.Add(Trim(CStr(paramsRecordSet.Fields("PARAMETER").Value)))
                                .DataType = es_dataType
                                .InternalLength = CInt(paramsRecordSet.Fields("INTLENGTH").Value)
                                .StructureName = Trim(CStr(paramsRecordSet.Fields("TABNAME").Value))
                                ' The first three characters of the release are compared as text
                                ' with 46C. So 46C, 470 and 620 pass and 45B does not, and older
                                ' releases leave IsOptional unchanged.
                                If Left(_connectionProps.Attributes.PartnerSystemRelease, 3) >= "46C" Then
                                    ' This parameter is only available in SAP 4.6c, therefore
                                    ' adding it breaks connectivity to earlier releases.
                                    .IsOptional = (CStr(paramsRecordSet.Fields("OPTIONAL").Value) = "X")
                                End If
                                .Decimals = CInt(paramsRecordSet.Fields("DECIMALS").Value)
                                Select Case .DataType
                                    Case RfcDataTypeEnum.TYPSTRUCT
                                        .Fields = _connectionProps.Structures(.StructureName).Fields.Clone
                                End Select
                            End With
                        Case "I"    'Import parameter
                            Dim is_dataType As RfcDataTypeEnum
                            is_dataType = _connectionProps.DataTypes(Trim(CStr(paramsRecordSet.Fields("EXID").Value))).DataType
                            With _exportFields.Add(Trim(CStr(paramsRecordSet.Fields("PARAMETER").Value)))
                                .DataType = is_dataType
                                .InternalLength = CInt(paramsRecordSet.Fields("INTLENGTH").Value)
                                .StructureName = Trim(CStr(paramsRecordSet.Fields("TABNAME").Value))
                                If Left(_connectionProps.Attributes.PartnerSystemRelease, 3) >= "46C" Then
                                    ' This parameter is only available in SAP 4.6c, therefore
                                    ' adding it breaks connectivity to earlier releases.
                                    .IsOptional = (CStr(paramsRecordSet.Fields("OPTIONAL").Value) = "X")
                                End If
                                .Decimals = CInt(paramsRecordSet.Fields("DECIMALS").Value)
                                ' Only fields that this side sends take a Default from the row.
                                .Default = Trim(CStr(paramsRecordSet.Fields("DEFAULT").Value))
                                Select Case .DataType
                                    Case RfcDataTypeEnum.TYPSTRUCT
                                        .Fields = _connectionProps.Structures(.StructureName).Fields.Clone
                                End Select
                            End With
                        Case "T"    ' Tables parameter
                            Dim es_dataType As RfcDataTypeEnum
                            es_dataType = _connectionProps.DataTypes(Trim(CStr(paramsRecordSet.Fields("EXID").Value))).DataType
                            ' Only table parameters whose EXID maps to a structure type are added.
                            ' Other table rows are passed over.
                            Select Case es_dataType
                                Case RfcDataTypeEnum.TYPSTRUCT
                                    Dim es_table As Table
                                    es_table = _tables.Add(Trim(CStr(paramsRecordSet.Fields("PARAMETER").Value)))
                                    es_table.StructureName = Trim(CStr(paramsRecordSet.Fields("TABNAME").Value))
                                    If Left(_connectionProps.Attributes.PartnerSystemRelease, 3) >= "46C" Then
                                        ' This parameter is only available in SAP 4.6c, therefore
                                        ' adding it breaks connectivity to earlier releases.
                                        es_table.IsOptional = (CStr(paramsRecordSet.Fields("OPTIONAL").Value) = "X")
                                    End If
                                    es_table.Fields = _connectionProps.Structures(es_table.StructureName).Fields.Clone
                            End Select
                        Case "X"    'Exception parameter
                            With _exceptions.Add(Trim(CStr(paramsRecordSet.Fields("PARAMETER").Value)))
                                .Text = Trim(CStr(paramsRecordSet.Fields("PARAMTEXT").Value))
                            End With
                    End Select
                    ' Rows are walked with MoveNext until EOF. MoveFirst above is issued only when
                    ' rows exist.
                    paramsRecordSet.MoveNext()
                End While
                ' Disposing frees the describing clone's fields, tables and parameter space after
                ' all rows are converted.
                rfcDescribeFunction.Dispose()

                Dim msg As String = String.Empty
                Dim recList As Boolean = False
                Dim n As Integer = 0

                ' Looks for any two exceptions with the same text by comparing each entry with the
                ' ones after it. The first match sets recList and leaves the loop. Example: texts
                ' x, y, x match at n 0 and i 2.
                While Not recList AndAlso n < _exceptions.Count
                    msg = _exceptions.Item(n).Text
                    For i As Integer = n + 1 To _exceptions.Count - 1
                        If msg.Equals(_exceptions.Item(i).Text) Then
                            recList = True
                            Exit While
                        End If
                    Next
                    n = n + 1
                End While

                ' try to get error message from dictionary if error message is duplicated
                Try
                    ' The FUNCT table is read only when texts repeat, and never for the three
                    ' table-reading functions named here. It is read for this function's exception
                    ' rows (KIND X) in the logon language, with quotes in the name doubled for the
                    ' where clause.
                    If recList AndAlso Not Name.Equals("RFC_READ_TABLE", _
                      StringComparison.InvariantCultureIgnoreCase) AndAlso _
                        Not Name.Equals("TABLE_ENTRIES_GET_VIA_RFC", _
                      StringComparison.InvariantCultureIgnoreCase) AndAlso _
                        Not Name.Equals(ConnectionProps.CustomReadTableFunction, _
                      StringComparison.InvariantCultureIgnoreCase) Then
                        With _connectionProps
                            paramsRecordSet = .GetTable("FUNCT", "FUNCNAME = '" + Name.ToUpper().Replace("'", "''") + _
                              "'  AND SPRAS = '" + _connectionProps.Attributes.Language + "' AND KIND = 'X'", "", 0, 0)
                        End With
                        ' Go through the exceptions and check if it is in the dictionary
                        ' If not, then assign the text to the name
                        For h As Integer = 0 To _exceptions.Count - 1

                            ' An exception with no FUNCT row gets its own name as text, so
                            ' exceptions that shared a text become distinct. Entries found there
                            ' keep their text.
                            Dim inDict As Boolean = False

                            For k As Integer = 0 To paramsRecordSet.Count - 1
                                ' AbsolutePosition is one-based, hence k + 1.
                                paramsRecordSet.AbsolutePosition = k + 1
                                If _exceptions.Item(h).Name.Equals(paramsRecordSet.Fields("PARAMETER").Value) Then
                                    inDict = True
                                    Exit For
                                End If
                            Next

                            If Not inDict Then
                                _exceptions.Item(h).Text = _exceptions.Item(h).Name
                            End If
                        Next
                    End If
                Catch
                    ' ignore any error while getting dict info (it is not critical)
                End Try

        End Select

    End Sub

    ''' <summary>
    ''' Maps a one-based row over exports, then imports, then tables, and returns the matching list
    ''' and the count of rows before it. Example: with 3 exports and 2 imports, row 3 gives exports
    ''' with offset 0, row 4 gives imports with offset 3, and row 6 gives tables with offset 5. Rows
    ''' of 0 or below fall into exports, and in the table case foundFields is left as passed.
    ''' </summary>
    Private Sub ProviderItemLookup(ByVal row As Integer, ByRef foundFields As Fields, ByRef foundTables As Tables, ByRef rowOffset As Integer)
        If _disposed Then Throw New ObjectDisposedException(Me.GetType.Name)
        If row <= _exportFields.Count Then
            foundFields = _exportFields
            rowOffset = 0
        ElseIf row <= _exportFields.Count + _importFields.Count Then
            foundFields = _importFields
            rowOffset = _exportFields.Count
        Else
            foundTables = _tables
            rowOffset = _exportFields.Count + _importFields.Count
        End If
    End Sub

#Region "IDisposable Members"
    ''' <summary>
    ''' Releases the managed members and the native space, then suppresses finalization.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' With disposing True, fields and tables are disposed and the lists are cleared and dropped.
    ''' In either case a held parameter space is freed. Once the flag is set, later calls skip all
    ''' of this.
    ''' </summary>
    Private Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me._disposed Then
            If disposing Then
                If Not _importFields Is Nothing Then
                    For Each fld As Field In _importFields
                        fld.Dispose()
                    Next

                    _importFields.Clear()
                    _importFields = Nothing
                End If

                If Not _exportFields Is Nothing Then
                    For Each fld As Field In _exportFields
                        fld.Dispose()
                    Next

                    _exportFields.Clear()
                    _exportFields = Nothing
                End If

                For Each tbl As Table In _tables
                    tbl.Dispose()
                Next

                _tables.Clear()
                _tables = Nothing

                _exceptions.Clear()
                _exceptions = Nothing


                ' Only the reference is dropped. The connection is not disconnected or disposed
                ' here, because clones made by Clone share it.
                _connectionProps = Nothing

                _RFCListener = Nothing
            End If
            If Not _paramSpace.Equals(IntPtr.Zero) Then
                Dim rc As Integer
                rc = CInt(RfcFreeParamSpace(_paramSpace))
                If rc <> 0 Then Throw New ApplicationException(String.Format("Call to {0} failed: {1}", "RfcFreeParamSpace", rc))
                _paramSpace = IntPtr.Zero
            End If
        End If

        Me._disposed = True
    End Sub
#End Region

#End Region

End Class
