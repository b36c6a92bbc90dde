''' <summary>
''' Implements IDataType for a two-byte signed integer, converting values to Short and copying two
''' bytes in the machine's byte order to or from unmanaged memory. Its members are Private and can
''' be reached only through IDataType. Shorter overloads forward to fuller ones with zero or TYPC
''' arguments. The fuller forms ignore length, decimals, charSize, the upper-case flag and the
''' conversion target.
''' </summary>
Friend Class Int2DataType
    Implements IDataType

    Private _connectionProps As ConnectionProperties

    Private Sub AdjustOffset(ByRef offset As Integer) Implements IDataType.AdjustOffset
        ' Rounds the offset up to the next even number so the value sits on a two-byte boundary:
        ' offset 3 becomes 3 + 1 - (4 Mod 2) = 4, while offset 4 stays 4 + 1 - (5 Mod 2) = 4.
        offset += 1 - (offset + 1) Mod 2
    End Sub

    Private Function AssignValue(ByVal value As Object) As Object Implements IDataType.AssignValue
        ' CType to Short rounds fractional numbers to an integer and raises an OverflowException
        ' outside -32768 to 32767.
        Return CType(value, Short)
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

        Dim int16Value(0) As Short

        ' This is the same conversion as in AssignValue, so an out-of-range value throws before
        ' anything is written; Marshal.Copy then writes one Short element, two bytes, at dest.
        int16Value(0) = CType(value, Short)
        Runtime.InteropServices.Marshal.Copy(int16Value, 0, dest, 1)

    End Sub

    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer, ByVal decimals As Integer, ByVal yoUpper As Boolean) Implements IDataType.CopyMemory
        CopyMemory(dest, value, length, decimals)
    End Sub

    Private ReadOnly Property DataType() As RfcDataTypeEnum Implements IDataType.DataType
        Get
            Return RfcDataTypeEnum.TYPINT2
        End Get
    End Property

    Private ReadOnly Property EXIDChar() As String Implements IDataType.EXIDChar
        Get
            Return "s"
        End Get
    End Property

    Private Function GetInitialValue() As Object Implements IDataType.GetInitialValue
        Return GetInitialValue(0)
    End Function

    Private Function GetInitialValue(ByVal length As Integer) As Object Implements IDataType.GetInitialValue
        ' The zero is returned as a Short, matching the type GetValue produces.
        Return CType(0, Short)
    End Function

    Private Function GetInternalLength() As Integer Implements IDataType.GetInternalLength
        Return GetInternalLength(0)
    End Function

    Private Function GetInternalLength(ByVal length As Integer) As Integer Implements IDataType.GetInternalLength
        Return GetInternalLength(length, 0)
    End Function

    Private Function GetInternalLength(ByVal length As Integer, ByRef charSize As Short) As Integer Implements IDataType.GetInternalLength
        ' Always two bytes of record space regardless of the arguments; charSize is left
        ' unchanged.
        Return 2
    End Function

    Private Function GetLength(ByVal internalLength As Integer) As Integer Implements IDataType.GetLength
        Return GetLength(internalLength, 0)
    End Function

    Private Function GetLength(ByVal internalLength As Integer, ByRef charSize As Short) As Integer Implements IDataType.GetLength
        ' A fixed 5 is reported whatever internalLength and charSize are.
        Return 5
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

        Dim int16Value(0) As Short

        ' One Short element, two bytes, is read from sourcePtr and returned boxed as a Short.
        Runtime.InteropServices.Marshal.Copy(sourcePtr, int16Value, 0, 1)
        Return int16Value(0)

    End Function

    Private ReadOnly Property StringValue() As String Implements IDataType.StringValue
        Get
            Return "TYPINT2"
        End Get
    End Property

End Class
