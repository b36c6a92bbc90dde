''' <summary>
''' 8-byte floating-point type, stored as a .NET Double.
''' </summary>
Friend Class FloatDataType
    Implements IDataType

    ''' <summary>
    ''' Connection settings kept only so callers can read them back through ConnectionProps; no
    ''' conversion or copy in this class reads them.
    ''' </summary>
    Private _connectionProps As ConnectionProperties

    ''' <summary>
    ''' Rounds the offset up to the next multiple of 8. For example, 13 + 7 = 20 and 20 Mod 8 =
    ''' 4, so 13 + 3 = 16; a multiple of 8 stays as it is.
    ''' </summary>
    Private Sub AdjustOffset(ByRef offset As Integer) Implements IDataType.AdjustOffset
        offset += 7 - (offset + 7) Mod 8
    End Sub

    Private Function AssignValue(ByVal value As Object) As Object Implements IDataType.AssignValue
        ' CType applies Visual Basic conversion rules, so numeric types and numeric strings become
        ' a boxed Double, while a value that cannot be converted raises an InvalidCastException.
        Return CType(value, Double)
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
        ' This and the other short CopyMemory overloads pass zeros to the four-argument version,
        ' which ignores length and decimals, so every overload writes the same 8 bytes.
        CopyMemory(dest, value, 0, 0)
    End Sub

    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer) Implements IDataType.CopyMemory
        CopyMemory(dest, value, length, 0)
    End Sub

    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer, ByVal decimals As Integer) Implements IDataType.CopyMemory

        ' Marshal.Copy only accepts arrays, so the single Double is wrapped in a one-element
        ' array.
        Dim floatValue(0) As Double

        floatValue(0) = Convert.ToDouble(value)
        ' Writes exactly one Double (8 bytes) to dest in the machine's native byte order; dest
        ' must point to at least 8 writable bytes, normally at an offset already rounded up by
        ' AdjustOffset.
        Runtime.InteropServices.Marshal.Copy(floatValue, 0, dest, 1)

    End Sub

    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer, ByVal decimals As Integer, ByVal toUpper As Boolean) Implements IDataType.CopyMemory
        ' The toUpper flag has no meaning for a number and is dropped.
        CopyMemory(dest, value, length, decimals)
    End Sub

    Private ReadOnly Property DataType() As RfcDataTypeEnum Implements IDataType.DataType
        Get
            Return RfcDataTypeEnum.TYPFLOAT
        End Get
    End Property

    Private ReadOnly Property EXIDChar() As String Implements IDataType.EXIDChar
        Get
            Return "F"
        End Get
    End Property

    Private Function GetInitialValue() As Object Implements IDataType.GetInitialValue
        Return GetInitialValue(0)
    End Function

    ''' <summary>
    ''' Returns Integer 0, not a Double.
    ''' </summary>
    Private Function GetInitialValue(ByVal length As Integer) As Object Implements IDataType.GetInitialValue
        Return 0
    End Function

    Private Function GetInternalLength() As Integer Implements IDataType.GetInternalLength
        Return GetInternalLength(0)
    End Function

    Private Function GetInternalLength(ByVal length As Integer) As Integer Implements IDataType.GetInternalLength
        ' The literal 0 is passed to a ByRef Short parameter, so Visual Basic supplies a temporary
        ' and no caller variable can change.
        Return GetInternalLength(length, 0)
    End Function

    ''' <summary>
    ''' Always 8 bytes, whatever length or charSize is passed.
    ''' </summary>
    Private Function GetInternalLength(ByVal length As Integer, ByRef charSize As Short) As Integer Implements IDataType.GetInternalLength
        Return 8
    End Function

    Private Function GetLength(ByVal internalLength As Integer) As Integer Implements IDataType.GetLength
        Return GetLength(internalLength, 0)
    End Function

    ''' <summary>
    ''' The display length is fixed at 16 regardless of the internal length.
    ''' </summary>
    Private Function GetLength(ByVal internalLength As Integer, ByRef charSize As Short) As Integer Implements IDataType.GetLength
        Return 16
    End Function

    Private Function GetValue(ByVal sourcePtr As IntPtr) As Object Implements IDataType.GetValue
        ' TYPC fills the target-type argument only so the call matches the full overload; that
        ' overload never reads it, so the result is always a Double.
        Return GetValue(sourcePtr, 0, 0, RfcDataTypeEnum.TYPC)
    End Function

    Private Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Integer) As Object Implements IDataType.GetValue
        Return GetValue(sourcePtr, length, 0, RfcDataTypeEnum.TYPC)
    End Function

    Private Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Integer, ByVal decimals As Integer) As Object Implements IDataType.GetValue
        Return GetValue(sourcePtr, length, decimals, RfcDataTypeEnum.TYPC)
    End Function

    ''' <summary>
    ''' Reads 8 bytes at sourcePtr as a Double, ignoring length, decimals and the target type.
    ''' </summary>
    Private Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Integer, ByVal decimals As Integer, ByVal convertToDataType As RfcDataTypeEnum) As Object Implements IDataType.GetValue

        Dim floatValue(0) As Double

        ' sourcePtr must point to at least 8 readable bytes holding a Double in native byte order.
        Runtime.InteropServices.Marshal.Copy(sourcePtr, floatValue, 0, 1)
        Return floatValue(0)

    End Function

    Private ReadOnly Property StringValue() As String Implements IDataType.StringValue
        Get
            ' Returns the same name as the enum member given by DataType.
            Return "TYPFLOAT"
        End Get
    End Property

End Class
