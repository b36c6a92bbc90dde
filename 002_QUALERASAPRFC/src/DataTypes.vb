' Builds one handler per RFC data type and indexes it twice: by the string form of its
' RfcDataTypeEnum value and by its EXID character. Callers look a handler up, then use it to work
' out buffer sizes, write .NET values into unmanaged memory and read them back. Handlers need
' connection properties, set once through DataTypes.ConnectionProps, because code page and
' character size come from there. The date handler maps between DateTime values and
' eight-character yyyyMMdd text, while the embedded-structure handler reports a fixed 8192-byte
' size and returns Nothing from most members.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Friend Class DataTypes
    Implements System.Collections.IEnumerable
    ''' <summary>
    ''' Keyed by the string form of each handler's DataType, or by Count+1 when that key is already
    ''' taken; also the source for Count, enumeration and ConnectionProps propagation.
    ''' </summary>
    Private _dataTypes As New Collection()
    ''' <summary>
    ''' Keyed by EXIDChar; Hashtable.Add throws on a repeated key, so every registered handler needs
    ''' a distinct EXID character.
    ''' </summary>
    Private _exidChars As New System.Collections.Hashtable()
    Private _connectionProps As ConnectionProperties
    ''' <summary>
    ''' Held outside both tables, so enumeration and the Item lookups never return it; reached only
    ''' through CharDataTypeWithoutRTrim.
    ''' </summary>
    Private _charDataTypeWithoutRTrim As CharDataType

    Public Sub New()
        Me.Add(New CharDataType())
        Me.Add(New IntDataType())
        Me.Add(New FloatDataType())
        Me.Add(New DateDataType())
        Me.Add(New TimeDataType())
        ' The two StructDataType instances get different EXID characters ("" and "u") so that both
        ' fit in _exidChars.
        Dim structDataType As New StructDataType()
        structDataType.EXIDChar = ""
        Me.Add(structDataType)
        Me.Add(New BCDDataType())
        Me.Add(New NumDataType())
        Me.Add(New Int1DataType())
        Me.Add(New Int2DataType())
        Me.Add(New ByteDataType())
        Me.Add(New XmlDataType())
        structDataType = New StructDataType()
        structDataType.EXIDChar = "u"
        Me.Add(structDataType)
        Me.Add(New EmbeddedStructDataType())
        ' A second CharDataType with AutoRTrimValue turned off, for callers that must keep
        ' trailing blanks.
        Me._charDataTypeWithoutRTrim = New CharDataType()
        Me._charDataTypeWithoutRTrim.AutoRTrimValue = False
    End Sub

    Default Public ReadOnly Property Item(ByVal dataType As RfcDataTypeEnum) As IDataType
        Get
            Return CType(Me._dataTypes.Item(CStr(dataType)), IDataType)
        End Get
    End Property

    ''' <summary>
    ''' Hashtable indexing returns Nothing for an unknown EXID character rather than throwing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As String) As IDataType
        Get
            Return CType(Me._exidChars.Item(index), IDataType)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return Me._dataTypes.Count
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return Me._dataTypes.GetEnumerator()
    End Function

    Friend Property ConnectionProps() As ConnectionProperties
        Get
            Return Me._connectionProps
        End Get
        Set(ByVal Value As ConnectionProperties)
            ' The stored handlers read code page and character size from these properties, so this
            ' setter has to run before any sizing, copy or read call.
            Me._connectionProps = Value
            For Each dataType As IDataType In Me._dataTypes.Values
                dataType.ConnectionProps = Me._connectionProps
            Next dataType
            ' Assigned through an IDataType variable so the interface member is reached even when
            ' a handler implements it privately, as DateDataType does.
            Dim tmp As IDataType = Me._charDataTypeWithoutRTrim
            tmp.ConnectionProps = Me._connectionProps
        End Set
    End Property

    Friend ReadOnly Property CharDataTypeWithoutRTrim() As CharDataType
        Get
            Return Me._charDataTypeWithoutRTrim
        End Get
    End Property

    Private Function Add(ByVal newMember As IDataType) As IDataType
        ' If a second handler reports a DataType that is already present, it is stored under
        ' Count+1 instead; with twelve entries added, that key is "13".
        If Not Me._dataTypes.ContainsKey(CStr(newMember.DataType)) Then
            Me._dataTypes.Add(CStr(newMember.DataType), newMember)
        Else
            Me._dataTypes.Add((Me._dataTypes.Count + 1).ToString(), newMember)
        End If
        Me._exidChars.Add(newMember.EXIDChar, newMember)
        Return newMember
    End Function

End Class

