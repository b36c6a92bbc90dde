''' <summary>
''' Implements IDataType for a one-byte integer, converting values to Byte and moving exactly one
''' byte between managed code and an unmanaged address. Every member is Private, so it can be
''' reached only through an IDataType reference. The shorter CopyMemory, GetValue,
''' GetInternalLength, GetLength and GetInitialValue overloads fill in zeros, or TYPC for the
''' conversion target, and forward to a fuller form. That fuller form ignores length, decimals,
''' charSize, toUpper and the conversion target.
''' </summary>
Friend Class Int1DataType
    Implements IDataType

    Private _connectionProps As ConnectionProperties

    ''' <summary>
    ''' The empty body leaves the offset unchanged, so a one-byte field can start at any byte of the
    ''' record and Fields.Add chains it without padding.
    ''' </summary>
    Private Sub AdjustOffset(ByRef offset As Integer) Implements IDataType.AdjustOffset
    End Sub

    Private Function AssignValue(ByVal value As Object) As Object Implements IDataType.AssignValue
        ' CType to Byte rounds fractional numbers and parses numeric strings; values outside 0 to
        ' 255 raise an OverflowException.
        Return CType(value, Byte)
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

        Dim byteValue(0) As Byte

        ' Convert.ToByte throws for values outside 0 to 255, so nothing is written in that case;
        ' otherwise only the first byte at dest is touched.
        byteValue(0) = Convert.ToByte(value)
        Runtime.InteropServices.Marshal.Copy(byteValue, 0, dest, 1)

    End Sub

    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer, ByVal decimals As Integer, ByVal toUpper As Boolean) Implements IDataType.CopyMemory
        CopyMemory(dest, value, length, decimals)
    End Sub

    Private ReadOnly Property DataType() As RfcDataTypeEnum Implements IDataType.DataType
        Get
            Return RfcDataTypeEnum.TYPINT1
        End Get
    End Property

    Private ReadOnly Property EXIDChar() As String Implements IDataType.EXIDChar
        Get
            Return "b"
        End Get
    End Property

    Private Function GetInitialValue() As Object Implements IDataType.GetInitialValue
        Return GetInitialValue(0)
    End Function

    Private Function GetInitialValue(ByVal length As Integer) As Object Implements IDataType.GetInitialValue
        ' Returned as a Byte so that the initial value has the same type that GetValue returns.
        Return Convert.ToByte(0)
    End Function

    Private Function GetInternalLength() As Integer Implements IDataType.GetInternalLength
        Return GetInternalLength(0)
    End Function

    Private Function GetInternalLength(ByVal length As Integer) As Integer Implements IDataType.GetInternalLength
        Return GetInternalLength(length, 0)
    End Function

    Private Function GetInternalLength(ByVal length As Integer, ByRef charSize As Short) As Integer Implements IDataType.GetInternalLength
        ' Always one byte of record space, whatever length or charSize is passed; charSize is left
        ' unchanged.
        Return 1
    End Function

    Private Function GetLength(ByVal internalLength As Integer) As Integer Implements IDataType.GetLength
        Return GetLength(internalLength, 0)
    End Function

    Private Function GetLength(ByVal internalLength As Integer, ByRef charSize As Short) As Integer Implements IDataType.GetLength
        ' A fixed 3 is reported regardless of internalLength and charSize.
        Return 3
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
        Dim value(0) As Byte

        ' Reads a single byte at sourcePtr and returns it as a Byte, no matter what length or
        ' target type was asked for.
        Runtime.InteropServices.Marshal.Copy(sourcePtr, value, 0, 1)
        Return value(0)
    End Function

    Private ReadOnly Property StringValue() As String Implements IDataType.StringValue
        Get
            Return "TYPINT1"
        End Get
    End Property

End Class
