Imports System.Runtime.InteropServices

''' <summary>
''' One value of a call: an export, an import, a column of a table, a component of a structure
''' parameter or a field of a structure definition. It marshals its value to and from the native
''' memory of the RFC library.
''' </summary>
Public Class Field
    Implements IDisposable

    ''' <summary>
    ''' Exports are stacked when modified and imports when active, as Fields.GetStackCollection
    ''' does for structure and function-call lists, so they share those values.
    ''' </summary>
    Public Enum FieldTypeEnum
        FieldTypeStructure = 0
        FieldTypeFunctionCall = 1
        FieldTypeParameter = 2
        FieldTypeTable = 3
        FieldTypeExport = FieldTypeStructure
        FieldTypeImport = FieldTypeFunctionCall
    End Enum

    Private _fieldType As FieldTypeEnum
    Private _parameterProps As ParameterProperties
    Private _tableProps As TableProperties
    Private _connectionProps As ConnectionProperties
    Private _name As String
    Private _dataType As RfcDataTypeEnum = RfcDataTypeEnum.TYPC
    Private _convertToDataType As RfcDataTypeEnum = RfcDataTypeEnum.TYPC
    Private _length As Integer
    Private _internalLength As Integer
    Private _decimals As Integer
    Private _default As String = ""
    Private _offset As Integer
    Private _c1Offset, _c2Offset, _c4Offset As Integer
    Private _fields As Fields
    Private _modified As Boolean
    Private _value As Object
    Private _structureName As String = ""
    Private _isOptional As Boolean
    Private _isActive As Boolean = True
    Private _autoRTrimValue As Boolean = True
    Private _allowMixedCase As Boolean
    Private _isKey As Boolean
    Private _sapCheckTable As String = ""
    Private _sapDomainName As String = ""
    Private _sapParameterID As String = ""
    Private _sapRollName As String = ""
    Private _description As String = ""
    ''' <summary>
    ''' Native copy of an export value; the library reads it during the call.
    ''' </summary>
    Private _exportPtr As IntPtr
    Private _disposed As Boolean

    Friend Property FieldType() As FieldTypeEnum
        Get
            Return _fieldType
        End Get
        Set(ByVal Value As FieldTypeEnum)
            _fieldType = Value
        End Set
    End Property

    Friend Property ParameterProps() As ParameterProperties
        Get
            Return _parameterProps
        End Get
        Set(ByVal Value As ParameterProperties)
            _parameterProps = Value
        End Set
    End Property

    Friend Property TableProps() As TableProperties
        Get
            Return _tableProps
        End Get
        Set(ByVal Value As TableProperties)
            _tableProps = Value
        End Set
    End Property

    Friend Property ConnectionProps() As ConnectionProperties
        Get
            Return _connectionProps
        End Get
        Set(ByVal Value As ConnectionProperties)
            _connectionProps = Value
            If Not _fields Is Nothing Then _fields.ConnectionProps = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    Public Property DataType() As RfcDataTypeEnum
        Get
            Return _dataType
        End Get
        Set(ByVal Value As RfcDataTypeEnum)
            _dataType = Value
        End Set
    End Property

    ''' <summary>
    ''' The type a character value is converted to when read, e.g. TYPDATE for a date held as
    ''' text in a table read.
    ''' </summary>
    Public Property ConvertToDataType() As RfcDataTypeEnum
        Get
            Return _convertToDataType
        End Get
        Set(ByVal Value As RfcDataTypeEnum)
            _convertToDataType = Value
        End Set
    End Property

    ''' <summary>
    ''' Character fields that must keep their trailing blanks use the registry's untrimmed type.
    ''' </summary>
    Friend ReadOnly Property DataTypeObject() As IDataType
        Get
            If _dataType = RfcDataTypeEnum.TYPC AndAlso Not _autoRTrimValue Then
                Return _connectionProps.DataTypes.CharDataTypeWithoutRTrim
            End If
            Return _connectionProps.DataTypes(_dataType)
        End Get
    End Property

    ''' <summary>
    ''' Without an explicit length, the length follows from the internal length.
    ''' </summary>
    Public Property Length() As Integer
        Get
            If _length > 0 Then Return _length
            Return DataTypeObject.GetLength(InternalLength)
        End Get
        Set(ByVal Value As Integer)
            _length = Value
        End Set
    End Property

    ''' <summary>
    ''' Without an explicit internal length, a structure takes the end of its last component and
    ''' any other type the byte size of its length.
    ''' </summary>
    Public Property InternalLength() As Integer
        Get
            If _internalLength > 0 Then Return _internalLength
            If _dataType = RfcDataTypeEnum.TYPSTRUCT AndAlso Not _fields Is Nothing AndAlso _fields.Count > 0 Then
                Dim last As Field = _fields(_fields.Count - 1)
                Return last.Offset + last.InternalLength
            End If
            Return DataTypeObject.GetInternalLength(_length)
        End Get
        Set(ByVal Value As Integer)
            _internalLength = Value
        End Set
    End Property

    Public Property Decimals() As Integer
        Get
            Return _decimals
        End Get
        Set(ByVal Value As Integer)
            _decimals = Value
        End Set
    End Property

    Public Property [Default]() As String
        Get
            Return _default
        End Get
        Set(ByVal Value As String)
            _default = Value
        End Set
    End Property

    Public Property Offset() As Integer
        Get
            Return _offset
        End Get
        Set(ByVal Value As Integer)
            _offset = Value
        End Set
    End Property

    Friend Property C1Offset() As Integer
        Get
            Return _c1Offset
        End Get
        Set(ByVal Value As Integer)
            _c1Offset = Value
        End Set
    End Property

    Friend Property C2Offset() As Integer
        Get
            Return _c2Offset
        End Get
        Set(ByVal Value As Integer)
            _c2Offset = Value
        End Set
    End Property

    Friend Property C4Offset() As Integer
        Get
            Return _c4Offset
        End Get
        Set(ByVal Value As Integer)
            _c4Offset = Value
        End Set
    End Property

    Friend ReadOnly Property C1Length() As Integer
        Get
            Return CharSizeLength(1)
        End Get
    End Property

    Friend ReadOnly Property C2Length() As Integer
        Get
            Return CharSizeLength(2)
        End Get
    End Property

    Friend ReadOnly Property C4Length() As Integer
        Get
            Return CharSizeLength(4)
        End Get
    End Property

    Private Function CharSizeLength(ByVal charSize As Short) As Integer
        Return DataTypeObject.GetInternalLength(Length, charSize)
    End Function

    ''' <summary>
    ''' Components of a structure parameter share its native buffer.
    ''' </summary>
    Public Property Fields() As Fields
        Get
            Return _fields
        End Get
        Set(ByVal Value As Fields)
            _fields = Value
            If Not _fields Is Nothing Then
                _fields.FieldType = FieldTypeEnum.FieldTypeParameter
                _fields.ParameterProps = _parameterProps
            End If
        End Set
    End Property

    ''' <summary>
    ''' A table column reports the flag of the current row; a structure counts as modified once
    ''' one of its components is.
    ''' </summary>
    Public ReadOnly Property Modified() As Boolean
        Get
            If _fieldType = FieldTypeEnum.FieldTypeTable Then Return _tableProps.FieldModified(_name)
            If _modified Then Return True
            If Not _fields Is Nothing Then
                For Each f As Field In _fields
                    If f.Modified Then Return True
                Next
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' A table column reads and writes the current row of its table. Any other field holds its
    ''' value; while none is set, the type's initial value is returned.
    ''' </summary>
    Public Property Value() As Object
        Get
            If _fieldType = FieldTypeEnum.FieldTypeTable Then
                Return DataTypeObject.GetValue(RowPointer(Win32.ItGetLine(_tableProps.Handle, _tableProps.PhysicalPosition)), _
                                               InternalLength, _decimals, _convertToDataType)
            End If
            If _value Is Nothing Then Return DataTypeObject.GetInitialValue(Length)
            Return _value
        End Get
        Set(ByVal Value As Object)
            If _fieldType = FieldTypeEnum.FieldTypeTable Then
                DataTypeObject.CopyMemory(RowPointer(Win32.ItGupLine(_tableProps.Handle, _tableProps.PhysicalPosition)), _
                                          DataTypeObject.AssignValue(Value), InternalLength, _decimals)
                _tableProps.FieldModified(_name) = True
            Else
                _value = DataTypeObject.AssignValue(Value)
                _modified = True
            End If
        End Set
    End Property

    Private Function RowPointer(ByVal line As IntPtr) As IntPtr
        If line.Equals(IntPtr.Zero) Then
            Throw New ApplicationException("Invalid Row: " & _tableProps.AbsolutePosition & ".")
        End If
        Return New IntPtr(line.ToInt64 + _offset)
    End Function

    Public Property StructureName() As String
        Get
            Return _structureName
        End Get
        Set(ByVal Value As String)
            _structureName = Value
        End Set
    End Property

    Public Property IsOptional() As Boolean
        Get
            Return _isOptional
        End Get
        Set(ByVal Value As Boolean)
            _isOptional = Value
        End Set
    End Property

    Public Property IsActive() As Boolean
        Get
            Return _isActive
        End Get
        Set(ByVal Value As Boolean)
            _isActive = Value
        End Set
    End Property

    Public Property AutoRTrimValue() As Boolean
        Get
            Return _autoRTrimValue
        End Get
        Set(ByVal Value As Boolean)
            _autoRTrimValue = Value
        End Set
    End Property

    Public ReadOnly Property AllowMixedCase() As Boolean
        Get
            Return _allowMixedCase
        End Get
    End Property

    Friend Sub SetAllowMixedCase(ByVal value As Boolean)
        _allowMixedCase = value
    End Sub

    Public ReadOnly Property IsKey() As Boolean
        Get
            Return _isKey
        End Get
    End Property

    Friend Sub SetIsKey(ByVal value As Boolean)
        _isKey = value
    End Sub

    Public ReadOnly Property SapCheckTable() As String
        Get
            Return _sapCheckTable
        End Get
    End Property

    Friend Sub SetSapCheckTable(ByVal value As String)
        _sapCheckTable = value
    End Sub

    Public ReadOnly Property SapDomainName() As String
        Get
            Return _sapDomainName
        End Get
    End Property

    Friend Sub SetSapDomainName(ByVal value As String)
        _sapDomainName = value
    End Sub

    Public ReadOnly Property SapParameterID() As String
        Get
            Return _sapParameterID
        End Get
    End Property

    Friend Sub SetSapParameterID(ByVal value As String)
        _sapParameterID = value
    End Sub

    Public ReadOnly Property SapRollName() As String
        Get
            Return _sapRollName
        End Get
    End Property

    Friend Sub SetSapRollName(ByVal value As String)
        _sapRollName = value
    End Sub

    Public ReadOnly Property Description() As String
        Get
            Return _description
        End Get
    End Property

    Friend Sub SetDescription(ByVal value As String)
        _description = value
    End Sub

    ''' <summary>
    ''' A structure is passed with the type handle of its installed definition.
    ''' </summary>
    Private Function NativeType() As Integer
        If _dataType = RfcDataTypeEnum.TYPSTRUCT Then
            Return _connectionProps.Structures(_structureName).TypeHandle
        End If
        Return _dataType
    End Function

    ''' <summary>
    ''' Writes the value into native memory and hands it to the library as export number position.
    ''' </summary>
    Friend Sub AddExportToStack(ByVal paramSpace As IntPtr, ByVal position As Integer)
        Dim size As Integer = InternalLength
        Dim partype As Integer = NativeType()

        FreeExport()
        _exportPtr = Marshal.AllocHGlobal(size + 1)
        Marshal.Copy(New Byte(size) {}, 0, _exportPtr, size + 1)
        If _dataType = RfcDataTypeEnum.TYPSTRUCT Then
            _fields.PrepareForExport(_exportPtr)
        Else
            DataTypeObject.CopyMemory(_exportPtr, Value, size, _decimals)
        End If

        Dim rc As Integer = Win32.RfcAddExportParam(paramSpace, position, _name, _name.Length, partype, size, _exportPtr)
        If rc <> 0 Then
            Throw New RFCException("RfcAddExportParam", rc, _connectionProps.Attributes, _connectionProps.CodePageDictionary)
        End If
    End Sub

    ''' <summary>
    ''' Declares import number position for the receive; Import reads it afterwards.
    ''' </summary>
    Friend Sub AddImportToStack(ByVal paramSpace As IntPtr, ByVal position As Integer)
        Dim partype As Integer = NativeType()

        With _parameterProps
            .ParamSpace = paramSpace
            .Position = position
            .InternalLength = InternalLength
            .Decimals = _decimals
            .DataTypeObject = DataTypeObject
            .ConnectionProps = _connectionProps
        End With

        Dim rc As Integer = Win32.RfcDefineImportParam(paramSpace, position, _name, _name.Length, partype, InternalLength)
        If rc <> 0 Then
            Throw New RFCException("RfcDefineImportParam", rc, _connectionProps.Attributes, _connectionProps.CodePageDictionary)
        End If
    End Sub

    ''' <summary>
    ''' Reads the received value; a structure's components are read from its buffer at their
    ''' offsets.
    ''' </summary>
    Friend Sub Import()
        Dim received As Object = _parameterProps.Import()

        If _dataType = RfcDataTypeEnum.TYPSTRUCT Then
            For Each f As Field In _fields
                f._value = f.DataTypeObject.GetValue(_parameterProps.RawValuePtr(f.Offset), f.InternalLength, f.Decimals, f.ConvertToDataType)
            Next
        Else
            _value = received
        End If
    End Sub

    Private Sub FreeExport()
        If Not _exportPtr.Equals(IntPtr.Zero) Then
            Marshal.FreeHGlobal(_exportPtr)
            _exportPtr = IntPtr.Zero
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _disposed Then
            FreeExport()
            ' Components share the buffer of their structure, which disposes it.
            If _fieldType <> FieldTypeEnum.FieldTypeParameter AndAlso Not _parameterProps Is Nothing Then
                _parameterProps.Dispose()
            End If
            _disposed = True
        End If
        GC.SuppressFinalize(Me)
    End Sub

End Class
