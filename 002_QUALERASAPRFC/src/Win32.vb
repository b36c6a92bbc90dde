' Holds the shared text helpers and the delegate signatures that the native RFC library calls back
' through. Clean turns a raw message byte buffer into a string: it chooses a decoding from the
' code page attributes, then cuts at the first null and normalizes line breaks.
' MultiByteToWideChar and WideCharToMultiByte wrap Encoding.GetEncoding and return Nothing for
' empty input. OnRfcPasswordExpired matches OnRfcPasswordExpiredDelegate, so it can be handed to
' RfcRegisterPasswordChanger.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Collections
Imports Ude

Partial Friend Class Win32

    ''' <summary>
    ''' Pairs are separated by semicolons and the two numbers in each pair by a comma.
    ''' </summary>
    Friend Const SAP_WINDOWS_CODEPAGES As String = "1100,1252;1400,28592;1500,28595;1610,28599;1800,28598;1900,28594;6570,28597;8000,932;8300,950;8400,936;8500,949;8600,874;8700,28596"

    Friend Delegate Function OnRfcCallDelegate(ByVal rfcHandle As Integer) As RfcRcEnum
    Friend Delegate Function OnCheckDelegate(ByVal pTransactionID As IntPtr) As RfcRcEnum
    Friend Delegate Sub OnCommitDelegate(ByVal pTransactionID As IntPtr)
    Friend Delegate Sub OnRollbackDelegate(ByVal pTransactionID As IntPtr)
    Friend Delegate Sub OnConfirmDelegate(ByVal pTransactionID As IntPtr)
    Friend Delegate Function OnRfcPasswordExpiredDelegate(ByVal reason As Integer, ByVal lpszNewPasswordAscii As IntPtr, ByVal cntNewPasswordBytes As Integer) As Integer

    ''' <summary>
    ''' Copies bytes only when reason maps to PasswordStateUnknown and the count is positive; for
    ''' example, a count of 8 sizes the buffer to indices 0 through 7 and copies 8 bytes. The
    ''' function returns 0 for every reason.
    ''' </summary>
    Friend Shared Function OnRfcPasswordExpired(ByVal reason As Integer, ByVal lpszNewPasswordAscii As IntPtr, ByVal cntNewPasswordBytes As Integer) As Integer
        ' A Static local in a Shared method keeps a single array across all calls.
        Static arrbNewPassword As Byte()
        Dim objConnectionProperties As ConnectionProperties = Nothing
        Select Case CType(reason, PasswordStateEnum)
            Case PasswordStateEnum.PasswordStateUnknown
                If cntNewPasswordBytes > 0 Then
                    ReDim arrbNewPassword(cntNewPasswordBytes - 1)
                    Marshal.Copy(lpszNewPasswordAscii, arrbNewPassword, 0, cntNewPasswordBytes)

                    If Not objConnectionProperties Is Nothing Then objConnectionProperties.PasswordExpired = True
                End If
        End Select

        Return 0
    End Function

    ''' <summary>
    ''' When the own code page is "4103", a charset detector decides between UTF-8 and the system
    ''' default encoding. Otherwise the partner code page picks a Windows code page from the
    ''' dictionary, with 1252 used when that code page is missing.
    ''' </summary>
    Friend Shared Function Clean(ByRef arrbMessage As Byte(), ByVal objAttributes As Attributes, ByVal objCodePageDictionary As Hashtable) As String

        Dim intPosition As Integer
        Dim strMsg As String
        Dim objCharSetDetector As CharsetDetector

        Dim strReadCodePage As String


        Select Case objAttributes.OwnCodePage

            Case "4103" 'Kollege mit UTF-8 Codepage

                'attempt to detect actual language
                objCharSetDetector = New CharsetDetector()
                ' The whole buffer must be fed and DataEnd called before Confidence and Charset
                ' are read.
                objCharSetDetector.Feed(arrbMessage, 0, arrbMessage.Length)
                objCharSetDetector.DataEnd()
                ' Only a confidence above 0.5 with a detected "UTF-8" switches to UTF-8; any other
                ' result falls back to the system default encoding.
                If objCharSetDetector.Confidence > 0.5 Then
                    strReadCodePage = objCharSetDetector.Charset
                    Select Case strReadCodePage
                        Case "UTF-8"
                            strMsg = System.Text.Encoding.UTF8.GetString(arrbMessage)
                        Case Else
                            strMsg = System.Text.Encoding.Default.GetString(arrbMessage)
                    End Select
                Else
                    strMsg = System.Text.Encoding.Default.GetString(arrbMessage)
                End If

            Case Else
                If objCodePageDictionary.ContainsKey(objAttributes.PartnerCodePage) Then
                    ' The dictionary value is converted with CInt and used as the Windows code
                    ' page number.
                    strMsg = MultiByteToWideChar(CInt(objCodePageDictionary(objAttributes.PartnerCodePage)), arrbMessage)
                Else
                    strMsg = System.Text.Encoding.GetEncoding(1252).GetString(arrbMessage)
                End If
        End Select

        'Trim lange null
        intPosition = InStr(1, strMsg, vbNullChar)
        ' InStr is 1-based, so a null at position 6 keeps the first 5 characters, and a message
        ' starting with a null becomes empty.
        If intPosition > 0 Then strMsg = Left(strMsg, intPosition - 1)

        'Add carriage return if missing
        If InStr(1, strMsg, vbCrLf) < 1 Then strMsg = Trim(Replace(strMsg, vbLf, vbCrLf))
        ' A message that had no CRLF has each LF widened to CRLF and outer spaces trimmed. A
        ' message that already holds a CRLF keeps its bare LFs and its spaces.
        Clean = strMsg

    End Function

    ''' <summary>
    ''' An empty array gives Nothing rather than an empty string. A code page that GetEncoding does
    ''' not know throws.
    ''' </summary>
    Friend Shared Function MultiByteToWideChar(ByVal codePage As Integer, ByVal multiByteString As Byte()) As String
        Dim strResult As String

        If multiByteString.Length = 0 Then Return Nothing
        strResult = System.Text.Encoding.GetEncoding(codePage).GetString(multiByteString)
        Return strResult
    End Function

    ''' <summary>
    ''' An empty string gives Nothing rather than an empty array.
    ''' </summary>
    Friend Shared Function WideCharToMultiByte(ByVal codePage As Integer, ByVal unicodeString As String) As Byte()
        Dim arrbResult() As Byte

        If unicodeString.Length = 0 Then Return Nothing
        arrbResult = System.Text.Encoding.GetEncoding(codePage).GetBytes(unicodeString)
        Return arrbResult
    End Function

End Class
