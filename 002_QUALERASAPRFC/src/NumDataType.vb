''' <summary>
''' Implements IDataType for a fixed-length text field whose byte size depends on the connection.
''' Lengths are scaled by an explicit charSize or, when that is 0 or less, by the connection's
''' OwnCharSize. Text is encoded with Encoding.Unicode when OwnCodePage is "4103" and with code page
''' 1252 otherwise. ConnectionProps must be set before any length, copy or read call, because each
''' of these reads the connection attributes.
''' </summary>
Friend Class NumDataType
    Implements IDataType

    Private _connectionProps As ConnectionProperties

    ''' <summary>
    ''' Leaves the offset as Fields.Add computed it, so this field follows the previous one with no
    ''' padding.
    ''' </summary>
    Private Sub AdjustOffset(ByRef offset As Integer) Implements IDataType.AdjustOffset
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

    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer) Implements IDataType.CopyMemory
        CopyMemory(dest, value, length, 0)
    End Sub

    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer, ByVal decimals As Integer) Implements IDataType.CopyMemory

        Dim byteValue() As Byte
        Dim completer As String = ""
        Dim tempString, codePageValue As String

        ' Values pass through AssignValue unchanged, so the type is checked only here; a number
        ' raises ApplicationException.
        If Not TypeOf value Is String Then
            Throw New ApplicationException("Unsupported value")
        End If
        tempString = CType(value, String)
        codePageValue = _connectionProps.Attributes.OwnCodePage
        If codePageValue = "4103" Then
            ' Here length is compared with the character count, half of the difference is padded,
            ' and the copy is cut at length bytes: with length 10 and "12", four spaces give "12
            ' ", which is 12 bytes, of which 10 are copied.
            If tempString.Length < length Then
                completer = New String(" ", (length - tempString.Length) \ 2)
            End If
            byteValue = System.Text.Encoding.Unicode.GetBytes(tempString & completer)
        Else
            ' Here each character is one byte: with length 5 and "12", three spaces give "12   "
            ' and all five bytes are copied; a longer string is cut at length bytes.
            If tempString.Length < length Then
                completer = New String(" ", length - Len(value))
            End If
            byteValue = System.Text.Encoding.GetEncoding(1252).GetBytes(tempString & completer)
        End If
        Runtime.InteropServices.Marshal.Copy(byteValue, 0, dest, Math.Min(byteValue.Length, length))

    End Sub

    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer, ByVal decimals As Integer, ByVal toUpper As Boolean) Implements IDataType.CopyMemory
        CopyMemory(dest, value, length, decimals)
    End Sub

    Private ReadOnly Property DataType() As RfcDataTypeEnum Implements IDataType.DataType
        Get
            Return RfcDataTypeEnum.TYPNUM
        End Get
    End Property

    Private ReadOnly Property EXIDChar() As String Implements IDataType.EXIDChar
        Get
            Return "N"
        End Get
    End Property

    Private Function GetInitialValue() As Object Implements IDataType.GetInitialValue
        Return GetInitialValue(0)
    End Function

    Private Function GetInitialValue(ByVal length As Integer) As Object Implements IDataType.GetInitialValue
        ' The initial value is length zero characters, so the parameterless overload returns an
        ' empty string.
        Return New String("0", length)
    End Function

    Private Function GetInternalLength() As Integer Implements IDataType.GetInternalLength
        Return GetInternalLength(0)
    End Function

    Private Function GetInternalLength(ByVal length As Integer) As Integer Implements IDataType.GetInternalLength
        Return GetInternalLength(length, 0)
    End Function

    Private Function GetInternalLength(ByVal length As Integer, ByRef charSize As Short) As Integer Implements IDataType.GetInternalLength
        Dim charSizeRatio As Short

        ' IIf evaluates both arguments, so the connection attributes are read even when charSize
        ' is given; with length 8 and OwnCharSize 2, the field takes 16 bytes.
        charSizeRatio = CType(IIf(charSize > 0, charSize, _connectionProps.Attributes.OwnCharSize), Short)
        Return length * charSizeRatio
    End Function

    Private Function GetLength(ByVal internalLength As Integer) As Integer Implements IDataType.GetLength
        Return GetLength(internalLength, 0)
    End Function

    Private Function GetLength(ByVal internalLength As Integer, ByRef charSize As Short) As Integer Implements IDataType.GetLength
        Dim charSizeRatio As Short

        charSizeRatio = CType(IIf(charSize > 0, charSize, _connectionProps.Attributes.OwnCharSize), Short)
        ' Integer division reverses the scaling: 16 bytes at ratio 2 give 8 characters, and an odd
        ' 17 also gives 8.
        Return internalLength \ charSizeRatio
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

    Private Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Integer, ByVal decimals As Integer, _
    ByVal convertToDataType As RfcDataTypeEnum) As Object Implements IDataType.GetValue

        Dim byteValue() As Byte
        Dim stringValue, codePageValue As String

        ' A length below 1 returns an empty string without touching memory.
        If length < 1 Then
            Return ""
        End If
        ' Here length counts bytes; they are decoded whole, so trailing pad spaces are kept, and
        ' 10 bytes under "4103" give 5 characters.
        ReDim byteValue(length - 1)
        Runtime.InteropServices.Marshal.Copy(sourcePtr, byteValue, 0, Math.Min(byteValue.Length, length))
        codePageValue = _connectionProps.Attributes.OwnCodePage
        If codePageValue = "4103" Then
            stringValue = System.Text.Encoding.Unicode.GetString(byteValue)
        Else
            stringValue = System.Text.Encoding.GetEncoding(1252).GetString(byteValue)
        End If
        Return stringValue

    End Function

    Private ReadOnly Property StringValue() As String Implements IDataType.StringValue
        Get
            Return "TYPNUM"
        End Get
    End Property

End Class
