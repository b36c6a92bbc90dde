'Char datatype
Friend Class CharDataType
    Implements IDataType

    Private _connectionProps As ConnectionProperties
    ''' <summary>
    ''' On by default. It affects only the TYPC, TYPNum and fallback cases of GetValue.
    ''' </summary>
    Private _autoRTrimValue As Boolean = True

    Friend Property AutoRTrimValue() As Boolean
        Get
            Return Me._autoRTrimValue
        End Get
        Set(ByVal Value As Boolean)
            Me._autoRTrimValue = Value
        End Set
    End Property

    ''' <summary>
    ''' Character data needs no alignment, so the offset is left unchanged.
    ''' </summary>
    Private Sub AdjustOffset(ByRef offset As Integer) Implements IDataType.AdjustOffset

    End Sub

    Private Function AssignValue(ByVal value As Object) As Object Implements IDataType.AssignValue
        Return CType(value, String)
    End Function

    Private Property ConnectionProps() As ConnectionProperties Implements IDataType.ConnectionProps
        Get
            Return Me._connectionProps
        End Get
        Set(ByVal Value As ConnectionProperties)
            Me._connectionProps = Value
        End Set
    End Property

    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object) Implements IDataType.CopyMemory
        Me.CopyMemory(dest, value, 0, 0)
    End Sub

    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer) Implements IDataType.CopyMemory
        Me.CopyMemory(dest, value, length, 0)
    End Sub

    'Writes value to unmanaged memory
    'Parameters:
    ' dest - pointer to unmanaged memory
    ' value - source value (string)
    ' length - destination memory length
    ' decimals - number of decimals
    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer, ByVal decimals As Integer) Implements IDataType.CopyMemory
        Me.CopyMemory(dest, value, length, decimals, False)
    End Sub

    'Writes value to unmanaged memory
    'Parameters:
    ' dest - pointer to unmanaged memory
    ' value - source value (string)
    ' length - destination memory length
    ' decimals - number of decimals
    ' toUpper - convert to uppercase
    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer, _
                                ByVal decimals As Integer, ByVal toUpper As Boolean) Implements IDataType.CopyMemory
        ' Non-string values are rejected rather than converted.
        If (Not TypeOf (value) Is String) Then
            Throw New ApplicationException("Unsupported value")
        End If
        Dim val As String = CType(value, String)
        If (toUpper = True) Then
            val = val.ToUpper
        End If
        Dim fill As String = ""
        Dim byteValue As Byte()
        Select Case Me._connectionProps.Attributes.OwnCodePage
            ' UTF-16 path with two bytes per character. Fill counts characters: length 10 bytes
            ' with "AB" (4 bytes) adds 3 blanks, giving 10 bytes.
            Case "4103"
                If (val.Length * 2 < length) Then
                    fill = New String(" "c, ((length - (val.Length * 2))) \ 2)
                End If
                byteValue = System.Text.Encoding.Unicode.GetBytes((val & fill))
            Case Else
                ' Here length is treated as characters before conversion. A multibyte result can
                ' still differ from length in bytes.
                If (val.Length < length) Then
                    fill = New String(" "c, length - Len(value))
                End If
                If Me._connectionProps.CodePageDictionary.ContainsKey(Me._connectionProps.Attributes.PartnerCodePage) Then
                    Dim conn As ConnectionProperties = Me._connectionProps
                    byteValue = Win32.WideCharToMultiByte(CInt(conn.CodePageDictionary(conn.Attributes.PartnerCodePage)), (val & fill))
                    conn = Nothing
                    ' Conversion can yield fewer bytes than length, so the array is grown to
                    ' exactly length bytes.
                    If (byteValue.GetUpperBound(0) - byteValue.GetLowerBound(0)) + 1 < length Then
                        Dim oldLength As Integer = (byteValue.GetUpperBound(0) + 1)
                        ReDim Preserve byteValue(length - 1)
                        Dim i As Integer
                        For i = oldLength To byteValue.GetUpperBound(0)
                            byteValue(i) = CByte(" ")
                        Next
                    End If
                Else
                    ' A partner code page missing from the dictionary falls back to Windows-1252.
                    byteValue = System.Text.Encoding.GetEncoding(1252).GetBytes(val & fill)
                End If
        End Select

        ' The copy is capped at length, so an overlong value is truncated and nothing is written
        ' past the buffer.
        System.Runtime.InteropServices.Marshal.Copy(byteValue, 0, dest, Math.Min(byteValue.Length, length))
    End Sub

    'Returns SAP Datatype for DataType.
    'Parameters:
    'Return value - RfcDataTypeEnum
    Private ReadOnly Property DataType() As RfcDataTypeEnum Implements IDataType.DataType
        Get
            Return RfcDataTypeEnum.TYPC
        End Get
    End Property

    'Returns EXID character for data.
    'Parameters:
    'Return value - String
    Private ReadOnly Property EXIDChar() As String Implements IDataType.EXIDChar
        Get
            Return "C"
        End Get
    End Property

    'Retrieves initial value for data.
    'Parameters:
    'Return value - Object
    Private Function GetInitialValue() As Object Implements IDataType.GetInitialValue
        Return Me.GetInitialValue(0)
    End Function

    'Retrieves initial value for data.
    'Parameters:
    'length - Integer
    'Return value - Object
    Private Function GetInitialValue(ByVal length As Integer) As Object Implements IDataType.GetInitialValue
        ' Blanks match the padding that CopyMemory writes.
        Return New String(" "c, length)
    End Function

    'Retrieves internal length for length.
    'Parameters:
    'Return value - Integer
    Private Function GetInternalLength() As Integer Implements IDataType.GetInternalLength
        Return Me.GetInternalLength(0, 0)
    End Function

    'Retrieves internal length for length.
    'Parameters:
    'length - Integer
    'Return value - Integer
    Private Function GetInternalLength(ByVal length As Integer) As Integer Implements IDataType.GetInternalLength
        Return Me.GetInternalLength(length, Nothing)
    End Function

    'Retrieves internal length for length.
    'Parameters:
    'length - Integer
    'Return value - Integer
    Private Function GetInternalLength(ByVal length As Integer, ByRef charSize As Short) As Integer Implements IDataType.GetInternalLength
        ' IIf evaluates both branches, so _connectionProps must be set even when charSize is
        ' given. With charSize 0 (Nothing) the own char size is used; length 10 at char size 2
        ' gives 20.
        Dim _CharSize As Short = CType(IIf(charSize > 0, charSize, Me._connectionProps.Attributes.OwnCharSize), Short)
        Return length * _CharSize
    End Function

    'Retrieves length in characters based on internal length.
    'Parameters:
    'internalLength - Integer
    'Return value - Integer
    Private Function GetLength(ByVal internalLength As Integer) As Integer Implements IDataType.GetLength
        Return Me.GetLength(internalLength, Nothing)
    End Function

    'Retrieves length in characters based on internal length.
    'Parameters:
    'internalLength - Integer
    'Return value - Integer
    Private Function GetLength(ByVal internalLength As Integer, ByRef charSize As Short) As Integer Implements IDataType.GetLength
        Dim _CharSize As Short = CType(IIf(charSize > 0, charSize, Me._connectionProps.Attributes.OwnCharSize), Short)
        ' Integer division drops a partial character: 21 bytes at char size 2 gives 10.
        Return internalLength \ _CharSize
    End Function

    ' Returns datatype token.
    Private ReadOnly Property StringValue() As String Implements IDataType.StringValue
        Get
            Return "TYPC"
        End Get
    End Property

    'Reads value from unmanaged memory
    'Parameters:
    ' sourcePtr - pointer to unmanaged memory
    'Return value - Object
    Private Function GetValue(ByVal sourcePtr As IntPtr) As Object Implements IDataType.GetValue
        Return Me.GetValue(sourcePtr, 0, 0, RfcDataTypeEnum.TYPC)
    End Function

    'Reads value from unmanaged memory
    'Parameters:
    ' sourcePtr - pointer to unmanaged memory
    ' length - number of bytes to read
    'Return value - Object
    Private Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Integer) As Object Implements IDataType.GetValue
        Return Me.GetValue(sourcePtr, length, 0, RfcDataTypeEnum.TYPC)
    End Function

    'Reads value from unmanaged memory
    'Parameters:
    ' sourcePtr - pointer to unmanaged memory
    ' length - number of bytes to read
    ' decimals - number of decimals from metadata
    'Return value - Object
    Private Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Integer, ByVal decimals As Integer) As Object Implements IDataType.GetValue
        Return Me.GetValue(sourcePtr, length, decimals, RfcDataTypeEnum.TYPC)
    End Function

    'Reads value from unmanaged memory
    'Parameters:
    ' sourcePtr - pointer to unmanaged memory
    ' length - number of bytes to read
    ' decimals - number of decimals from metadata
    ' convertToDataType - data type needed
    'Return value - Object
    Private Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Integer, ByVal decimals As Integer, ByVal convertToDataType As RfcDataTypeEnum) As Object Implements IDataType.GetValue
        ' Any failure while reading or converting is traced and Nothing is returned. Callers get
        ' Nothing, never an exception.
        Try
            ' Zero or negative length returns an empty string without touching memory, so the
            ' one-argument overload always yields "".
            If length < 1 Then Return ""

            Dim byteValue(length - 1) As Byte

            ' Reads exactly length bytes from sourcePtr. The caller must guarantee that many
            ' readable bytes.
            System.Runtime.InteropServices.Marshal.Copy(sourcePtr, byteValue, 0, Math.Min(byteValue.Length, length))
            Dim val As String
            Select Case Me._connectionProps.Attributes.OwnCodePage
                Case "4103"
                    val = System.Text.Encoding.Unicode.GetString(byteValue)
                Case Else
                    If Me._connectionProps.CodePageDictionary.ContainsKey(Me._connectionProps.Attributes.PartnerCodePage) Then
                        Dim conn As ConnectionProperties = Me._connectionProps
                        val = Win32.MultiByteToWideChar(CInt(conn.CodePageDictionary(conn.Attributes.PartnerCodePage)), byteValue)
                        conn = Nothing
                    Else
                        val = System.Text.Encoding.GetEncoding(1252).GetString(byteValue)
                    End If
            End Select

            Select Case convertToDataType
                Case RfcDataTypeEnum.TYPC, RfcDataTypeEnum.TYPNum
                    If Me._autoRTrimValue Then
                        Return val.TrimEnd
                    Else
                        Return val
                    End If
                Case RfcDataTypeEnum.TYPP
                    'SAP sometimes uses comma instead of dot for decimal separator. This hinders convertion.
                    Return Convert.ToDecimal(val, System.Globalization.CultureInfo.InvariantCulture)
                Case RfcDataTypeEnum.TYPDate
                    'convert '00000000' to .Trim
                    If (val.Trim = "00000000") Then
                        Return val.Trim
                    End If
                    If val.Trim.Length < 1 Then
                        Return val.Trim
                    End If
                    Dim re As New System.Text.RegularExpressions.Regex("^(\d){8}$")
                    If (re.IsMatch(val.Trim)) Then
                        ' Digits 1-4 are the year, 5-6 the month and 7-8 the day. An impossible
                        ' month or day throws, so Nothing is returned.
                        Dim dt As New DateTime(Convert.ToInt32(val.Substring(0, 4)), Convert.ToInt32(val.Substring(4, 2)), Convert.ToInt32(val.Substring(6, 2)))
                        Return (dt.ToString("yyyy-MM-dd"))
                    ElseIf System.Text.RegularExpressions.Regex.IsMatch(val.Trim, "^\d\d[/]\d\d[/]\d\d$") Then
                        val = val.Trim
                        ' Read as MM/DD/YY. The two-digit year becomes a four-digit one by the
                        ' calendar's century window, e.g. 24 gives 2024 and 99 gives 1999.
                        Dim dt As New DateTime(System.Globalization.CultureInfo.InvariantCulture.Calendar.ToFourDigitYear(Convert.ToInt32(val.Substring(6, 2))), Convert.ToInt32(val.Substring(0, 2)), Convert.ToInt32(val.Substring(3, 2)))
                        Return (dt.ToString("yyyy-MM-dd"))
                    ElseIf System.Text.RegularExpressions.Regex.IsMatch(val.Trim, "^\d\d[.]\d\d[.]\d\d$") Then
                        val = val.Trim
                        ' Read as DD.MM.YY, with the same two-digit year.
                        Dim dt As New DateTime(System.Globalization.CultureInfo.InvariantCulture.Calendar.ToFourDigitYear(Convert.ToInt32(val.Substring(6, 2))), Convert.ToInt32(val.Substring(3, 2)), Convert.ToInt32(val.Substring(0, 2)))
                        Return (dt.ToString("yyyy-MM-dd"))
                    Else
                        ' Other shapes are returned untrimmed, exactly as read.
                        Return val
                    End If
                Case RfcDataTypeEnum.TYPTime
                    ' Expects at least six characters, HHMMSS. Shorter text throws, so Nothing is
                    ' returned.
                    Return val.Substring(0, 2) & ":" & val.Substring(2, 2) & ":" & val.Substring(4, 2)
                Case RfcDataTypeEnum.TYPFloat
                    'SAP sometimes uses comma instead of dot for decimal separator. This hinders convertion.
                    Return Convert.ToDouble(val, System.Globalization.CultureInfo.InvariantCulture)
                Case RfcDataTypeEnum.TYPInt
                    ' Release codes are compared as text. At or below "46C" the integer arrives as
                    ' hexadecimal text, e.g. "FF" gives 255; later releases parse it as decimal.
                    If (Me._connectionProps.Attributes.PartnerSystemRelease <= "46C") Then
                        Return Convert.ToInt32(val.Trim, 16)
                    Else
                        Return CType(val, Integer)
                    End If
                Case RfcDataTypeEnum.TYPInt2
                    Return CType(val, Short)
                Case RfcDataTypeEnum.TYPInt1
                    Return CType(val, Byte)
                Case RfcDataTypeEnum.TYPX
                    Dim xValue As Byte()
                    ' Two hex characters make one byte, e.g. "0AFF" gives {10, 255}. An odd length
                    ' makes the last Substring throw, so Nothing is returned.
                    ReDim xValue(val.Length \ 2 - 1)
                    Dim idx As Integer
                    For idx = 0 To (val.Length - 1) Step 2
                        xValue(idx \ 2) = CType("&H" & (val.Substring(idx, 2)), Byte)
                    Next
                    Return (xValue)
                Case Else
                    If Me._autoRTrimValue Then
                        Return val.TrimEnd
                    Else
                        Return val
                    End If
            End Select
        Catch ex As Exception
            QUALERA.Diagnostics.Trace.Write("Exception: " & ex.Message)
        End Try
        ' Reached only after an exception was caught.
        Return Nothing
    End Function
End Class
