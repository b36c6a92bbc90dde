' Holds ABAP exception entries in a collection, exposes a cached snapshot of RFC connection
' attributes, and moves field values between .NET objects and native memory for packed-decimal and
' raw-byte fields. Attributes gets its data when Refresh passes a nonzero handle to
' Win32.RfcGetAttributes. That call fills a private structure, and CacheRfcAttributes then copies
' the structure into string fields; Clear resets both. Until one of those runs, the cached string
' properties return empty strings. In both IDataType classes, each shorter CopyMemory, GetValue,
' GetInitialValue and GetInternalLength overload passes zero for the missing length and decimals
' and calls the full overload, so those defaults decide what the short forms do.
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Text

Imports System.Security.Permissions

Imports System.ComponentModel

''' <summary>
''' Holds an exception name and its text; ABAPExceptions.Add sets the name and callers fill in Text
''' on the returned object.
''' </summary>
Public Class ABAPException
    Private _name As String
    Private _text As String

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set
            _name = Value
        End Set
    End Property

    Public Property Text() As String
        Get
            Return _text
        End Get
        Set
            _text = Value
        End Set
    End Property
End Class

''' <summary>
''' Wraps a Microsoft.VisualBasic.Collection, so an integer index into Item starts at 1, not 0, and
''' a missing key or index raises an error from the collection.
''' </summary>
Public Class ABAPExceptions
    Implements IEnumerable

    Private _abapExceptions As New Collection
    Private _connectionProps As ConnectionProperties

    Friend Sub New()
    End Sub

    ''' <summary>
    ''' Returns the newly created object rather than the collection, so the caller can set Text on
    ''' the entry just stored.
    ''' </summary>
    Public Function Add(ByVal name As String) As ABAPException
        '======================
        ' Creates a new ABAP error in the collection
        '======================
        Dim rfcErrorObject As New ABAPException

        rfcErrorObject.Name = name
        _abapExceptions.Add(name, rfcErrorObject)
        Return rfcErrorObject
    End Function

    ''' <summary>
    ''' The index is passed straight to the VB Collection, so the first entry is Item(1), and the
    ''' stored object is cast back to ABAPException.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal indexKey As Integer) As ABAPException
        Get
            '=========================
            ' Returns one RfcAbapError
            '=========================
            Return CType(_abapExceptions.Item(indexKey), ABAPException)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal indexKey As String) As ABAPException
        Get
            '=========================
            ' Returns one RfcAbapError
            '=========================
            Return CType(_abapExceptions.Item(indexKey), ABAPException)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return _abapExceptions.Count
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return _abapExceptions.GetEnumerator()
    End Function

    ''' <summary>
    ''' Passes the argument through untyped, so the collection decides whether it is treated as a
    ''' position or a key.
    ''' </summary>
    Public Sub Remove(ByRef vntIndexKey As Object)
        Call _abapExceptions.Remove(vntIndexKey)
    End Sub

    Public Sub Clear()
        Call _abapExceptions.Clear()
    End Sub

    ''' <summary>
    ''' Only code in this assembly can set this; Clone copies the same reference into the new
    ''' collection rather than creating new connection properties.
    ''' </summary>
    Friend Property ConnectionProps() As ConnectionProperties
        Get
            Return _connectionProps
        End Get
        Set(ByVal Value As ConnectionProperties)
            _connectionProps = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds a separate collection by calling Add for each stored exception with its name and then
    ''' copying its Text. Changing an entry in the clone therefore does not touch the original
    ''' entries, but both collections point to the same ConnectionProperties object.
    ''' </summary>
    Friend Function Clone() As ABAPExceptions
        Dim errorObject As ABAPException
        Dim clonedErrors As New ABAPExceptions

        clonedErrors.ConnectionProps = _connectionProps

        Dim clonedErrorObject As ABAPException
        For Each errorObject In _abapExceptions

            clonedErrorObject = clonedErrors.Add(errorObject.Name)
            clonedErrorObject.Text = errorObject.Text
            clonedErrorObject = Nothing

        Next

        Return clonedErrors
    End Function

End Class

