' Captures and reports errors from the native RFC library in two forms. RFCError is a mutable
' record that LastError fills from the caller's arguments and then, unless told to skip, from the
' library's last-error call. Raise turns that record into an ApplicationException that shows the
' group by name. RFCException carries the same group, key, message, operation and return code as
' read-only properties, either passed in directly or read from the last-error call in its
' constructor. Byte-array messages become strings through Win32.Clean, using the connection's
' attributes and code page dictionary.
Option Strict Off
Imports System.Runtime.Serialization

Public Class RFCError

#Region "Instance Variables"

    ''' <summary>
    ''' Maps "Key" plus a group's integer value to its display name; filled once per instance in the
    ''' constructor.
    ''' </summary>
    Private _errorGroupTexts As Hashtable = New Hashtable
    Private _exception As String
    Private _group As RfcErrorGroupEnum
    Private _key As String
    Private _message As String
    Private _operation As String
    Private _rcError As RfcRcEnum
    ''' <summary>
    ''' Passed to Win32.Clean, together with the code page dictionary, whenever LastError converts a
    ''' byte message.
    ''' </summary>
    Private _attributes As Attributes
    Private _codePageDictionary As Hashtable

#End Region

#Region "Default Constructor"
    Public Sub New()

        ' Add known named error groups
        _errorGroupTexts.Add("Key" & 101, "RFC_ERROR_PROGRAM")
        _errorGroupTexts.Add("Key" & 102, "RFC_ERROR_COMMUNICATION")
        _errorGroupTexts.Add("Key" & 103, "RFC_ERROR_LOGON_FAILURE")
        _errorGroupTexts.Add("Key" & 104, "RFC_ERROR_SYSTEM_FAILURE")
        _errorGroupTexts.Add("Key" & 105, "RFC_ERROR_APPLICATION_EXCEPTION")
        _errorGroupTexts.Add("Key" & 106, "RFC_ERROR_RESOURCE")
        _errorGroupTexts.Add("Key" & 107, "RFC_ERROR_PROTOCOL")
        _errorGroupTexts.Add("Key" & 108, "RFC_ERROR_INTERNAL")
        _errorGroupTexts.Add("Key" & 109, "RFC_ERROR_CANCELLED")
        _errorGroupTexts.Add("Key" & 110, "RFC_ERROR_BUSY")

    End Sub
#End Region

