' Serves one RFC function to an SAP client and manages a name-keyed set of such functions, plus a
' byte-array data type for structure fields. When the client calls, OnRfcCallHandler runs three
' steps in order: GetData moves the client's parameters into unmanaged parameter space, the user
' delegate runs, and SendData returns the export fields. _paramSpace is shared by those steps.
' GetData allocates it, SendData frees it after sending, and Dispose frees any that remain.
' ServerFunctionCollection rejects duplicate names, installs each function on the Server when it
' is added, uninstalls it on removal, and disposes only the functions it built itself.
Imports System.Collections.Specialized
Imports System.Runtime.InteropServices
Imports System.Text

Public Class ServerFunction
    Implements IDisposable

#Region " Private Members "
    ' Flag: Has Dispose already been called? 
    Private _disposed As Boolean = False
    Private _name As String
    Private _description As String
    Private _imports As Fields
    Private _exports As Fields
    Private _tables As Tables
    ''' <summary>
    ''' Handle to unmanaged RFC parameter space; IntPtr.Zero means none is held, and every free
    ''' resets it to zero so it is never freed twice.
    ''' </summary>
    Private _paramSpace As IntPtr
    ''' <summary>
    ''' Supplies the ConnectionProps given to the field and table collections, the RFC definitions
    ''' used for auto-creation, and the structure type handles used for tables.
    ''' </summary>
    Private _clientConnection As Connection
    Private _connectionString As String = String.Empty
    Private _onRfcCallHandler As OnRfcCallDelegate
    ''' <summary>
    ''' True only for instances built through the auto-create path; ServerFunctionCollection.Remove
    ''' disposes only these.
    ''' </summary>
    Private _wasAutoCreated As Boolean = False

#End Region