''' <summary>
''' Exposes the attributes of an RFC connection. Some properties return the fields cached by
''' CacheRfcAttributes; OwnType, PartnerType, PasswordState, RfcDestination, RfcRole and TraceOn
''' read the structure directly and decode it each time they are called.
''' </summary>
Public Class Attributes

#Region "Enums"


    Public Enum RfcRoleEnum
        RfcClient
        RfcServer
    End Enum

    Public Enum RfcTypeEnum
        RfcR2
        RfcR3
        RfcExt
        RfcRegExt
    End Enum

    Public Enum PasswordStateEnum
        PasswordStateUnknown
        PasswordStateOK
        PasswordStateMustChange
        PasswordStateNoChange
    End Enum

#End Region

#Region "Private members"
    ''' <summary>
    ''' Filled in place by Win32.RfcGetAttributes in Refresh, or replaced by a default instance in
    ''' Clear; each change must be followed by CacheRfcAttributes.
    ''' </summary>
    Private _rfcAttributes As Win32.RFC_ATTRIBUTES
    ''' <summary>
    ''' Written only by the OwnCodePage setter and read back through AssignedOwnCodePage. It is kept
    ''' apart from _ownCodePage, so assigning a code page does not change what OwnCodePage returns.
    ''' </summary>
    Private _assignedOwnCodePage As String = ""


    ''' <summary>
    ''' Each cached field starts as an empty string, so the properties return "" rather than Nothing
    ''' before the first Refresh or Clear.
    ''' </summary>
    Private _ownHostName As String = ""
    Private _partnerHostName As String = ""
    Private _R3SystemNumber As String = ""
    Private _R3SystemName As String = ""
    Private _client As String = ""
    Private _user As String = ""
    Private _language As String = ""
    Private _ISOLanguage As String = ""
    Private _ownCodePage As String = ""
    Private _partnerCodePage As String = ""
    Private _ownRelease As String = ""
    Private _partnerSystemRelease As String = ""
    Private _partnerKernelRelease As String = ""
    Private _CPICConversationID As String = ""
    Private _ownCodePagePCS As String = ""
    Private _partnerCharSize As String = ""
    Private _realPartnerCodePage As String = ""
    Private _programName As String = ""
#End Region

#Region "Private methods"
    ''' <summary>
    ''' Copies the structure fields into the cached strings one by one. PartnerRel is the only field
    ''' trimmed; every other value is kept exactly as the structure holds it.
    ''' </summary>
    Private Sub CacheRfcAttributes()
        With _rfcAttributes
            _ownHostName = .OwnHost
            _partnerHostName = .PartnerHost
            _R3SystemNumber = .SystNr
            _R3SystemName = .SysID
            _client = .Client
            _user = .User
            _language = .Language
            _ISOLanguage = .ISOLanguage
            _ownCodePage = .OwnCodePage
            _partnerCodePage = .PartnerCodePage
            _ownRelease = .OwnRel
            _partnerSystemRelease = .PartnerRel.Trim
            _partnerKernelRelease = .KernelRel
            _CPICConversationID = .CPICConvID
            _ownCodePagePCS = .OwnCodePagePCS
            _partnerCharSize = .PCS
            _realPartnerCodePage = .RealPartnerCodePage
            _programName = .ProgName
        End With
    End Sub
#End Region

#Region "Public properties"

    Public ReadOnly Property Client() As String
        Get
            Return _client
        End Get
    End Property

    Public ReadOnly Property CPICConversationID() As String
        Get
            Return _CPICConversationID
        End Get
    End Property

    Public ReadOnly Property ISOLanguage() As String
        Get
            Return _ISOLanguage
        End Get
    End Property

    Public ReadOnly Property Language() As String
        Get
            Return _language
        End Get
    End Property


    ''' <summary>
    ''' Derives bytes per character from the cached code page string. For example, "4102" gives 2
    ''' and "4105" gives 4, while any other value, including the empty string before Refresh, falls
    ''' through to 1.
    ''' </summary>
    Public ReadOnly Property OwnCharSize() As Integer
        Get
            Select Case OwnCodePage
                Case "4100", "4101", "4102", "4103"
                    Return 2
                Case "4104", "4105"
                    Return 4
            End Select
            Return 1
        End Get
    End Property

    ''' <summary>
    ''' The getter returns the code page from the last refresh, while the setter only records the
    ''' value in _assignedOwnCodePage. For example, assigning "4103" and reading the property back
    ''' still gives the refreshed value.
    ''' </summary>
    Public Property OwnCodePage() As String
        Get
            Return _ownCodePage
        End Get
        Set(ByVal newCodePage As String)
            _assignedOwnCodePage = newCodePage
        End Set
    End Property

    Public ReadOnly Property OwnCodePagePCS() As String
        Get
            Return _ownCodePagePCS
        End Get
    End Property

    Public ReadOnly Property OwnHostName() As String
        Get
            Return _ownHostName
        End Get
    End Property

    Public ReadOnly Property OwnRelease() As String
        Get
            Return _ownRelease
        End Get
    End Property

    ''' <summary>
    ''' Decoded on every read through GetRfcType from the structure's single-character code, not
    ''' from a cached field.
    ''' </summary>
    Public ReadOnly Property OwnType() As RfcTypeEnum
        Get
            Return GetRfcType(_rfcAttributes.OwnType)
        End Get
    End Property

    ''' <summary>
    ''' Returned as the raw string from the structure rather than as a number, unlike OwnCharSize,
    ''' which is computed.
    ''' </summary>
    Public ReadOnly Property PartnerCharSize() As String
        Get
            Return _partnerCharSize
        End Get
    End Property

    Public ReadOnly Property PartnerCodePage() As String
        Get
            Return _partnerCodePage
        End Get
    End Property

    Public ReadOnly Property PartnerHostName() As String
        Get
            Return _partnerHostName
        End Get
    End Property

    Public ReadOnly Property PartnerKernelRelease() As String
        Get
            Return _partnerKernelRelease
        End Get
    End Property

    Public ReadOnly Property PartnerSystemRelease() As String
        Get
            Return _partnerSystemRelease
        End Get
    End Property

    Public ReadOnly Property PartnerType() As RfcTypeEnum
        Get
            Return GetRfcType(_rfcAttributes.PartnerType)
        End Get
    End Property

    ''' <summary>
    ''' Decodes the single-character state code; for example "M" gives PasswordStateMustChange. A
    ''' blank and any unrecognised code both give PasswordStateUnknown, so the two cannot be told
    ''' apart.
    ''' </summary>
    Public ReadOnly Property PasswordState() As PasswordStateEnum
        Get
            Select Case _rfcAttributes.PasswordState
                Case " "
                    Return PasswordStateEnum.PasswordStateUnknown
                Case "O"
                    Return PasswordStateEnum.PasswordStateOK
                Case "M"
                    Return PasswordStateEnum.PasswordStateMustChange
                Case "N"
                    Return PasswordStateEnum.PasswordStateNoChange
                Case Else
                    Return PasswordStateEnum.PasswordStateUnknown
            End Select
        End Get
    End Property

    Public ReadOnly Property ProgramName() As String
        Get
            Return _programName
        End Get
    End Property


    Public ReadOnly Property R3SystemName() As String
        Get
            Return _R3SystemName
        End Get
    End Property

    Public ReadOnly Property R3SystemNumber() As String
        Get
            Return _R3SystemNumber
        End Get
    End Property

    Public ReadOnly Property RealPartnerCodePage() As String
        Get
            Return _realPartnerCodePage
        End Get
    End Property

    ''' <summary>
    ''' Read straight from the structure on each call rather than from a cached field.
    ''' </summary>
    Public ReadOnly Property RfcDestination() As String
        Get
            Return _rfcAttributes.Dest
        End Get
    End Property

    ''' <summary>
    ''' Only "S" yields RfcServer; "C", a blank and any other code all report RfcClient.
    ''' </summary>
    Public ReadOnly Property RfcRole() As RfcRoleEnum
        Get
            Select Case _rfcAttributes.RfcRole
                Case "C"
                    Return RfcRoleEnum.RfcClient
                Case "S"
                    Return RfcRoleEnum.RfcServer
                Case Else
                    Return RfcRoleEnum.RfcClient
            End Select
        End Get
    End Property

    ''' <summary>
    ''' True only when the structure's Trace field equals "X"; any other content, including a blank,
    ''' reads as off.
    ''' </summary>
    Public ReadOnly Property TraceOn() As Boolean
        Get
            Return (_rfcAttributes.Trace = "X")
        End Get
    End Property

    Public ReadOnly Property User() As String
        Get
            Return _user
        End Get
    End Property

