' Describes one import parameter and reads its value into an unmanaged buffer that this object
' owns. The caller sets the length, decimals, data type object, connection properties, parameter
' space handle and position, then calls Import. Import frees any earlier buffer and allocates
' InternalLength + 1 bytes. It fills the buffer through Win32.RfcGetImportParam and either returns
' the buffer pointer or converts the bytes through the IDataType. Dispose frees the buffer, and
' after that most members throw ObjectDisposedException.
#Region " References "
Imports System
Imports System.Runtime.InteropServices
#End Region

Friend Class ParameterProperties
    Implements IDisposable

    Public Sub New()
        MyBase.New()
        _internalLength = 0
        _decimals = 0
    End Sub

    ''' <summary>
    ''' Returns the buffer address at offset zero, boxed as Object.
    ''' </summary>
    Public ReadOnly Property RawValuePtr() As Object
        Get
            If _disposed Then
                Throw New ObjectDisposedException(Me.GetType().Name)
            End If

            Return RawValuePtr(0)
        End Get
    End Property

    ''' <summary>
    ''' Adds a byte offset to the buffer address using 64-bit arithmetic, so a buffer at 1000 with
    ''' offset 8 gives 1008. Before Import has allocated the buffer, the base address is zero.
    ''' </summary>
    Public ReadOnly Property RawValuePtr(ByVal offset As Integer) As IntPtr
        Get
            If _disposed Then
                Throw New ObjectDisposedException(Me.GetType().Name)
            End If

            Return New IntPtr(_rawPtr.ToInt64 + offset)
        End Get
    End Property

    ''' <summary>
    ''' Sets the size of the buffer Import allocates, one byte more than this value, and is also
    ''' passed to GetValue.
    ''' </summary>
    Public Property InternalLength() As Integer
        Get
            If _disposed Then
                Throw New ObjectDisposedException(Me.GetType().Name)
            End If

            Return _internalLength
        End Get

        Set(ByVal Value As Integer)
            If _disposed Then
                Throw New ObjectDisposedException(Me.GetType().Name)
            End If

            _internalLength = Value
        End Set
    End Property

    ''' <summary>
    ''' Only passed through to IDataType.GetValue when Import converts the value.
    ''' </summary>
    Public Property Decimals() As Integer
        Get
            If _disposed Then
                Throw New ObjectDisposedException(Me.GetType().Name)
            End If

            Return _decimals
        End Get

        Set(ByVal Value As Integer)
            If _disposed Then
                Throw New ObjectDisposedException(Me.GetType().Name)
            End If

            _decimals = Value
        End Set
    End Property

    Public Property DataTypeObject() As IDataType
        Get
            If _disposed Then
                Throw New ObjectDisposedException(Me.GetType().Name)
            End If

            Return _dataType
        End Get

        Set(ByVal Value As IDataType)
            If _disposed Then
                Throw New ObjectDisposedException(Me.GetType().Name)
            End If

            _dataType = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads through DataTypeObject, so it fails if DataTypeObject was never set.
    ''' </summary>
    Public ReadOnly Property DataType() As RfcDataTypeEnum
        Get
            If _disposed Then
                Throw New ObjectDisposedException(Me.GetType().Name)
            End If

            Return _dataType.DataType
        End Get
    End Property

    ''' <summary>
    ''' Import uses these to build the RFCException when the read fails.
    ''' </summary>
    Friend Property ConnectionProps() As ConnectionProperties
        Get
            If _disposed Then
                Throw New ObjectDisposedException(Me.GetType().Name)
            End If

            Return _connectionProps
        End Get

        Set(ByVal Value As ConnectionProperties)
            If _disposed Then
                Throw New ObjectDisposedException(Me.GetType().Name)
            End If

            _connectionProps = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other properties, this is not guarded after Dispose, and Dispose resets it to
    ''' zero, which makes Import return Nothing.
    ''' </summary>
    Friend Property ParamSpace() As IntPtr
        Get
            Return _paramSpace
        End Get

        Set(ByVal Value As IntPtr)
            _paramSpace = Value
        End Set
    End Property

    ''' <summary>
    ''' Tells RfcGetImportParam which parameter in the parameter space to read.
    ''' </summary>
    Friend Property Position() As Integer
        Get
            Return _position
        End Get

        Set(ByVal Value As Integer)
            _position = Value
        End Set
    End Property

    Friend Function Import() As Object
        If _paramSpace.Equals(IntPtr.Zero) Then
            Return Nothing
        End If

        ' Every call discards the previous buffer, so a structure pointer returned by an earlier
        ' Import is no longer valid once Import runs again.
        SyncLock Me
            If Not _rawPtr.Equals(IntPtr.Zero) Then
                Marshal.FreeHGlobal(_rawPtr)
                _rawPtr = IntPtr.Zero
            End If

            ' For InternalLength 10 this allocates 11 bytes.
            _rawPtr = Marshal.AllocHGlobal(_internalLength + 1)
        End SyncLock

        Dim rtn As Integer = Win32.RfcGetImportParam(_paramSpace, _
                                                     _position, _
                                                     _rawPtr)

        ' Any nonzero return is treated as a failure and raised with the connection's attributes
        ' and code pages.
        If rtn <> 0 Then
            Throw New RFCException("RfcGetImportParam", rtn, _
                                   _connectionProps.Attributes, _
                                   _connectionProps.CodePageDictionary)
        End If

        ' Structures are not converted: the caller gets the pointer itself, which stays owned by
        ' this object until the next Import or Dispose.
        If _dataType.DataType = RfcDataTypeEnum.TYPSTRUCT Then
            Return _rawPtr
        End If

        Return _dataType.GetValue(_rawPtr, _
                                  _internalLength, _
                                  _decimals)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Frees the buffer whether or not disposing is true, and the Finally clears the field even if
    ''' the free throws. A second call skips the release and only sets the flag again.
    ''' </summary>
    Private Sub Dispose(ByVal disposing As Boolean)
        If Not _disposed Then

            If disposing Then 'This doesn't contain any unmanaged resources
            End If

            ' Release unmanaged resources.
            SyncLock Me
                If Not _rawPtr.Equals(IntPtr.Zero) Then
                    Try
                        Marshal.FreeHGlobal(_rawPtr)
                    Finally
                        _rawPtr = IntPtr.Zero
                    End Try
                End If
            End SyncLock

            _paramSpace = IntPtr.Zero
        End If

        ' From here on, the guarded properties throw ObjectDisposedException.
        _disposed = True
    End Sub

    Private _internalLength As Integer
    Private _paramSpace As IntPtr
    Private _position As Integer
    Private _decimals As Integer
    Private _connectionProps As ConnectionProperties
    Private _dataType As IDataType
    Private _rawPtr As IntPtr

    Private _disposed As Boolean = False
End Class