#Region " Public Constructor "

    ''' <summary>
    ''' Object used to represent a function to be called by an SAP client.  
    ''' This class should never be declared directly by the programmer.  It is only ever 
    ''' instantiated by the Server component of this namespace.
    ''' </summary>
    ''' <param name="name">Name of function in SAP system</param>
    ''' <param name="description">Description of function in SAP system</param>
    ''' <param name="rfcServer">Reference to the class that handles SAP servers for this library</param>
    ''' <param name="onRfcCallHandler">Delegate that to be called when function is called by the client.</param>
    Public Sub New(ByVal name As String, _
                   ByVal description As String, _
                   ByVal rfcServer As Server, _
                   ByVal onRfcCallHandler As OnRfcCallDelegate)
        ' Passing False leaves Imports, Exports and Tables empty, so the caller defines the
        ' parameters.
        Me.New(name, description, rfcServer, False, onRfcCallHandler)
    End Sub

    Friend Sub New(ByVal name As String, _
                   ByVal description As String, _
                   ByVal rfcServer As Server, _
                   ByVal isAutoCreate As Boolean, _
                   ByVal onRfcCallHandler As OnRfcCallDelegate)
        If (name Is Nothing) Then Throw New ArgumentNullException("name")
        If (description Is Nothing) Then Throw New ArgumentNullException("description")
        If (rfcServer Is Nothing) Then Throw New ArgumentNullException("rfcServer")
        If (onRfcCallHandler Is Nothing) Then Throw New ArgumentNullException("onRfcCallHandler")

        _name = name
        _description = description

        _clientConnection = rfcServer.ClientConnection
        ' Each collection is tied to the client connection's ConnectionProps, so its fields
        ' convert values the way that connection does.
        _imports = New Fields(_clientConnection.ConnectionProps)
        _exports = New Fields(_clientConnection.ConnectionProps)
        _tables = New Tables(_clientConnection.ConnectionProps)

        ' Only ServerFunctionCollection.Add(name, description, handler) passes True here.
        If (isAutoCreate) Then
            If (_clientConnection Is Nothing) Then
                Throw New ArgumentNullException("clientConnection")
            End If

            ' The RFC definition is looked up by this function's name in the client connection.
            ' What a client exports is what this function imports, and the other way round, so
            ' its Exports, Imports and Tables replace the empty collections built above. Every
            ' active parameter is passed, so the stack sizes stay the same through the call.
            With _clientConnection.RFCs.Item(_name).Clone
                _imports = .Exports.Clone()
                _imports.FieldType = Field.FieldTypeEnum.FieldTypeFunctionCall
                _exports = .Imports.Clone()
                _exports.FieldType = Field.FieldTypeEnum.FieldTypeFunctionCall
                _tables = .Tables.Clone()
            End With
            _wasAutoCreated = True
        End If

        _onRfcCallHandler = onRfcCallHandler
    End Sub
#End Region

#Region " Public Properties "
    Friend Property ClientConnection() As Connection
        '   This simply sets up the complets for this function with the ConectionProps
        '   of the Client Connection.  This is a friend property and should only be called
        '   on the Collection that will be shared by all.
        Get
            Return _clientConnection
        End Get
        Set(ByVal Value As Connection)
            _clientConnection = Value
            ' Every collection is moved to the new connection's properties together, keeping all
            ' three in step; passing Nothing would throw at this line after _clientConnection had
            ' already been replaced.
            _imports.ConnectionProps = _clientConnection.ConnectionProps
            _exports.ConnectionProps = _clientConnection.ConnectionProps
            _tables.ConnectionProps = _clientConnection.ConnectionProps
        End Set
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return _description
        End Get
    End Property

    Public ReadOnly Property [Imports]() As Fields
        Get
            Return _imports
        End Get
    End Property

    Public ReadOnly Property Exports() As Fields
        Get
            Return _exports
        End Get
    End Property

    Public ReadOnly Property Tables() As Tables
        Get
            Return _tables
        End Get
    End Property

    Protected Overridable Function OnCheckTransactionID(ByVal transactionID As String) As Boolean
        Stop
    End Function

    Protected Overridable Sub OnCommitTransactionID(ByVal transactionID As String)
        Stop
    End Sub

    Protected Overridable Sub OnRollbackTransactionID(ByVal transactionID As String)
        Stop
    End Sub

    Protected Overridable Sub OnConfirmTransactionID(ByVal transactionID As String)
        Stop
    End Sub
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' The Boolean a handler returns is not inspected by OnRfcCallHandler; only an exception from
    ''' the handler makes the call report RFC_FAILURE.
    ''' </summary>
    Public Delegate Function OnRfcCallDelegate(ByVal currentFunction As ServerFunction) As Boolean

    ''' <summary>
    ''' Called by the RFC classes to notify this function that it has been invoked by
    ''' the client.  
    ''' </summary>
    ''' <param name="rfcHandle">Handle for the current RFC call</param>
    ''' <returns>OK if the call was successful</returns>
    Friend Function OnRfcCallHandler(ByVal rfcHandle As Int32) As RfcRcEnum
        Try
            GetData(rfcHandle)
        Catch Ex As Exception
            Return RfcRcEnum.RFC_FAILURE
        End Try

        Try
            _onRfcCallHandler.Invoke(Me)
        Catch Ex As Exception
            Return RfcRcEnum.RFC_FAILURE
        End Try

        Try
            SendData(rfcHandle)
        Catch Ex As Exception
            Return RfcRcEnum.RFC_FAILURE
        End Try

        Return RfcRcEnum.RFC_OK
    End Function

    ''' <summary>
    ''' Frees any leftover parameter space, allocates new space sized from the stack collections,
    ''' and registers the import fields and tables in it. It then receives the client's data, counts
    ''' table rows, and finally converts each import field to its managed value.
    ''' </summary>
    Private Sub GetData(ByVal rfcHandle As Int32)
        Dim errorCode As Int32
        Dim returnCode As RfcRcEnum
        Dim conErrorStr As StringBuilder

        ' -- Ok let's free the Exports (to make room) --
        If Not _paramSpace.Equals(IntPtr.Zero) Then
            errorCode = Win32.RfcFreeParamSpace(_paramSpace)
            If errorCode <> 0 Then
                Throw New ApplicationException( _
                    String.Format("Call to {0} failed: {1}", "RfcFreeParamSpace", errorCode))
            End If
            _paramSpace = IntPtr.Zero
        End If

        ' -- Ok lets setup for SAP interface --
        Dim rfcImports As ArrayList = _exports.GetStackCollection
        ' The local names are crossed relative to the fields: rfcImports holds this function's
        ' Exports and rfcExports holds its Imports. With 2 exports, 3 imports and 1 table, the
        ' call below is RfcAllocParamSpace(2, 3, 1).
        Dim rfcExports As ArrayList = _imports.GetStackCollection
        Dim sapTables As ArrayList = _tables.GetStackCollection

        _paramSpace = Win32.RfcAllocParamSpace(rfcImports.Count, rfcExports.Count, sapTables.Count)
        If _paramSpace.Equals(IntPtr.Zero) Then
            Throw New ApplicationException( _
                    String.Format("Call to RfcAllocParamSpace({0}, {1}, {2} failed.", _
                    rfcImports.Count, rfcExports.Count, sapTables.Count))
        End If

        ' i is the slot position in the parameter space. Import slots count from 0 in stack order,
        ' and tables restart at 0 in their own slots.
        Dim i As Int32 = 0
        ' -- Ok -- lets get the data --
        For Each fld As Field In rfcExports
            fld.AddImportToStack(_paramSpace, i)
            i += 1
        Next fld

        i = 0
        For Each sapTable As Table In sapTables
            ' A table's handle is created on the first call only and reused on later calls, with
            ' InternalLength as the row width.
            If sapTable.Handle.Equals(IntPtr.Zero) Then
                sapTable.Handle = Win32.ItCreate(sapTable.Name, sapTable.InternalLength, 0, 0)
            End If
            ' The row type handle is the one for the structure named by the table's StructureName
            ' in the client connection; the name's character count is passed as its length.
            returnCode = CType(Win32.RfcAddTable(_paramSpace, i, sapTable.Name, sapTable.Name.Length, _
                                    _clientConnection.Structures(sapTable.StructureName).TypeHandle, _
                                    sapTable.InternalLength, sapTable.Handle), RfcRcEnum)
            If returnCode <> RfcRcEnum.RFC_OK Then
                Throw New ApplicationException( _
                    String.Format("Call to {0} failed: {1}", "RfcAddTable", returnCode))
            End If
            i += 1
        Next sapTable

        ' -- Receive the data from the SAP client --
        conErrorStr = New StringBuilder(1024)
        returnCode = Win32.RfcReceiveExt(rfcHandle, _paramSpace, conErrorStr)
        If returnCode <> RfcRcEnum.RFC_OK Then
            Throw New ApplicationException( _
                String.Format("Call to RfcReceiveExt returned: {0}", returnCode))
        End If

        For Each sapTable As Table In sapTables
            ' ItFill gives the row count received into the table handle; a cursor is set on the
            ' first row only when rows exist, so an empty table is left unpositioned.
            sapTable.RecordCount = Win32.ItFill(sapTable.Handle)
            If sapTable.RecordCount > 0 Then sapTable.MoveFirst()
        Next sapTable

        For Each fld As Field In rfcExports
            ' Conversion has to wait until RfcReceiveExt has filled the stack slots each field
            ' registered above.
            fld.Import()
        Next fld
    End Sub

    ''' <summary>
    ''' Reuses the _paramSpace allocated by GetData in the same call, so it must follow GetData.
    ''' Export fields take slots 0 to n-1, matching the first count given to RfcAllocParamSpace.
    ''' </summary>
    Private Sub SendData(ByVal rfcHandle As Int32)
        Dim returnCode As RfcRcEnum
        Dim rfcExports As ArrayList = _exports.GetStackCollection
        Dim i As Int32

        ' -- Add to stack --
        ' -- Setup function to return EXPORT variables to the SAP client --
        i = 0
        For Each fld As Field In rfcExports
            fld.AddExportToStack(_paramSpace, i)
            i += 1
        Next fld

        ' -- Send the function --
        returnCode = Win32.RfcSendDataExt(rfcHandle, _paramSpace)
        ' If sending fails, the exception is raised before the free below, and the space is
        ' released later by GetData or Dispose.
        If returnCode <> RfcRcEnum.RFC_OK Then
            Throw New ApplicationException( _
                String.Format("Call to RfcSendDataExt returned: {0}", returnCode))
        End If

        ' -- Free the ParamSpace  --
        returnCode = Win32.RfcFreeParamSpace(_paramSpace)
        If returnCode <> RfcRcEnum.RFC_OK Then
            Throw New ApplicationException( _
                String.Format("Call to {0} failed: {1}", "RfcFreeParamSpace", returnCode))
        End If
        ' Clearing the handle keeps the next GetData and Dispose from freeing this space again.
        _paramSpace = IntPtr.Zero
    End Sub