#End Region

#Region "Friend properties"

    ''' <summary>
    ''' Lets other code in this assembly see the code page assigned through the OwnCodePage setter,
    ''' which the public getter does not return.
    ''' </summary>
    Friend ReadOnly Property AssignedOwnCodePage() As String
        Get
            Return _assignedOwnCodePage
        End Get
    End Property

#End Region

#Region "Friend methods"

    Friend Sub New()
    End Sub

    ''' <summary>
    ''' Replaces the structure with a fresh default instance and re-caches it, so the cached fields
    ''' take whatever values that default structure holds.
    ''' </summary>
    Friend Sub Clear()
        _rfcAttributes = New Win32.RFC_ATTRIBUTES
        CacheRfcAttributes()
    End Sub

    ''' <summary>
    ''' A zero handle raises error 100 before the native call, so the structure and cached fields
    ''' keep their previous values. Otherwise the native call fills the structure by reference and
    ''' the cache is rebuilt from it.
    ''' </summary>
    Friend Sub Refresh(ByVal handle As Integer)

        If handle = 0 Then
            Err.Raise(100, "Refresh", "Invalid handle")
        End If

        Win32.RfcGetAttributes(handle, _rfcAttributes)
        CacheRfcAttributes()

    End Sub

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Maps "2", "3", "E" and "R" to the four enum values. Any other code also returns RfcR2, so an
    ''' unknown code cannot be told apart from "2".
    ''' </summary>
    Private Function GetRfcType(ByVal rfcType As String) As RfcTypeEnum

        Select Case rfcType
            Case "2"
                Return RfcTypeEnum.RfcR2
            Case "3"
                Return RfcTypeEnum.RfcR3
            Case "E"
                Return RfcTypeEnum.RfcExt
            Case "R"
                Return RfcTypeEnum.RfcRegExt
            Case Else
                Return RfcTypeEnum.RfcR2
        End Select

    End Function

    ''' <summary>
    ''' Decodes the bytes before the first zero byte with Encoding.Default. For example, bytes 65,
    ''' 66, 0, 67 give IndexOf 2 and the string "AB". When no zero byte is present, IndexOf returns
    ''' -1, indexNull becomes 0 and the result is an empty string.
    ''' </summary>
    Private Function CStrToVBStr(ByVal asciiString As Byte()) As String
        Dim indexNull As Integer

        indexNull = Array.IndexOf(asciiString, CByte(0))
        If indexNull < 0 Then indexNull = 0

        Return Encoding.Default.GetString(asciiString, 0, indexNull)
    End Function


