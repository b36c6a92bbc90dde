' Lets a user choose which SAP fields a Replicator copies, through a web selection editor.
' BeginEdit wraps every field in the owner's SAP structure, marks as selected those whose ID is
' already in the owner's SapFields, and binds both lists to a new selection control. EndEdit reads
' the user's choices back into the selected list and rewrites the edited property value from it,
' so it relies on the lists and control that BeginEdit creates. CancelEdit leaves the value
' unchanged.
Imports QUALERA.Web.UI
Imports QUALERA.Web.UI.ComponentModel

Friend Class SapFieldWebEditor
    Inherits QUALERA.Web.UI.ComponentModel.UITypeEditorBase
    Private _editor As QUALERA.Web.UI.ComponentModel.SelectionEditorControl
    Public Overrides ReadOnly Property EditorControl() As System.Web.UI.Control
        Get
            Return Me._editor
        End Get
    End Property

    Private _allFieldWrappers As ArrayList
    Private _selectedFieldWrappers As ArrayList

    ''' <summary>
    ''' Carries a field with the Id, Description and ImageUrl properties that the editor columns
    ''' bind to by name.
    ''' </summary>
    Private Class SapFieldWrapper
        Private _id As String
        Private _description As String
        Private _imageUrl As String

        Private _sapField As SapField

        Public ReadOnly Property Id() As String
            Get
                Return Me._id
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return Me._description
            End Get
        End Property

        Public ReadOnly Property ImageUrl() As String
            Get
                Return Me._imageUrl
            End Get
        End Property

        Public ReadOnly Property SapField() As SapField
            Get
                Return Me._sapField
            End Get
        End Property

        Public Sub New(ByVal field As SapField)
            Me._id = field.ID
            Me._description = field.Description
            ' Only key fields get an icon; for other fields ImageUrl stays Nothing.
            If (field.IsKey) Then
                Me._imageUrl = "Scripts/Key.gif"
            End If
            Me._sapField = field
        End Sub
    End Class

    Public Overrides Sub BeginEdit()
        Me.Text = "Fields"

        Dim replicatorOwner As Replicator = DirectCast(Me.PropertyOwner, Replicator)

        Me._allFieldWrappers = New ArrayList
        Me._selectedFieldWrappers = New ArrayList

        Dim selectedFields As QUALERA.SAP.MSSQL.Replicator.SapFieldArrayList = replicatorOwner.SapFields
        Dim tempWrapper As SapFieldWebEditor.SapFieldWrapper
        Dim currentField As SapField
        For Each currentField In replicatorOwner.GetSapStructure
            tempWrapper = New SapFieldWebEditor.SapFieldWrapper(currentField)
            Me._allFieldWrappers.Add(tempWrapper)
            ' The same wrapper object is added to both lists, so a selected item is identical to
            ' its entry in the full list.
            If (selectedFields.Contains(currentField.ID)) Then
                Me._selectedFieldWrappers.Add(tempWrapper)
            End If
        Next

        ' An upper bound of 1 gives two columns, indexes 0 and 1.
        Dim columns(1) As QUALERA.Web.UI.ComponentModel.SelectionEditorFormColumnDescriptor
        columns(0).ColumnHeader = "Name"
        columns(0).PropertyName = "Id"
        columns(0).ImageUrlPropertyName = "ImageUrl"
        columns(1).ColumnHeader = "Description"
        columns(1).PropertyName = "Description"

        Me._editor = New SelectionEditorControl()
        Me._editor.Width = System.Web.UI.WebControls.Unit.Percentage(100)
        Me._editor.DataBind(Me._allFieldWrappers, Me._selectedFieldWrappers, columns)
        Me._editor.Text = "SAP Replicator Fields"
        Me._editor.HelpUrl = "Help/PTAdmin_CSH.htm#SAPReplicator/ReplicatorSelectFields.htm"
    End Sub

    Public Overrides Sub CancelEdit()
    End Sub

    Public Overrides Sub EndEdit()
        Me._editor.UpdateSelectedItems(Me._allFieldWrappers, Me._selectedFieldWrappers)
        Dim sapFields As SapFieldArrayList = DirectCast(Me.PropertyValue, SapFieldArrayList)
        ' The list is cleared in place and refilled, so the property ends up holding just the
        ' selected fields.
        sapFields.Clear()
        Dim tempWrapper As SapFieldWebEditor.SapFieldWrapper
        For Each tempWrapper In Me._selectedFieldWrappers
            sapFields.Add(tempWrapper.SapField)
        Next
    End Sub

End Class