#End Region

#Region " Friend Methods "
    Friend ReadOnly Property WasAutoCreated() As Boolean
        Get
            Return _wasAutoCreated
        End Get
    End Property
#End Region

#Region " IDisposable Implementation "

    ''' <summary>
    ''' Standard dispose pattern; finalization is suppressed because all cleanup has already run.
    ''' </summary>
    Public Overloads Sub Dispose() Implements System.IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) below.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Managed parts are released only when disposing is True, but the parameter space is freed in
    ''' either case. _disposed makes repeated calls do nothing. Afterwards Imports, Exports and
    ''' Tables return Nothing.
    ''' </summary>
    Private Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Check to see if Dispose has already been called.
        If Not (Me._disposed) Then
            ' If disposing equals true, dispose all managed and unmanaged resources.
            If (disposing) Then
                ' Dispose managed resources.
                _onRfcCallHandler = Nothing

                ' Each table and field is disposed before its collection is cleared and released,
                ' so the unmanaged handles they hold are let go first.
                For Each sapTable As Table In _tables
                    sapTable.Dispose()
                Next sapTable
                _tables.Clear()
                _tables = Nothing

                For Each fld As Field In _imports
                    fld.Dispose()
                Next fld
                _imports.Clear()
                _imports = Nothing

                For Each fld As Field In _exports
                    fld.Dispose()
                Next fld
                _exports.Clear()
                _exports = Nothing

                _clientConnection = Nothing
            End If

            ' Ok let's free the Exports (to make room)
            If Not _paramSpace.Equals(IntPtr.Zero) Then
                Dim errorCode As Int32 = Win32.RfcFreeParamSpace(_paramSpace)
                If errorCode <> 0 Then
                    Throw New ApplicationException( _
                        String.Format("Call to {0} failed: {1}", "RfcFreeParamSpace", errorCode))
                End If
                _paramSpace = IntPtr.Zero
            End If

            ' Note Dispose has been disposed
            _disposed = True
        End If
    End Sub
