' Keeps RFC objects in a Visual Basic Collection keyed by each object's Name, and gives every one
' the same ConnectionProperties instance. When AutoCreate is on, lookups through the default Item
' property can create, initialise and store a missing entry. Setting ConnectionProps later pushes
' the new value onto every stored entry so they stay in step.
Option Strict On

Public Class RFCs
    Implements IEnumerable

#Region "Instance Variables"

    Private _rfcs As Collection
    ''' <summary>
    ''' True by default, so indexing by an unknown name creates the entry instead of throwing.
    ''' </summary>
    Private _autoCreate As Boolean = True

    Private _connectionProps As ConnectionProperties
#End Region

#Region "Default Constructor"
    Public Sub New()
        Clear()
    End Sub
#End Region

#Region "Public Methods"

    Public Function Add(ByVal name As String) As RFC

        Dim rfc As New RFC(name, _connectionProps)

        Return AddObject(rfc)

    End Function

#End Region

#Region "Properties"
    Default Public ReadOnly Property Item(ByVal indexKey As String) As RFC
        Get
            Dim rfcObject As RFC = DirectCast(_rfcs.Item(indexKey), RFC)

            ' A missing entry is built with the shared connection properties, and GetInterface is
            ' called on it before it is stored, so callers get an initialised object.
            If rfcObject Is Nothing Then
                If _autoCreate Then
                    rfcObject = New RFC(indexKey, _connectionProps)
                    rfcObject.GetInterface()

                    rfcObject = AddObject(rfcObject)

                    Return rfcObject
                Else
                    Throw New ApplicationException("0")
                End If

            End If

            Return rfcObject

        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Return _rfcs.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator

        Return _rfcs.GetEnumerator()

    End Function

#End Region

#Region "Methods"
    Friend Sub Clear()
        _rfcs = New Collection
    End Sub

    Public Sub Remove(ByVal indexKey As Object)
        ' The index is converted to a string and used as a key, so Remove(1) removes the entry
        ' keyed "1", not the first item.
        _rfcs.Remove(CStr(indexKey))
    End Sub

    Private Function AddObject(ByVal rfc As RFC) As RFC
        ' Collection.Add throws if another entry already uses this Name.
        _rfcs.Add(rfc.Name, rfc)

        Return rfc
    End Function
#End Region

#Region "Properties"

    Public Property AutoCreate() As Boolean
        Get
            Return _autoCreate
        End Get
        Set(ByVal Value As Boolean)
            _autoCreate = Value
        End Set
    End Property

    Public ReadOnly Property ADODBConnCmdText() As String
        Get
            Return "RFCs"
        End Get
    End Property

    Friend Property ConnectionProps() As ConnectionProperties
        Get
            Return _connectionProps
        End Get

        Set(ByVal value As ConnectionProperties)
            _connectionProps = value

            Dim rfc As RFC
            For Each rfc In _rfcs
                rfc.ConnectionProps = _connectionProps
            Next

        End Set

    End Property

#End Region

End Class
