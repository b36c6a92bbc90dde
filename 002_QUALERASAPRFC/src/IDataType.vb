' Defines the contract that each RFC field type implements to move values between .NET objects and
' the unmanaged buffers of the native RFC library. A type reports its RfcDataTypeEnum code and
' EXID character, and it supplies initial values. It reads a value from a pointer with GetValue
' and writes one into memory with CopyMemory. GetInternalLength and GetLength map lengths in the
' two directions, and their overloads add decimals, a target type or upper-casing.
Imports QUALERA.SAP.RFC.Win32

Friend Interface IDataType
    ReadOnly Property DataType() As RfcDataTypeEnum

    Function GetInitialValue() As Object
    Function GetInitialValue(ByVal length As Integer) As Object

    Property ConnectionProps() As ConnectionProperties

    Function AssignValue(ByVal value As Object) As Object

    Function GetValue(ByVal sourcePtr As IntPtr) As Object
    Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Integer) As Object
    Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Integer, ByVal decimals As Integer) As Object
    Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Integer, ByVal decimals As Integer, ByVal convertToDataType As RfcDataTypeEnum) As Object

    Overloads Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object)
    Overloads Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer)
    Overloads Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer, ByVal decimals As Integer)
    Overloads Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer, ByVal decimals As Integer, ByVal toUpper As Boolean)

    Function GetInternalLength() As Integer
    Function GetInternalLength(ByVal length As Integer) As Integer
    ''' <summary>
    ''' charSize is ByRef so an implementation can hand back a character width along with the
    ''' length. An implementation that never assigns it leaves the caller's variable as it was.
    ''' </summary>
    Function GetInternalLength(ByVal length As Integer, ByRef charSize As Short) As Integer

    Function GetLength(ByVal internalLength As Integer) As Integer
    Function GetLength(ByVal internalLength As Integer, ByRef charSize As Short) As Integer

    Sub AdjustOffset(ByRef offset As Integer)
    ReadOnly Property StringValue() As String
    ReadOnly Property EXIDChar() As String
End Interface