#Region "Properties"

    Public Property Exception() As String
        Get
            Return _exception
        End Get
        Set(ByVal Value As String)
            _exception = Value
        End Set
    End Property

    Public Property Group() As RfcErrorGroupEnum
        Get
            Return _group
        End Get
        Set(ByVal Value As RfcErrorGroupEnum)
            _group = Value
        End Set
    End Property

    Public Property Key() As String
        Get
            Return _key
        End Get
        Set(ByVal Value As String)
            _key = Value
        End Set
    End Property
    Public Property Message() As String
        Get
            Return _message
        End Get
        Set(ByVal Value As String)
            _message = Value
        End Set
    End Property
    Public Property Operation() As String
        Get
            Return _operation
        End Get
        Set(ByVal Value As String)
            _operation = Value
        End Set
    End Property
    Public Property RcError() As RfcRcEnum
        Get
            Return _rcError
        End Get
        Set(ByVal Value As RfcRcEnum)
            _rcError = Value
        End Set
    End Property
    Friend Property Attributes() As Attributes
        Get
            Return _attributes
        End Get
        Set(ByVal Value As Attributes)
            _attributes = Value
        End Set
    End Property
    Friend Property CodePageDictionary() As Hashtable
        Get
            Return _codePageDictionary
        End Get
        Set(ByVal Value As Hashtable)
            _codePageDictionary = Value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Resets everything except Exception, Attributes and the code page dictionary, so the
    ''' conversion settings survive across errors.
    ''' </summary>
    Friend Sub Clear()

        Key = ""
        Group = 0
        Message = ""
        Operation = ""
        RcError = RfcRcEnum.RFC_OK

    End Sub

    ''' <summary>
    ''' The shorter overloads fill in defaults: the last-error call is made, group is 0, key and
    ''' message are Nothing and the return code is RFC_OK.
    ''' </summary>
    Friend Sub LastError(ByRef operation As String)

        LastError(operation, False, 0, Nothing, Nothing, RfcRcEnum.RFC_OK)

    End Sub

    Friend Sub LastError(ByRef operation As String, ByRef rcError As RfcRcEnum)

        LastError(operation, False, 0, Nothing, Nothing, rcError)

    End Sub

    Friend Sub LastError(ByRef operation As String, ByRef skipLastErrorCall As Boolean)

        LastError(operation, skipLastErrorCall, 0, Nothing, Nothing, RfcRcEnum.RFC_OK)

    End Sub

    Friend Sub LastError(ByRef operation As String, ByRef skipLastErrorCall As Boolean, _
    ByRef group As RfcErrorGroupEnum)

        LastError(operation, skipLastErrorCall, group, Nothing, Nothing, RfcRcEnum.RFC_OK)

    End Sub

    Friend Sub LastError(ByRef operation As String, ByRef skipLastErrorCall As Boolean, _
    ByRef group As RfcErrorGroupEnum, ByRef key As String)

        LastError(operation, skipLastErrorCall, group, key, Nothing, RfcRcEnum.RFC_OK)

    End Sub

    Friend Sub LastError(ByRef operation As String, ByRef skipLastErrorCall As Boolean, _
    ByRef group As RfcErrorGroupEnum, ByRef key As String, ByRef message() As Byte)

        LastError(operation, skipLastErrorCall, group, key, message, RfcRcEnum.RFC_OK)

    End Sub


    ''' <summary>
    ''' Arguments are applied first, and the library's last error, when fetched, overwrites group,
    ''' key and message; for example, a caller key "K1" is replaced by whatever key RfcLastErrorEx
    ''' reports.
    ''' </summary>
    Friend Sub LastError(ByVal operation As String, ByVal skipLastErrorCall As Boolean, _
    ByVal group As RfcErrorGroupEnum, ByVal key As String, ByVal message() As Byte, _
    ByVal rcError As RfcRcEnum)

        Dim returnCode As RfcRcEnum

        Dim rfcErrorInfoEx As Win32.RFC_ERROR_INFO_EX

        Try

            ' Starts from cleared fields so nothing from an earlier error survives into this one.
            Clear()

            Me.Group = group
            ' A Nothing key or message leaves the cleared empty string in place.
            If (Not key Is Nothing) Then Me.Key = key

            If (Not message Is Nothing) Then
                Me.Message = Win32.Clean(message, _attributes, _codePageDictionary)
            End If

            Me.Operation = operation
            Me.RcError = rcError

            If (Not skipLastErrorCall) Then
                returnCode = Win32.RfcLastErrorEx(rfcErrorInfoEx)
                If (returnCode = RfcRcEnum.RFC_OK) Then
                    Me.Group = rfcErrorInfoEx.Group
                    Me.Key = rfcErrorInfoEx.Key
                    Me.Message = Win32.Clean(rfcErrorInfoEx.Message, _attributes, _codePageDictionary)
                Else
                    ' If the last-error call itself fails, the record describes that failure
                    ' instead and keeps the group set from the arguments.
                    Me.Message = "Unable to get LastError"
                    Me.Operation = "RfcLastErrorEx"
                    Me.RcError = returnCode
                End If
            End If

        Catch ex As Exception
            ' Failures while collecting error details are written to the trace and swallowed, so
            ' the record may be only partly filled.
            QUALERA.Diagnostics.Trace.Write(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Always throws; each field goes on its own line of the message, with the group shown by name.
    ''' </summary>
    Friend Sub Raise(ByRef sMethod As String)
        Dim sGroup As String = GetGroupText(Me.Group)

        Throw New ApplicationException( _
            vbCrLf & "RFC_ERROR_INFO - Operation: " & Me.Operation _
            & vbCrLf & "EXCEPTION: " & Me.Exception _
            & vbCrLf & "MESSAGE: " & Me.Message _
            & vbCrLf & "KEY: " & Me.Key _
            & vbCrLf & "GROUP: " & sGroup _
            & vbCrLf & "Method: " & sMethod)
    End Sub

    Private Function GetGroupText(ByRef errorGroupID As RfcErrorGroupEnum) As String

        ' A group with no entry yields Nothing from the Hashtable, whose length is 0, so it falls
        ' back to the unknown text; for example, value 103 gives "RFC_ERROR_LOGON_FAILURE" and 0
        ' gives "Unknown RFC Error".
        Dim name As String = CStr(_errorGroupTexts("Key" & CInt(errorGroupID)))
        If Len(name) < 1 Then
            name = "Unknown RFC Error"
        End If

        GetGroupText = name

    End Function
