''' <summary>
''' Implements IDataType for a four-byte signed integer: values go through Convert.ToInt32, and four
''' bytes in the machine's byte order are copied to or from unmanaged memory. All members are
''' Private and can be reached only through an IDataType reference. Shorter overloads fill in zeros
''' or TYPC and forward to fuller ones. Those fuller forms ignore length, decimals, charSize, the
''' upper-case flag and the conversion target.
''' </summary>
Friend Class IntDataType
    Implements IDataType

    Private _connectionProps As ConnectionProperties

    Private Sub AdjustOffset(ByRef offset As Integer) Implements IDataType.AdjustOffset
        ' Rounds the offset up to a multiple of 4: offset 5 becomes 5 + 3 - (8 Mod 4) = 8, offset
        ' 6 becomes 6 + 3 - (9 Mod 4) = 8, and offset 8 stays 8 + 3 - (11 Mod 4) = 8.
        offset += 3 - (offset + 3) Mod 4
    End Sub

    Private Function AssignValue(ByVal value As Object) As Object Implements IDataType.AssignValue
        ' Convert.ToInt32 rounds fractional values to an integer, parses numeric strings and
        ' throws an OverflowException outside the Int32 range.
        Return Convert.ToInt32(value)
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

    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer) Implements IDataType.CopyMemory
        CopyMemory(dest, value, length, 0)
    End Sub

    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer, ByVal decimals As Integer) Implements IDataType.CopyMemory

        Dim int32Value(0) As Integer

        ' The value is converted before writing, so one that cannot become an Int32 raises an
        ' exception and leaves dest untouched; otherwise one Integer, four bytes, is copied.
        int32Value(0) = Convert.ToInt32(value)
        Runtime.InteropServices.Marshal.Copy(int32Value, 0, dest, 1)

    End Sub

    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer, ByVal decimals As Integer, ByVal yoUpper As Boolean) Implements IDataType.CopyMemory
        CopyMemory(dest, value, length, decimals)
    End Sub

    Private ReadOnly Property DataType() As RfcDataTypeEnum Implements IDataType.DataType
        Get
            Return RfcDataTypeEnum.TYPINT
        End Get
    End Property

    Private ReadOnly Property EXIDChar() As String Implements IDataType.EXIDChar
        Get
            Return "I"
        End Get
    End Property

    Private Function GetInitialValue() As Object Implements IDataType.GetInitialValue
        Return GetInitialValue(0)
    End Function

    Private Function GetInitialValue(ByVal length As Integer) As Object Implements IDataType.GetInitialValue
        ' The zero is returned as a boxed Integer, matching the type GetValue returns.
        Return 0
    End Function

    Private Function GetInternalLength() As Integer Implements IDataType.GetInternalLength
        Return GetInternalLength(0)
    End Function

    Private Function GetInternalLength(ByVal length As Integer) As Integer Implements IDataType.GetInternalLength
        Return GetInternalLength(length, 0)
    End Function

    Private Function GetInternalLength(ByVal length As Integer, ByRef charSize As Short) As Integer Implements IDataType.GetInternalLength
        ' Always four bytes of record space for any arguments; charSize is not modified.
        Return 4
    End Function

    Private Function GetLength(ByVal internalLength As Integer) As Integer Implements IDataType.GetLength
        Return GetLength(internalLength, 0)
    End Function

    Private Function GetLength(ByVal internalLength As Integer, ByRef charSize As Short) As Integer Implements IDataType.GetLength
        ' A fixed 10 is reported whatever internalLength and charSize are.
        Return 10
    End Function

    Private Function GetValue(ByVal sourcePtr As IntPtr) As Object Implements IDataType.GetValue
        Return GetValue(sourcePtr, 0, 0, RfcDataTypeEnum.TYPC)
    End Function

    Private Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Integer) As Object Implements IDataType.GetValue
        Return GetValue(sourcePtr, length, 0, RfcDataTypeEnum.TYPC)
    End Function

    Private Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Integer, ByVal decimals As Integer) As Object Implements IDataType.GetValue
        Return GetValue(sourcePtr, length, decimals, RfcDataTypeEnum.TYPC)
    End Function

    Private Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Integer, ByVal decimals As Integer, ByVal convertToDataType As RfcDataTypeEnum) As Object Implements IDataType.GetValue

        Dim int32Value(0) As Integer

        ' Reads one Integer element, four bytes, from sourcePtr and returns it boxed.
        Runtime.InteropServices.Marshal.Copy(sourcePtr, int32Value, 0, 1)
        Return int32Value(0)

    End Function

    Private ReadOnly Property StringValue() As String Implements IDataType.StringValue
        Get
            Return "TYPINT"
        End Get
    End Property

End Class