#End Region

End Class

#Region " Functions Collection "
''' <summary>
''' Functions keyed by name; NameObjectCollectionBase's default constructor compares keys without
''' regard to case.
''' </summary>
Public Class ServerFunctionCollection
    Inherits NameObjectCollectionBase

    Private _rfcServer As Server

    Friend Sub New(ByVal rfcServer As Server)
        _rfcServer = rfcServer
    End Sub

    ''' <summary>
    ''' Builds an auto-created function from the client's RFC definition of that name, stores it
    ''' under the name, then installs it on the server. A Nothing description is rejected by the
    ''' ServerFunction constructor.
    ''' </summary>
    Public Sub Add(ByVal functionName As String, _
                   ByVal description As String, _
                   ByVal onRfcCallHandler As ServerFunction.OnRfcCallDelegate)
        If (functionName Is Nothing) Then Throw New ArgumentNullException("functionName")
        If functionName.Trim().Equals(String.Empty) Then
            Throw New ArgumentException("Function name cannot be blank.", "functionName")
        End If
        ' BaseGet returns Nothing for an unknown key, so any non-Nothing result means the name is
        ' already taken.
        If BaseGet(functionName) IsNot Nothing Then
            Throw New ArgumentException("Function name '" & functionName & "' already exists in the collection.", "functionName")
        End If

        Dim newFunction As New ServerFunction(functionName, description, _rfcServer, True, onRfcCallHandler)
        BaseAdd(functionName, newFunction)
        _rfcServer.InstallServerFunction(newFunction)
    End Sub

    ''' <summary>
    ''' Functions added this way are not auto-created, so Remove uninstalls them but does not
    ''' dispose them; the caller keeps ownership.
    ''' </summary>
    Public Sub Add(ByVal newServerFunction As ServerFunction)
        If (newServerFunction Is Nothing) Then Throw New ArgumentNullException("newServerFunction")
        If BaseGet(newServerFunction.Name) IsNot Nothing Then
            Throw New ArgumentException("Function name '" & newServerFunction.Name & "' already exists in the collection.", "newServerFunction")
        End If

        BaseAdd(newServerFunction.Name, newServerFunction)
        _rfcServer.InstallServerFunction(newServerFunction)
    End Sub

    Public Sub Remove(ByVal functionName As String)
        If (functionName Is Nothing) Then Throw New ArgumentNullException("functionName")
        If functionName.Trim().Equals(String.Empty) Then
            Throw New ArgumentException("Function name cannot be blank.", "functionName")
        End If

        Dim oldFunction As ServerFunction = DirectCast(BaseGet(functionName), ServerFunction)
        If oldFunction Is Nothing Then
            Throw New ArgumentException("Function name '" & functionName & "' does not exist in the collection.", "functionName")
        End If

        ' The function is uninstalled from the server first, disposed only if this collection
        ' created it, and its key removed last.
        _rfcServer.UninstallServerFunction(oldFunction.Name)
        If oldFunction.WasAutoCreated Then oldFunction.Dispose()
        BaseRemove(functionName)
    End Sub

    Public Sub Remove(ByVal index As Int32)
        ' An index outside the collection makes BaseGetKey throw ArgumentOutOfRangeException.
        Dim functionName As String = BaseGetKey(index)
        If functionName IsNot Nothing Then Remove(functionName)
    End Sub

    Default Public ReadOnly Property Item(ByVal functionName As String) As ServerFunction
        Get
            ' Returns Nothing when no function has that name.
            Return DirectCast(BaseGet(functionName), ServerFunction)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Int32) As ServerFunction
        Get
            Return DirectCast(BaseGet(index), ServerFunction)
        End Get
    End Property

    Public Sub Clear()
        ' Removing from the end keeps each index valid, and each removal runs the full uninstall
        ' and dispose logic. With 3 items it removes indices 2, 1 and 0.
        Do While Count > 0
            Remove(Count - 1)
        Loop
    End Sub
End Class
#End Region

#Region " Friend Classes "
''' <summary>
''' Data type for structure values, which travel as raw byte arrays. Lengths pass through unchanged
''' and no character conversion is done.
''' </summary>
Friend Class StructDataType
    Implements IDataType

    Private _connectionProps As ConnectionProperties
    Private _exidChar As String

    Private Sub AdjustOffset(ByRef offset As Integer) Implements IDataType.AdjustOffset
        ' Intentionally left blank
    End Sub

    Private Function AssignValue(ByVal value As Object) As Object Implements IDataType.AssignValue
        Return value
    End Function

    Private Property ConnectionProps() As ConnectionProperties Implements IDataType.ConnectionProps
        Get
            Return _connectionProps
        End Get
        Set(ByVal Value As ConnectionProperties)
            _connectionProps = Value
        End Set
    End Property

    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object) Implements IDataType.CopyMemory
        CopyMemory(dest, value, 0, 0)
    End Sub

    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Int32) Implements IDataType.CopyMemory
        CopyMemory(dest, value, length, 0)
    End Sub

    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Int32, ByVal decimals As Int32) Implements IDataType.CopyMemory
        ' value must be a Byte array or DirectCast throws. A shorter array is padded with zero
        ' bytes: 4 bytes with length 6 becomes 6 bytes, and all 6 are copied. A longer array is
        ' cut: 8 bytes with length 6 copies 6. When length is 0, as in the shorter overloads,
        ' nothing is copied.
        Dim bytesToCopy As Byte() = DirectCast(value, Byte())
        If bytesToCopy.GetUpperBound(0) < length - 1 Then
            ReDim Preserve bytesToCopy(length - 1)
        End If
        Marshal.Copy(bytesToCopy, 0, dest, Math.Min(bytesToCopy.Length, length))

    End Sub

    ''' <summary>
    ''' The upper-case flag has no effect on raw structure bytes.
    ''' </summary>
    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Int32, ByVal decimals As Int32, ByVal yoUpper As Boolean) Implements IDataType.CopyMemory
        CopyMemory(dest, value, length, decimals)
    End Sub

    Private ReadOnly Property DataType() As QUALERA.SAP.RFC.RfcDataTypeEnum Implements IDataType.DataType
        Get
            Return RfcDataTypeEnum.TYPSTRUCT
        End Get
    End Property

    Private Function GetInitialValue() As Object Implements IDataType.GetInitialValue
        Return GetInitialValue(0)
    End Function

    ''' <summary>
    ''' A structure has no initial value, whatever the length.
    ''' </summary>
    Private Function GetInitialValue(ByVal length As Int32) As Object Implements IDataType.GetInitialValue
        Return Nothing
    End Function

    Private Function GetInternalLength() As Integer Implements IDataType.GetInternalLength
        Return GetInternalLength(0, 0)
    End Function

    Private Function GetInternalLength(ByVal length As Integer) As Integer Implements IDataType.GetInternalLength
        Return GetInternalLength(length, 0)
    End Function

    ''' <summary>
    ''' For structures the internal length and the visible length are the same byte count, and
    ''' charSize is left untouched.
    ''' </summary>
    Private Function GetInternalLength(ByVal length As Integer, ByRef charSize As Int16) As Integer Implements IDataType.GetInternalLength
        Return length
    End Function

    Private Function GetLength(ByVal internalLength As Integer) As Integer Implements IDataType.GetLength
        Return GetLength(internalLength, 0)
    End Function

    Private Function GetLength(ByVal internalLength As Integer, ByRef charSize As Int16) As Integer Implements IDataType.GetLength
        Return internalLength
    End Function

    Private Function GetValue(ByVal sourcePtr As IntPtr) As Object Implements IDataType.GetValue
        Return GetValue(sourcePtr, 0, 0, RfcDataTypeEnum.TYPC)
    End Function

    Private Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Int32) As Object Implements IDataType.GetValue
        Return GetValue(sourcePtr, length, 0, RfcDataTypeEnum.TYPC)
    End Function

    Private Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Int32, ByVal decimals As Int32) As Object Implements IDataType.GetValue
        Return GetValue(sourcePtr, length, decimals, RfcDataTypeEnum.TYPC)
    End Function

    ''' <summary>
    ''' Copies exactly length bytes from sourcePtr into a new array. A length of zero or less
    ''' returns Nothing. decimals and convertToDataType are ignored.
    ''' </summary>
    Private Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Int32, ByVal decimals As Int32, ByVal convertToDataType As RfcDataTypeEnum) As Object Implements IDataType.GetValue
        Dim retValue As Byte() = Nothing

        If length > 0 Then
            retValue = New Byte(length - 1) {}
            Marshal.Copy(sourcePtr, retValue, 0, Math.Min(retValue.Length, length))
        End If

        Return retValue
    End Function

    Private ReadOnly Property StringValue() As String Implements IDataType.StringValue
        Get
            Return "TYPSTRUCT"
        End Get
    End Property

    ''' <summary>
    ''' Only stored and returned here; nothing in this class reads it.
    ''' </summary>
    Public Property EXIDChar() As String Implements IDataType.EXIDChar
        Get
            Return _exidChar
        End Get
        Set(ByVal Value As String)
            _exidChar = Value
        End Set
    End Property
End Class
#End Region