#End Region
End Class

Public Class RFCException
    Inherits ApplicationException

#Region "Instance Variables"

    Private _group As RfcErrorGroupEnum = 0
    Private _key As String = ""
    Private _message As String = ""
    Private _operation As String = ""
    Private _returnCode As RfcRcEnum = RfcRcEnum.RFC_OK

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Message is overridden to return _message, so the text is stored here as well as in the base
    ''' class.
    ''' </summary>
    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
        _message = message
    End Sub

    ''' <summary>
    ''' Restores only the base exception state; the private fields keep their initial values.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' The base class gets no message here; the overridden Message property returns the one stored
    ''' in _message.
    ''' </summary>
    Public Sub New(ByVal operation As String, ByVal returnCode As Integer, ByVal group As Integer, _
    ByVal key As String, ByVal message As String)

        _operation = operation
        _returnCode = CType(returnCode, RfcRcEnum)
        _group = CType(group, RfcErrorGroupEnum)
        _key = key
        _message = message

    End Sub

    ''' <summary>
    ''' The message arrives as raw bytes and is converted using the connection's attributes and code
    ''' page table.
    ''' </summary>
    Friend Sub New(ByVal operation As String, ByVal returnCode As Integer, ByVal group As Integer, _
    ByVal key As String, ByVal message() As Byte, ByVal attributes As Attributes, _
    ByVal codepageDictionary As Hashtable)

        _operation = operation
        _returnCode = CType(returnCode, RfcRcEnum)
        _group = CType(group, RfcErrorGroupEnum)
        _key = key
        _message = Win32.Clean(message, attributes, codepageDictionary)

    End Sub

    ''' <summary>
    ''' Reads the remaining details from the library's last error; the group starts as
    ''' RfcErrorInternal and keeps that value only if the last-error call fails, in which case the
    ''' exception describes that failure instead.
    ''' </summary>
    Friend Sub New(ByVal operation As String, ByVal returnCode As Integer, ByVal attributes As Attributes, _
    ByVal codepageDictionary As Hashtable)

        Dim lastErrorCode As RfcRcEnum
        Dim rfcErrorInfoEx As Win32.RFC_ERROR_INFO_EX

        _operation = operation
        _returnCode = CType(returnCode, RfcRcEnum)
        _group = RfcErrorGroupEnum.RfcErrorInternal
        _key = ""
        _message = ""

        lastErrorCode = Win32.RfcLastErrorEx(rfcErrorInfoEx)
        If lastErrorCode = RfcRcEnum.RFC_OK Then
            _group = rfcErrorInfoEx.Group
            _key = rfcErrorInfoEx.Key
            _message = Win32.Clean(rfcErrorInfoEx.Message, attributes, codepageDictionary)
        Else
            _message = "Unable to get LastError"
            _operation = "RfcLastErrorEx"
            _returnCode = lastErrorCode
        End If

    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property Group() As RfcErrorGroupEnum
        Get
            Return _group
        End Get
    End Property

    Public ReadOnly Property Key() As String
        Get
            Return _key
        End Get
    End Property

    Public Overrides ReadOnly Property Message() As String
        Get
            Return _message
        End Get
    End Property

    Public ReadOnly Property Operation() As String
        Get
            Return _operation
        End Get
    End Property

    Public ReadOnly Property ReturnCode() As RfcRcEnum
        Get
            Return _returnCode
        End Get
    End Property

#End Region

End Class
