' Converts RFC time-field values between .NET values and the raw character buffers exchanged over
' a connection. AssignValue turns string, DateTime and TimeSpan input into a TimeSpan. CopyMemory
' writes a value as six-digit hhmmss text into unmanaged memory, and GetValue reads such a buffer
' back into a TimeSpan. Byte width and text encoding both come from the shared ConnectionProps
' attributes, so ConnectionProps must be set before CopyMemory, GetValue or the length methods
' run.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions

Friend Class TimeDataType
	Implements IDataType
	''' <summary>
	''' Read by the copy, read and length methods for the character size and code page; they
	''' dereference it without checking, so it must be assigned first.
	''' </summary>
	Private _connectionProps As ConnectionProperties
	Private Sub IDataType_AdjustOffset(ByRef offset As Integer) Implements IDataType.AdjustOffset

	End Sub

	Private Function IDataType_AssignValue(value As Object) As Object Implements IDataType.AssignValue
		Dim timeValue As TimeSpan
		If TypeOf value Is String Then
			Dim strValue As String = CType(value, String)
			' Blank or whitespace-only strings come back as the original string rather than a
			' TimeSpan and skip the range check below.
			If strValue.Trim = "" Then
				Return strValue
			End If
			' A six-character all-digit string such as "143005" is rewritten as "14:30:05" so that
			' Convert.ToDateTime can parse it.
			If strValue.Length = 6 Then
				If Regex.IsMatch(strValue, "[0-9]{6}") Then
					Dim strTmpValue As String = strValue.Substring(0, 2) & ":" & strValue.Substring(2, 2) & ":" & strValue.Substring(4, 2)
					strValue = strTmpValue
				End If
			End If
			Try
				timeValue = Convert.ToDateTime(strValue).TimeOfDay
			Catch e As FormatException
				' When parsing fails, hours, minutes and seconds are read from fixed hh:mm:ss
				' positions. For example, "24:00:00" is rejected by ToDateTime but becomes
				' TimeSpan(24,0,0) here, which the inclusive check below accepts, while "25:00:00"
				' becomes 25 hours and is rejected.
				timeValue = New TimeSpan(Convert.ToInt32(strValue.Substring(0, 2)), Convert.ToInt32(strValue.Substring(3, 2)), Convert.ToInt32(strValue.Substring(6, 2)))
			End Try
		ElseIf TypeOf value Is DateTime Then
			timeValue = DirectCast(value, DateTime).TimeOfDay
		ElseIf TypeOf value Is TimeSpan Then
			timeValue = CType(value, TimeSpan)
		Else
			timeValue = Convert.ToDateTime(value).TimeOfDay
		End If
		' TimeOfDay results are always under 24 hours, so this check mainly limits TimeSpan input
		' and the fallback path; exactly 24:00:00 is allowed.
		If timeValue.CompareTo(TimeSpan.Zero) < 0 OrElse timeValue.CompareTo(TimeSpan.Zero.Add(New TimeSpan(24, 0, 0))) > 0 Then
			Throw New OverflowException("Time " & timeValue.ToString & " must be in the range 00:00:00 to 24:00:00, inclusive.")
		End If
		Return timeValue
	End Function

	Private Property ConnectionProps As ConnectionProperties Implements IDataType.ConnectionProps
		Get
			Return _connectionProps
		End Get
		Set(value As ConnectionProperties)
			_connectionProps = value
		End Set
	End Property

	Private Sub IDataType_CopyMemory(dest As IntPtr, value As Object) Implements IDataType.CopyMemory
		IDataType_CopyMemory(dest, value, 0, 0)
	End Sub

	Private Sub IDataType_CopyMemory(dest As IntPtr, value As Object, length As Integer) Implements IDataType.CopyMemory
		IDataType_CopyMemory(dest, value, length, 0)
	End Sub

	Private Sub IDataType_CopyMemory(dest As IntPtr, value As Object, length As Integer, decimals As Integer) Implements IDataType.CopyMemory
		Dim bytesValue() As Byte
		Dim strValue As String = value.ToString
		Dim fillerValue As String = ""
		Dim timeValue As TimeSpan
		If TypeOf value Is String Then
			strValue = CType(value, String)
		ElseIf TypeOf value Is DateTime Then
			timeValue = DirectCast(value, DateTime).TimeOfDay
			strValue = timeValue.Hours.ToString("00") & timeValue.Minutes.ToString("00") & timeValue.Seconds.ToString("00")
		ElseIf TypeOf value Is TimeSpan Then
			timeValue = CType(value, TimeSpan)
			' Only the Hours component is used, so days are dropped: 09:05:07 gives "090507", and
			' 24:00:00 gives "000000".
			strValue = timeValue.Hours.ToString("00") & timeValue.Minutes.ToString("00") & timeValue.Seconds.ToString("00")
		Else
			timeValue = Convert.ToDateTime(value).TimeOfDay
			strValue = timeValue.Hours.ToString("00") & timeValue.Minutes.ToString("00") & timeValue.Seconds.ToString("00")
		End If
		If strValue.Length < length Then
			' Pads with spaces; the filler count is length times the connection's character size
			' minus the text's character count.
			fillerValue = New String(" "c, length * _connectionProps.Attributes.OwnCharSize - strValue.Length)
		End If
		Dim encodingStrategy As String = _connectionProps.Attributes.OwnCodePage
     ' Code page "4103" selects UTF-16 little-endian at two bytes per character; any other value
     ' selects single-byte Windows-1252.
     If encodingStrategy = "4103" Then 'Output Unicode
       bytesValue = Encoding.Unicode.GetBytes(strValue & fillerValue)
     Else
       bytesValue = Encoding.GetEncoding(1252).GetBytes(strValue & fillerValue)
     End If
		' Here length is treated as a byte count, so no more than length bytes are written even
		' when text plus filler is longer.
		Marshal.Copy(bytesValue, 0, dest, Math.Min(bytesValue.Length, length))
	End Sub

	Private Sub IDataType_CopyMemory(dest As IntPtr, value As Object, length As Integer, decimals As Integer, toUpper As Boolean) Implements IDataType.CopyMemory
		' The case flag is ignored and the call is forwarded unchanged.
		IDataType_CopyMemory(dest, value, length, decimals)
	End Sub

	Private ReadOnly Property IDataType_DataType As RfcDataTypeEnum Implements IDataType.DataType
		Get
			Return RfcDataTypeEnum.TYPTIME
		End Get
	End Property

	Private ReadOnly Property IDataType_EXIDChar As String Implements IDataType.EXIDChar
		Get
			Return "T"
		End Get
	End Property

	Private Function IDataType_GetInitialValue() As Object Implements IDataType.GetInitialValue
		Return IDataType_GetInitialValue(0)
	End Function

	Private Function IDataType_GetInitialValue(length As Integer) As Object Implements IDataType.GetInitialValue
		' The initial value is midnight whatever length is requested.
		Return TimeSpan.Zero
	End Function

	Private Function IDataType_GetInternalLength() As Integer Implements IDataType.GetInternalLength
		Return IDataType_GetInternalLength(0, 0)
	End Function

	Private Function IDataType_GetInternalLength(length As Integer) As Integer Implements IDataType.GetInternalLength
		Return IDataType_GetInternalLength(length, 0)
	End Function

   Private Function IDataType_GetInternalLength(length As Integer, ByRef charSize As Short) As Integer Implements IDataType.GetInternalLength
     ' Defaults to six characters for hhmmss. For example, length 0 with a character size of 2
     ' gives 12 bytes. charSize is ByRef but is never modified.
     Dim iLength As Integer = IIf(length = 0, 6, length)
     Dim iCharSize As Integer = IIf(charSize > 0, charSize, _connectionProps.Attributes.OwnCharSize)
     Return iLength * iCharSize
   End Function

   Private Function IDataType_GetLength(internalLength As Integer) As Integer Implements IDataType.GetLength
     Return IDataType_GetLength(internalLength, 0)
   End Function

   Private Function IDataType_GetLength(internalLength As Integer, ByRef charSize As Short) As Integer Implements IDataType.GetLength
     Dim iCharSize As Integer = IIf(charSize > 0, charSize, _connectionProps.Attributes.OwnCharSize)
     ' This is the inverse of the internal length, using integer division: 12 bytes at size 2
     ' gives 6 characters.
     Return internalLength \ iCharSize
   End Function

	Private Function IDataType_GetValue(sourcePtr As IntPtr) As Object Implements IDataType.GetValue
		' By default reads GetInternalLength() bytes, which is six characters at the connection's
		' width.
		Return IDataType_GetValue(sourcePtr, IDataType_GetInternalLength(), 0, RfcDataTypeEnum.TYPC)
	End Function

	Private Function IDataType_GetValue(sourcePtr As IntPtr, length As Integer) As Object Implements IDataType.GetValue
		Return IDataType_GetValue(sourcePtr, length, 0, RfcDataTypeEnum.TYPC)
	End Function

	Private Function IDataType_GetValue(sourcePtr As IntPtr, length As Integer, decimals As Integer) As Object Implements IDataType.GetValue
		Return IDataType_GetValue(sourcePtr, length, decimals, RfcDataTypeEnum.TYPC)
	End Function

	Private Function IDataType_GetValue(sourcePtr As IntPtr, length As Integer, decimals As Integer, convertToDataType As RfcDataTypeEnum) As Object Implements IDataType.GetValue
		Dim arrBuffer(length - 1) As Byte
		Marshal.Copy(sourcePtr, arrBuffer, 0, Math.Min(arrBuffer.Length, length))
		Dim buffer As String
		Dim encodingStrategy As String = _connectionProps.Attributes.OwnCodePage
     If encodingStrategy = "4103" Then 'Unicode
       buffer = Encoding.Unicode.GetString(arrBuffer)
     Else
       buffer = Encoding.GetEncoding(1252).GetString(arrBuffer)
     End If
		' When six consecutive digits are found, characters 0–5 are parsed as hh, mm and ss, so
		' "143005" gives 14:30:05. Otherwise the decoded text is returned, so callers may receive
		' either a TimeSpan or a String.
		If Regex.IsMatch(buffer, "[0-9]{6}") Then
			Dim timeBuf As TimeSpan = New TimeSpan(CInt(buffer.Substring(0, 2)), CInt(buffer.Substring(2, 2)), CInt(buffer.Substring(4, 2)))
			Return timeBuf
		Else
			Return buffer
		End If
	End Function

	Private ReadOnly Property IDataType_StringValue As String Implements IDataType.StringValue
		Get
			Return "TYPTIME"
		End Get
	End Property

End Class