#End Region

End Class


''' <summary>
''' Handles packed-decimal (TYPP, "P") fields as Decimal values. Writing formats the Decimal as an
''' invariant-culture string and hands it to Win32.RfcConvertCharToBcd; reading has
''' Win32.RfcConvertBcdToChar fill a character buffer and parses that buffer back to Decimal.
''' </summary>
Friend Class BCDDataType : Implements IDataType

#Region "Private Members"
    Private _connectionProps As ConnectionProperties
#End Region

    ''' <summary>
    ''' Leaves the offset unchanged.
    ''' </summary>
    Private Sub Implements_AdjustOffset(ByRef offset As Integer) Implements IDataType.AdjustOffset

    End Sub

    ''' <summary>
    ''' Convert.ToDecimal turns Nothing into zero, parses strings with the current culture and
    ''' throws for values it cannot convert.
    ''' </summary>
    Private Function Implements_AssignValue(ByVal value As Object) As Object Implements IDataType.AssignValue

        Return Convert.ToDecimal(value)

    End Function


    Private Property Implements_ConnectionProps() As ConnectionProperties Implements IDataType.ConnectionProps
        Get
            Return _connectionProps
        End Get
        Set(ByVal Value As ConnectionProperties)
            _connectionProps = Value
        End Set
    End Property

    ''' <summary>
    ''' Passes zero for both length and decimals, so the native converter is given a zero-length
    ''' output buffer.
    ''' </summary>
    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object) Implements IDataType.CopyMemory

        CopyMemory(dest, value, 0, 0)

    End Sub


    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer) Implements IDataType.CopyMemory

        CopyMemory(dest, value, length, 0)

    End Sub

    ''' <summary>
    ''' Both branches convert with CDec, so any value CDec accepts is written and any other value
    ''' throws before the native call. The native return code is then checked: 0 means success, 2
    ''' raises OverflowException because the output buffer length is too small, and anything else
    ''' raises ApplicationException with the code.
    ''' </summary>
    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer, ByVal decimals As Integer) Implements IDataType.CopyMemory

        Dim decValue    As Decimal
        Dim decimalDec  As Integer
        Dim strDecValue As String
        Dim rc          As Integer

        If TypeOf value Is Decimal Then

            decValue = CDec(value)

        Else

            decValue = CDec(value)

        End If

        ' Invariant formatting keeps "." as the decimal separator whatever the thread culture.
        ' Decimal keeps its scale, so -1234.50D becomes the eight-character string "-1234.50", and
        ' that length is passed to the converter.
        strDecValue = decValue.ToString(CultureInfo.InvariantCulture)

        decimalDec = decimals

        rc = Win32.RfcConvertCharToBcd(strDecValue, strDecValue.Length, decimalDec, dest, length)

        Select Case rc
            Case 0
                ' All went well
            Case 2
                Throw New OverflowException("Call to RfcConvertCharToBcd failed because the output buffer length " & _
                                        length.ToString & " is too small for value " & strDecValue)
            Case Else
                Throw New ApplicationException("Call to RfcConvertCharToBcdn failed with return code: " & rc.ToString)
        End Select

    End Sub

    ''' <summary>
    ''' The toUpper flag has no meaning for numbers and is ignored.
    ''' </summary>
    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer, ByVal decimals As Integer, ByVal toUpper As Boolean) Implements IDataType.CopyMemory
        CopyMemory(dest, value, length, decimals)
    End Sub


    Private ReadOnly Property Implements_DataType() As RfcDataTypeEnum Implements IDataType.DataType
        Get
            Return RfcDataTypeEnum.TYPP
        End Get
    End Property

    Private ReadOnly Property Implements_EXIDChar() As String Implements IDataType.EXIDChar
        Get
            Return "P"
        End Get
    End Property


    Private Function GetInitialValue() As Object Implements IDataType.GetInitialValue

        Return GetInitialValue(0)

    End Function

    ''' <summary>
    ''' Always Decimal.Zero, whatever length is asked for.
    ''' </summary>
    Private Function GetInitialValue(ByVal length As Integer) As Object Implements IDataType.GetInitialValue

        Return Decimal.Zero

    End Function

    Private Function GetInternalLength() As Integer Implements IDataType.GetInternalLength

        Return GetInternalLength(0, 0)

    End Function

    Private Function GetInternalLength(ByVal length As Integer) As Integer Implements IDataType.GetInternalLength

        Return GetInternalLength(length, 0)

    End Function


    ''' <summary>
    ''' Returns the length unchanged and never writes charSize, so the packed-decimal byte count
    ''' does not depend on the code page.
    ''' </summary>
    Private Function GetInternalLength(ByVal length As Integer, ByRef charSize As Short) As Integer Implements IDataType.GetInternalLength

        Return length

    End Function

    Private Function GetLength(ByVal internalLength As Integer) As Integer Implements IDataType.GetLength

        Return GetLength(internalLength, 0)

    End Function

    Private Function GetLength(ByVal internalLength As Integer, ByRef charSize As Short) As Integer Implements IDataType.GetLength

        Return internalLength

    End Function

    ''' <summary>
    ''' Uses length 0, so the buffer size computed in the full overload is ((0 - 1) * 2 + 2) * 2 =
    ''' 0.
    ''' </summary>
    Private Function GetValue(ByVal sourcePtr As IntPtr) As Object Implements IDataType.GetValue

        Return GetValue(sourcePtr, 0, 0, RfcDataTypeEnum.TYPC)

    End Function

    Private Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Integer) As Object Implements IDataType.GetValue

        Return GetValue(sourcePtr, length, 0, RfcDataTypeEnum.TYPC)

    End Function

    Private Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Integer, ByVal decimals As Integer) As Object Implements IDataType.GetValue

        Return GetValue(sourcePtr, length, decimals, RfcDataTypeEnum.TYPC)

    End Function

    ''' <summary>
    ''' Sizes a character buffer from the packed length and pre-fills it with that many null
    ''' characters for the native call to write into. For example, length 8 gives ((8 - 1) * 2 + 2)
    ''' * 2 = 32 characters. Any nonzero return code throws. The text is parsed with the invariant
    ''' culture to match the write side. convertToDataType is not used.
    ''' </summary>
    Private Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Integer, ByVal decimals As Integer, ByVal convertToDataType As RfcDataTypeEnum) As Object Implements IDataType.GetValue

        Dim rc          As Integer
        Dim sbCharData  As StringBuilder
        Dim charBuffer  As String
        Dim resultSize  As Integer

        resultSize = ((length - 1) * 2 + 2) * 2

        sbCharData = New StringBuilder(String.Empty, resultSize)
        sbCharData.Append(ChrW(0), resultSize)

        rc = Win32.RfcConvertBcdToChar(sourcePtr, length, decimals, sbCharData, resultSize)
        If rc <> 0 Then Throw New ApplicationException("Call to RfcConvertBcdToChar failed with return code: " & rc.ToString)

        charBuffer = sbCharData.ToString

        Return Convert.ToDecimal(charBuffer, CultureInfo.InvariantCulture)

    End Function

    Private ReadOnly Property Implements_StringValue() As String Implements IDataType.StringValue
        Get
            Return "TYPP"
        End Get
    End Property


