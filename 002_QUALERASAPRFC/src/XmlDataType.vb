' Implements IDataType for values of the RfcTypeXMLData code, with "h" as its EXID character.
' Every length method answers 8192 whatever length it is given. Every value-returning member,
' AssignValue, GetInitialValue, GetValue and StringValue, returns Nothing. The CopyMemory
' overloads are Private, so they are reachable only through an IDataType reference, and the
' five-argument one drops toUpper and forwards to the four-argument one. The three-argument
' GetValue is the only member that reads native memory.
Imports QUALERA.SAP.RFC.Win32
Imports System.Xml
Imports System.Runtime.InteropServices

Friend Class XmlDataType
    Implements IDataType

#Region "Private Members"
    ''' <summary>
    ''' Backing field for ConnectionProps; it stays Nothing until a caller assigns the property.
    ''' </summary>
    Private _connectionProps As ConnectionProperties
    Private _xmlDocument As New XmlDocument
#End Region


#Region "Internal C'TORs"

    Friend Sub New()
        ' Nothing to do here
    End Sub
#End Region


#Region "Public Functions"
    ''' <summary>
    ''' Leaves offset exactly as passed, so a caller that adjusts an offset through IDataType gets
    ''' no shift for this type.
    ''' </summary>
    Public Sub AdjustOffset(ByRef offset As Integer) Implements QUALERA.SAP.RFC.IDataType.AdjustOffset

    End Sub

    Public Function AssignValue(ByVal value As Object) As Object Implements QUALERA.SAP.RFC.IDataType.AssignValue
        Return Nothing
    End Function

    Public Property ConnectionProps() As ConnectionProperties Implements QUALERA.SAP.RFC.IDataType.ConnectionProps
        Get
            Return _connectionProps
        End Get
        Set(ByVal Value As ConnectionProperties)
            _connectionProps = Value
        End Set
    End Property

    Private Overloads Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object) Implements IDataType.CopyMemory
        System.Diagnostics.Debugger.Break()
    End Sub

    Private Overloads Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer) Implements IDataType.CopyMemory
        System.Diagnostics.Debugger.Break()
    End Sub

    Private Overloads Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer, ByVal decimals As Integer) Implements IDataType.CopyMemory
        System.Diagnostics.Debugger.Break()
    End Sub

    Private Overloads Sub CopyMemory(ByVal dest As IntPtr, ByVal value As Object, ByVal length As Integer, ByVal decimals As Integer, ByVal toUpper As Boolean) Implements IDataType.CopyMemory
        CopyMemory(dest, value, length, decimals)
    End Sub

    Public ReadOnly Property DataType() As RfcDataTypeEnum Implements QUALERA.SAP.RFC.IDataType.DataType
        Get
            Return RfcDataTypeEnum.RfcTypeXMLData
        End Get
    End Property

    Public ReadOnly Property EXIDChar() As String Implements QUALERA.SAP.RFC.IDataType.EXIDChar
        Get
            Return "h"
        End Get
    End Property

    Public Function GetInitialValue() As Object Implements QUALERA.SAP.RFC.IDataType.GetInitialValue
        Return Nothing
    End Function

    Public Function GetInitialValue(ByVal length As Integer) As Object Implements QUALERA.SAP.RFC.IDataType.GetInitialValue
        Return Nothing
    End Function

    Public Function GetInternalLength() As Integer Implements QUALERA.SAP.RFC.IDataType.GetInternalLength
        Return 8192
    End Function

    Public Function GetInternalLength(ByVal length As Integer) As Integer Implements QUALERA.SAP.RFC.IDataType.GetInternalLength
        Return 8192
    End Function

    ''' <summary>
    ''' charSize is never assigned here, so the caller's variable keeps its value; the same holds
    ''' for the GetLength overload that takes charSize.
    ''' </summary>
    Public Function GetInternalLength(ByVal length As Integer, ByRef charSize As Short) As Integer Implements QUALERA.SAP.RFC.IDataType.GetInternalLength
        Return 8192
    End Function

    Public Function GetLength(ByVal internalLength As Integer) As Integer Implements QUALERA.SAP.RFC.IDataType.GetLength
        Return 8192
    End Function

    Public Function GetLength(ByVal internalLength As Integer, ByRef charSize As Short) As Integer Implements QUALERA.SAP.RFC.IDataType.GetLength
        Return 8192
    End Function

    Public Function GetValue(ByVal sourcePtr As System.IntPtr) As Object Implements QUALERA.SAP.RFC.IDataType.GetValue
        Return Nothing
    End Function

    Public Function GetValue(ByVal sourcePtr As System.IntPtr, ByVal length As Integer) As Object Implements QUALERA.SAP.RFC.IDataType.GetValue
        Return Nothing
    End Function

    Public Function GetValue(ByVal sourcePtr As System.IntPtr, ByVal length As Integer, ByVal decimals As Integer) As Object Implements QUALERA.SAP.RFC.IDataType.GetValue
        '----------------------------------------------------------------------------
        '## Function/Sub      : GetValue
        '----------------------------------------------------------------------------
        ' Purpose            : Receive a XString (SAP)
        ' Passed argument(s) : sourcePtr as System.IntPtr
        '----------------------------------------------------------------------------

        Dim L As Integer
        Dim bSource As Byte
        Dim arrbTemp As Byte()
        ' sourcePtr is the address of a slot that holds the text pointer. One ReadIntPtr
        ' dereferences it, and every later read is relative to srcPtr. length and decimals play no
        ' part in how far the read goes.
        Dim srcPtr As IntPtr = Marshal.ReadIntPtr(sourcePtr)
        ' Continue reading until zero termination encountered
        For L = 0 To Integer.MaxValue
            ' L counts the bytes before the first zero, so a run that starts with zero leaves L at
            ' 0; the ReDim then gives an empty array and nothing is copied. Integer.MaxValue is
            ' the only bound, so the memory must contain a zero byte.
            bSource = Marshal.ReadByte(srcPtr, L)
            If bSource = 0 Then
                Exit For
            End If
        Next

        ' Rezise the array that will hold the bytes contained in the set
        ReDim arrbTemp((L - 1))
        ' Five bytes followed by a zero give L = 5, an array of 5 bytes, and all 5 bytes
        ' copied. Math.Min always equals L here.
        Marshal.Copy(srcPtr, arrbTemp, 0, Math.Min(arrbTemp.Length, L))

        Return Nothing
    End Function

    Public Function GetValue(ByVal sourcePtr As System.IntPtr, ByVal length As Integer, ByVal decimals As Integer, ByVal convertToDataType As RfcDataTypeEnum) As Object Implements QUALERA.SAP.RFC.IDataType.GetValue
        Return Nothing
    End Function

    Public ReadOnly Property StringValue() As String Implements QUALERA.SAP.RFC.IDataType.StringValue
        Get
            Return Nothing
        End Get
    End Property
#End Region


End Class
