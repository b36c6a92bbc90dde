''' <summary>
''' Describes one field of a replicated structure: its bracketed identifier, length, description and
''' whether it is a key. The identifier is fixed at construction and normalised to a bracketed form.
''' The other three properties are editable and carry order, display-name and description attributes
''' for a property grid. SapFieldCollection stores instances keyed by that bracketed ID, so the
''' normalisation here decides which lookups match.
''' </summary>
<Serializable()> _
Public Class SapField
    Inherits System.MarshalByRefObject
    Implements System.ComponentModel.IEditableObject

#Region " MEMBERS "
    ''' <summary>
    ''' Holds the trimmed, bracket-wrapped identifier set by the constructor; the ID property has no
    ''' setter, so it cannot change afterwards.
    ''' </summary>
    Private _id As String

    Private _length As Long
    Private _description As String
    Private _isKey As Boolean
#End Region

#Region " PROPERTIES "
    ''' <summary>
    ''' MergableProperty(False) makes a property grid hide the ID when several fields are selected
    ''' at once, while Length, Description and IsKey stay visible for shared editing.
    ''' </summary>
    <ComponentModel.Order(0), _
     ComponentModel.DisplayName("Field Name", GetType(SapField)), _
     ComponentModel.Description("SAP Field Name.", GetType(SapField)), _
     System.ComponentModel.MergableProperty(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property ID() As String
        Get
            Return _id
        End Get
    End Property

    <ComponentModel.Order(1), _
     ComponentModel.DisplayName("Length", GetType(SapField)), _
     ComponentModel.Description("SAP field length", GetType(SapField)), _
     System.ComponentModel.MergableProperty(True), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property Length() As Long
        Get
            Return _length
        End Get

        Set(ByVal Value As Long)
            _length = Value
        End Set
    End Property

    <ComponentModel.Order(2), _
     ComponentModel.DisplayName("Description", GetType(SapField)), _
     ComponentModel.Description("SAP field description", GetType(SapField)), _
     System.ComponentModel.MergableProperty(True), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property Description() As String
        Get
            Return _description
        End Get

        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property

    <ComponentModel.Order(3), _
     ComponentModel.DisplayName("Is Key", GetType(SapField)), _
     ComponentModel.Description("SAP field key?", GetType(SapField)), _
     System.ComponentModel.MergableProperty(True), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property IsKey() As Boolean
        Get
            Return _isKey
        End Get

        Set(ByVal Value As Boolean)
            _isKey = Value
        End Set
    End Property
#End Region

#Region " METHODS "
    ''' <summary>
    ''' Resets every member to its default; the constructor calls it before assigning the
    ''' identifier, so Length starts at 0 and IsKey at False.
    ''' </summary>
    Private Sub InitMe()
        _id = Nothing
        _description = Nothing
        _length = 0
        _isKey = False
    End Sub
#End Region

    Public Sub New(ByVal fieldId As String)
        ' Null and empty input are rejected before any trimming happens.
        If fieldId Is Nothing OrElse fieldId.Length = 0 Then
            Throw New ArgumentNullException
        End If

        InitMe()
        ' Example: " MATNR " becomes "[MATNR]", while "[MATNR]" is kept as is after trimming, so
        ' an identifier is never wrapped twice.
        If Left(fieldId.Trim(), 1) = "[" And Right(fieldId.Trim(), 1) = "]" Then
            Me._id = fieldId.Trim
        Else
            Me._id = "[" + fieldId.Trim() + "]"
        End If
    End Sub

#Region " IEDITABLEOBJECT IMPLEMENTATION "
    Public Sub BeginEdit() Implements System.ComponentModel.IEditableObject.BeginEdit

    End Sub

    Public Sub CancelEdit() Implements System.ComponentModel.IEditableObject.CancelEdit

    End Sub

    Public Sub EndEdit() Implements System.ComponentModel.IEditableObject.EndEdit

    End Sub
#End Region

End Class