End Class


''' <summary>
''' Handles raw-byte (TYPX, "X") fields as Byte arrays. Values are copied to and from native memory
''' with Marshal.Copy, and the field length decides how many bytes are written or read.
''' </summary>
Friend Class ByteDataType : Implements IDataType

#Region "Private Members"
    Private _connectionProps As ConnectionProperties
#End Region

    Private Sub Implements_AdjustOffset(ByRef offset As Integer) Implements IDataType.AdjustOffset

    End Sub

    ''' <summary>
    ''' A string is read as hex digits after skipping its first character, and each pair becomes one
    ''' byte. For example, a five-character string ending in "0AFF" gives ReDim (5 - 2) \ 2 = 1, so
    ''' two bytes, 10 and 255. A string of one character or fewer returns Nothing. A non-string
    ''' value is returned as given.
    ''' </summary>
    Private Function Implements_AssignValue(ByVal value As Object) As Object Implements IDataType.AssignValue

        Dim byteArray As Byte() = Nothing
        Dim i As Integer
        Dim strValue As String

        If TypeOf value Is String Then
            strValue = value.ToString
            If strValue.Length > 1 Then
                ReDim byteArray((strValue.Length - 2) \ 2)
                For i = byteArray.GetLowerBound(0) To byteArray.GetUpperBound(0)
                    byteArray(i) = CByte("&H" & strValue.Substring(i * 2 + 1, 2))
                Next
            End If

            Return byteArray
        Else
            Return value
        End If

    End Function

    Private Property Implements_ConnectionProps() As ConnectionProperties Implements IDataType.ConnectionProps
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

    ''' <summary>
    ''' Only a Byte array is accepted; any other type, including Nothing, throws "Wrong type". A
    ''' short array is zero-padded by ReDim Preserve to exactly length bytes. For example, 3 bytes
    ''' with length 5 writes 5 bytes ending in two zeros, while 6 bytes with length 4 writes only
    ''' the first 4. ReDim Preserve builds a new local array, so the caller's array is not resized.
    ''' </summary>
    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer, ByVal decimals As Integer) Implements IDataType.CopyMemory

        Dim byteArray As Byte()
        If TypeOf value Is Byte() Then
            byteArray = CType(value, Byte())
        Else
            Throw New ApplicationException("Wrong type")
        End If

        If byteArray.GetUpperBound(0) < length - 1 Then
            ReDim Preserve byteArray(length - 1)
        End If
        Marshal.Copy(byteArray, 0, dest, Math.Min(byteArray.Length, length))

    End Sub

    ''' <summary>
    ''' The upper-case flag is ignored; bytes are copied unchanged.
    ''' </summary>
    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer, ByVal decimals As Integer, ByVal yoUpper As Boolean) Implements IDataType.CopyMemory
        CopyMemory(dest, value, length, decimals)
    End Sub


    Private ReadOnly Property Implements_DataType() As RfcDataTypeEnum Implements IDataType.DataType
        Get
            Return RfcDataTypeEnum.TYPX
        End Get
    End Property

    Private ReadOnly Property Implements_EXIDChar() As String Implements IDataType.EXIDChar
        Get
            Return "X"
        End Get
    End Property


    Private Function GetInitialValue() As Object Implements IDataType.GetInitialValue

        Return GetInitialValue(0)

    End Function

    ''' <summary>
    ''' Returns a zero-filled array of length bytes. A length of 0 or less returns Nothing, which is
    ''' what the parameterless overload always gets.
    ''' </summary>
    Private Function GetInitialValue(ByVal length As Integer) As Object Implements IDataType.GetInitialValue

        Dim result As Byte() = Nothing

        If length > 0 Then
            ReDim result(length - 1)
        End If

        Return result

    End Function

    Private Function GetInternalLength() As Integer Implements IDataType.GetInternalLength

        Return GetInternalLength(0, 0)

    End Function

    Private Function GetInternalLength(ByVal length As Integer) As Integer Implements IDataType.GetInternalLength

        Return GetInternalLength(length, 0)

    End Function


    ''' <summary>
    ''' Returns the length unchanged and never writes charSize, so one byte is counted per position.
    ''' </summary>
    Private Function GetInternalLength(ByVal length As Integer, ByRef charSize As Short) As Integer Implements IDataType.GetInternalLength

        Return length

    End Function

    Private Function GetLength(ByVal internalLength As Integer) As Integer Implements IDataType.GetLength

        Return GetLength(internalLength, 0)

    End Function

    Private Function GetLength(ByVal internalLength As Integer, ByRef charSize As Short) As Integer Implements IDataType.GetLength

        Return internalLength

    End Function


    ''' <summary>
    ''' Uses length 0, so this overload and the one-argument GetValue overload always return
    ''' Nothing.
    ''' </summary>
    Private Function GetValue(ByVal sourcePtr As IntPtr) As Object Implements IDataType.GetValue

        Return GetValue(sourcePtr, 0, 0, RfcDataTypeEnum.TYPC)

    End Function

    Private Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Integer) As Object Implements IDataType.GetValue

        Return GetValue(sourcePtr, length, 0, RfcDataTypeEnum.TYPC)

    End Function

    Private Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Integer, ByVal decimals As Integer) As Object Implements IDataType.GetValue

        Return GetValue(sourcePtr, length, decimals, RfcDataTypeEnum.TYPC)

    End Function

    ''' <summary>
    ''' Copies exactly length bytes from native memory into a new array; a length of 0 or less
    ''' returns Nothing. decimals and convertToDataType are not used.
    ''' </summary>
    Private Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Integer, ByVal decimals As Integer, ByVal convertToDataType As RfcDataTypeEnum) As Object Implements IDataType.GetValue
        Dim result As Byte()
        result = Nothing

        If length > 0 Then
            ReDim result(length - 1)
            Marshal.Copy(sourcePtr, result, 0, Math.Min(result.Length, length))
        End If

        Return result

    End Function

    Private ReadOnly Property Implements_StringValue() As String Implements IDataType.StringValue
        Get
            Return "TYPX"
        End Get
    End Property

End Class