Friend Class DateDataType
    Implements IDataType
    Private _connectionProps As ConnectionProperties

    Private Sub IDataType_AdjustOffset(ByRef offset As Integer) Implements IDataType.AdjustOffset

    End Sub

    ''' <summary>
    ''' Empty text and "00000000" stay as strings. Text that Convert.ToDateTime can parse becomes a
    ''' DateTime. Unparsed eight-character text of digits, with a nonzero first digit, is split
    ''' 4/2/2 into year, month and day.
    ''' </summary>
    Private Function IDataType_AssignValue(ByVal value As Object) As Object Implements IDataType.AssignValue
        If TypeOf value Is String Then
            Dim stringValue As String = CStr(value).Trim()
            If stringValue = "00000000" Then
                Return stringValue
            End If
            Dim dateValue As DateTime
            Try
                ' Parsing uses the current culture, so accepted formats depend on the machine
                ' settings.
                dateValue = CType(Convert.ToDateTime(stringValue), DateTime)
            Catch e As System.FormatException
                QUALERA.Diagnostics.Trace.Write(e.Message)
                Select Case Len(stringValue)
                    Case 0
                        Return stringValue
                    Case 8
                        Dim dateRegex As Regex = New Regex("[1-9][0-9]{7}")
                        If dateRegex.IsMatch(stringValue) Then
                            ' An out-of-range month or day still throws from the DateTime
                            ' constructor.
                            Return New DateTime(Convert.ToInt32(stringValue.Substring(0, 4)), Convert.ToInt32(stringValue.Substring(4, 2)), Convert.ToInt32(stringValue.Substring(6, 2)))
                        Else
                            Throw New ApplicationException("Wrong DateTime format.")
                        End If
                    Case Else
                        Throw New ApplicationException("Wrong DateTime format.")
                End Select
            End Try
            Return dateValue
        Else
            ' Non-string values go through Convert.ToDateTime, which yields DateTime.MinValue for
            ' Nothing.
            Return CType(Convert.ToDateTime(value), DateTime)
        End If
    End Function

    Private Property IDataType_ConnectionProps() As ConnectionProperties Implements IDataType.ConnectionProps
        Get
            Return Me._connectionProps
        End Get
        Set(ByVal Value As ConnectionProperties)
            Me._connectionProps = Value
        End Set
    End Property

    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object) Implements IDataType.CopyMemory
        CopyMemory(dest, value, 0, 0)
    End Sub

    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer) Implements IDataType.CopyMemory
        CopyMemory(dest, value, length, 0)
    End Sub

    ''' <summary>
    ''' Writes at most length bytes at dest. A DateTime becomes invariant yyyyMMdd text. A string is
    ''' written as "00000000" when it trims to exactly that, otherwise as eight blanks.
    ''' </summary>
    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer, ByVal decimals As Integer) Implements IDataType.CopyMemory
        Dim filler As String = ""
        Dim stringValue As String
        If TypeOf value Is String Then
            stringValue = CStr(value).Trim()
            If Not (stringValue = "00000000") Then
                stringValue = New String(Chr(32), 8)
            End If
        Else
            Dim dateValue As DateTime = CType(value, DateTime)
            stringValue = dateValue.ToString("yyyyMMdd", System.Globalization.DateTimeFormatInfo.InvariantInfo)
        End If
        ' Padding counts length times the own character size. For example, length 16 with char
        ' size 2 adds 32 - 8 = 24 blanks.
        If stringValue.Length < length Then
            filler = New String(Chr(32), length * Me._connectionProps.Attributes.OwnCharSize - stringValue.Length)
        End If
        Dim byteArray As Byte()
        ' Code page "4103" selects UTF-16 (Encoding.Unicode); anything else uses code page 1252.
        Select Case Me._connectionProps.Attributes.OwnCodePage
            Case "4103"
                byteArray = System.Text.Encoding.Unicode.GetBytes(stringValue + filler)
            Case Else
                byteArray = System.Text.Encoding.GetEncoding(1252).GetBytes(stringValue + filler)

        End Select
        ' Min keeps the copy inside the caller's buffer. With length 0, as the two- and
        ' three-argument overloads pass, nothing is copied.
        Marshal.Copy(byteArray, 0, dest, System.Math.Min(byteArray.Length, length))
    End Sub

    ''' <summary>
    ''' toUpper has no effect on dates.
    ''' </summary>
    Private Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer, ByVal decimals As Integer, ByVal toUpper As Boolean) Implements IDataType.CopyMemory
        CopyMemory(dest, value, length, decimals)
    End Sub

    Private ReadOnly Property IDataType_DataType() As RfcDataTypeEnum Implements IDataType.DataType
        Get
            Return RfcDataTypeEnum.TYPDATE
        End Get
    End Property

    Private ReadOnly Property IDataType_EXIDChar() As String Implements IDataType.EXIDChar
        Get
            Return "D"
        End Get
    End Property

    Private Function GetInitialValue() As Object Implements IDataType.GetInitialValue
        Return Me.GetInitialValue(0)
    End Function

    Private Function GetInitialValue(ByVal length As Integer) As Object Implements IDataType.GetInitialValue
        Return "00000000"
    End Function

    Private Function GetInternalLength() As Integer Implements IDataType.GetInternalLength
        Return Me.GetInternalLength(0, 0)
    End Function

    Private Function GetInternalLength(ByVal length As Integer) As Integer Implements IDataType.GetInternalLength
        Return Me.GetInternalLength(length, 0)
    End Function

    Private Function GetInternalLength(ByVal length As Integer, ByRef charSize As Short) As Integer Implements IDataType.GetInternalLength
        ' IIf evaluates both branches, so _connectionProps must be set even when charSize is
        ' passed. Defaults give 8 characters times the own char size, e.g. 8 * 2 = 16 bytes.
        Dim lengthValue As Integer = IIf(length = 0, 8, length)
        Dim charSize2 As Short = IIf(charSize > 0, charSize, Me._connectionProps.Attributes.OwnCharSize)
        Return lengthValue * Convert.ToInt32(charSize2)
    End Function

    Private Function GetLength(ByVal internalLength As Integer) As Integer Implements IDataType.GetLength
        Return Me.GetLength(internalLength, 0)
    End Function

    ''' <summary>
    ''' Inverse of GetInternalLength using integer division: 16 bytes at char size 2 gives 8, and an
    ''' odd 17 also gives 8.
    ''' </summary>
    Private Function GetLength(ByVal internalLength As Integer, ByRef charSize As Short) As Integer Implements IDataType.GetLength
        Dim charSize2 As Short = IIf(charSize > 0, charSize, Me._connectionProps.Attributes.OwnCharSize)
        Return internalLength \ Convert.ToInt32(charSize2)
    End Function

    ''' <summary>
    ''' These shorter overloads pass length 0, so they always return the initial "00000000".
    ''' </summary>
    Private Function GetValue(ByVal sourcePtr As IntPtr) As Object Implements IDataType.GetValue
        Return Me.GetValue(sourcePtr, 0, 0, RfcDataTypeEnum.TYPC)
    End Function

    Private Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Integer) As Object Implements IDataType.GetValue
        Return Me.GetValue(sourcePtr, length, 0, RfcDataTypeEnum.TYPC)
    End Function

    Private Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Integer, ByVal decimals As Integer) As Object Implements IDataType.GetValue
        Return Me.GetValue(sourcePtr, length, decimals, RfcDataTypeEnum.TYPC)
    End Function

    ''' <summary>
    ''' Reads length bytes and decodes them with the same code-page rule as CopyMemory; decimals and
    ''' convertToDataType are not used.
    ''' </summary>
    Private Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Integer, ByVal decimals As Integer, ByVal convertToDataType As RfcDataTypeEnum) As Object Implements IDataType.GetValue
        If length < 1 Then
            Return Me.GetInitialValue()
        Else
            Dim bValue(length - 1) As Byte
            Marshal.Copy(sourcePtr, bValue, 0, System.Math.Min(bValue.Length, length))
            Dim stringValue As String
            Select Case Me._connectionProps.Attributes.OwnCodePage
                Case "4103"
                    stringValue = System.Text.Encoding.Unicode.GetString(bValue)
                Case Else
                    stringValue = System.Text.Encoding.GetEncoding(1252).GetString(bValue)
            End Select
            ' Blank text maps to "00000000". Text containing eight digits led by a nonzero digit
            ' becomes a DateTime from its first eight characters. Anything else, including
            ' "00000000", is returned as the decoded string.
            If stringValue.Trim().Length > 0 Then
                Dim dateRegex As Regex = New Regex("[1-9][0-9]{7}")
                If dateRegex.IsMatch(stringValue) Then
                    Return New DateTime(Convert.ToInt32(stringValue.Substring(0, 4)), Convert.ToInt32(stringValue.Substring(4, 2)), Convert.ToInt32(stringValue.Substring(6, 2)))
                Else
                    Return stringValue
                End If
            Else
                Return Me.GetInitialValue()
            End If
        End If

    End Function

    Private ReadOnly Property IDataType_StringValue() As String Implements IDataType.StringValue
        Get
            Return "TYPDATE"
        End Get
    End Property

End Class


''' <summary>
''' Placeholder handler keyed by EXID "v": sizes are fixed at 8192, values read and assigned come
''' back as Nothing, and writes are not performed.
''' </summary>
Friend Class EmbeddedStructDataType
    Implements IDataType

    Private _connectionProps As ConnectionProperties
    Private _xmlDocument As New System.Xml.XmlDocument()

    Friend Sub New()
    End Sub

    Public Sub AdjustOffset(ByRef offset As Integer) Implements IDataType.AdjustOffset

    End Sub

    Public Function AssignValue(ByVal value As Object) As Object Implements IDataType.AssignValue
        Return Nothing
    End Function

    Public Property ConnectionProps() As ConnectionProperties Implements IDataType.ConnectionProps
        Get
            Return Me._connectionProps
        End Get
        Set(ByVal Value As ConnectionProperties)
            Me._connectionProps = Value
        End Set
    End Property

    ''' <summary>
    ''' Signals a breakpoint to the debugger and writes nothing to dest.
    ''' </summary>
    Private Sub CopyMemory(ByVal dest As System.IntPtr, ByVal value As Object) Implements IDataType.CopyMemory
        System.Diagnostics.Debugger.Break()
    End Sub

    Private Sub CopyMemory(ByVal dest As System.IntPtr, ByVal value As Object, ByVal length As Integer) Implements IDataType.CopyMemory
        System.Diagnostics.Debugger.Break()
    End Sub

    Private Sub CopyMemory(ByVal dest As System.IntPtr, ByVal value As Object, ByVal length As Integer, ByVal decimals As Integer) Implements IDataType.CopyMemory
        System.Diagnostics.Debugger.Break()
    End Sub

    Private Sub CopyMemory(ByVal dest As System.IntPtr, ByVal value As Object, ByVal length As Integer, ByVal decimals As Integer, ByVal toUpper As Boolean) Implements IDataType.CopyMemory
        CopyMemory(dest, value, length, decimals)
    End Sub

    Public ReadOnly Property DataType() As RfcDataTypeEnum Implements IDataType.DataType
        Get
            Return RfcDataTypeEnum.RfcTypeXMLData
        End Get
    End Property

    Public ReadOnly Property EXIDChar() As String Implements IDataType.EXIDChar
        Get
            Return "v"
        End Get
    End Property

    Public Function GetInitialValue() As Object Implements IDataType.GetInitialValue
        Return Nothing
    End Function

    Public Function GetInitialValue(ByVal length As Integer) As Object Implements IDataType.GetInitialValue
        Return Nothing
    End Function

    ''' <summary>
    ''' Every length overload returns 8192 whatever arguments are given, so buffer sizing does not
    ''' depend on the declared field length or char size.
    ''' </summary>
    Public Function GetInternalLength() As Integer Implements IDataType.GetInternalLength
        Return 8192
    End Function

    Public Function GetInternalLength(ByVal length As Integer) As Integer Implements IDataType.GetInternalLength
        Return 8192
    End Function

    Public Function GetInternalLength(ByVal length As Integer, ByRef charSize As Short) As Integer Implements IDataType.GetInternalLength
        Return 8192
    End Function

    Public Function GetLength(ByVal internalLength As Integer) As Integer Implements IDataType.GetLength
        Return 8192
    End Function

    Public Function GetLength(ByVal internalLength As Integer, ByRef charSize As Short) As Integer Implements IDataType.GetLength
        Return 8192
    End Function

    Public Function GetValue(ByVal sourcePtr As IntPtr) As Object Implements IDataType.GetValue
        Return Nothing
    End Function

    Public Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Integer) As Object Implements IDataType.GetValue
        Return Nothing
    End Function

    ''' <summary>
    ''' Treats sourcePtr as holding a pointer to a zero-terminated byte string, counts bytes up to
    ''' the terminator and copies them; the call still returns Nothing.
    ''' </summary>
    Public Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Integer, ByVal decimals As Integer) As Object Implements IDataType.GetValue
        Dim inner As IntPtr = Marshal.ReadIntPtr(sourcePtr)
        Dim byteCount As Integer = 0
        While True
            Dim tmp As Byte = Marshal.ReadByte(inner, byteCount)
            If tmp = 0 Then
                Exit While
            End If
            byteCount = byteCount + 1
        End While

        Dim value(byteCount - 1) As Byte
        Marshal.Copy(inner, value, 0, Math.Min(value.Length, byteCount))

        Return Nothing
    End Function

    Public Function GetValue(ByVal sourcePtr As IntPtr, ByVal length As Integer, ByVal decimals As Integer, ByVal convertToDataType As RfcDataTypeEnum) As Object Implements IDataType.GetValue
        Return Nothing
    End Function

    Public ReadOnly Property StringValue() As String Implements IDataType.StringValue
        Get
            Return Nothing
        End Get
    End Property
End Class
