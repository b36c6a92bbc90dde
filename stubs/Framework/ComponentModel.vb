' Stand-in for the maker's QUALERA.ComponentModel, which can't be had: property-grid attributes
' whose texts are given directly (the Type names where a localized text would be looked up), and
' the grid's wrapper that tells which object owns a property.
Namespace QUALERA.ComponentModel

    <AttributeUsage(AttributeTargets.Property)>
    Public Class OrderAttribute
        Inherits Attribute

        Private ReadOnly _order As Integer

        Public Sub New(ByVal order As Integer)
            _order = order
        End Sub

        Public ReadOnly Property Order() As Integer
            Get
                Return _order
            End Get
        End Property
    End Class

    <AttributeUsage(AttributeTargets.All)>
    Public Class DisplayNameAttribute
        Inherits System.ComponentModel.DisplayNameAttribute

        Public Sub New(ByVal text As String, ByVal resourceType As Type)
            MyBase.New(text)
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.All)>
    Public Class DescriptionAttribute
        Inherits System.ComponentModel.DescriptionAttribute

        Public Sub New(ByVal text As String, ByVal resourceType As Type)
            MyBase.New(text)
        End Sub
    End Class

    ''' <summary>
    ''' Wraps the object whose properties the grid shows.
    ''' </summary>
    Public Class TypeDescriptor

        Private ReadOnly _owner As Object

        Public Sub New(ByVal owner As Object)
            _owner = owner
        End Sub

        Public Function GetPropertyOwner(ByVal pd As System.ComponentModel.PropertyDescriptor) As Object
            Return _owner
        End Function
    End Class

End Namespace

Namespace QUALERA

    Public Class ValidationException
        Inherits ApplicationException

        Public Sub New(ByVal message As String, ByVal inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

End Namespace
