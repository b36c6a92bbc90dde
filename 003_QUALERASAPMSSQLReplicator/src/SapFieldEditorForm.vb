''' Public Class SapFieldEditorForm
''' Purpose:    Dialog of the field and index editors: one checkable row per offered field,
'''             key fields marked; OK leaves the checked fields in SelectedFields.
Public Class SapFieldEditorForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' These four controls are created in the constructor and not by a designer; Handles on the
    ''' click subs below works because they are declared WithEvents.
    ''' </summary>
    Friend WithEvents FieldList As ListView
    Friend WithEvents SelectAllButton As Button
    Friend WithEvents DeselectAllButton As Button
    Friend WithEvents OKButton As Button
    Friend WithEvents CancelDialogButton As Button

    ''' <summary>
    ''' This must be set before the form is shown, because OnLoad loops over it without a Nothing
    ''' check and would throw.
    ''' </summary>
    Private _fields As SapFieldArrayList
    ''' <summary>
    ''' This must also be set before showing, because OnLoad reads it. OK clears and refills this
    ''' same list object, so the caller's list changes only on OK and Cancel leaves it as it was.
    ''' </summary>
    Private _selectedFields As SapFieldArrayList
    ''' <summary>
    ''' This is optional: when it is Nothing, no row is marked as a key.
    ''' </summary>
    Private _keyFields As SapFieldCollection
    ''' <summary>
    ''' This is used only to put the SAP table name in the title. Nothing keeps the plain title.
    ''' </summary>
    Private _replicator As Replicator

    Public Sub New()
        Text = "SAP Fields"
        Width = 520
        Height = 420
        StartPosition = FormStartPosition.CenterParent

        FieldList = New ListView
        FieldList.View = View.Details
        FieldList.CheckBoxes = True
        FieldList.FullRowSelect = True
        FieldList.Dock = DockStyle.Fill
        FieldList.Columns.Add("Name", 160)
        FieldList.Columns.Add("Description", 240)
        FieldList.Columns.Add("Key", 50)

        SelectAllButton = New Button
        SelectAllButton.Text = "Select All"
        DeselectAllButton = New Button
        DeselectAllButton.Text = "Deselect All"
        OKButton = New Button
        OKButton.Text = "OK"
        CancelDialogButton = New Button
        CancelDialogButton.Text = "Cancel"
        ' OK has no DialogResult of its own. OKButton_Click sets it after copying the checked
        ' rows, and Enter (AcceptButton) runs that same click handler.
        CancelDialogButton.DialogResult = DialogResult.Cancel

        Dim buttons As New FlowLayoutPanel
        buttons.Dock = DockStyle.Bottom
        buttons.FlowDirection = FlowDirection.RightToLeft
        buttons.Height = 36
        ' With right-to-left flow, the first control sits at the right edge, so Cancel is
        ' rightmost, then OK, Deselect All and Select All.
        buttons.Controls.AddRange(New Control() {CancelDialogButton, OKButton, DeselectAllButton, SelectAllButton})

        ' The order matters here. WinForms docks the control added last first, so the bottom panel
        ' takes its strip and the Fill list gets only the space left. If the two were swapped, the
        ' list would run under the buttons.
        Controls.Add(FieldList)
        Controls.Add(buttons)
        AcceptButton = OKButton
        CancelButton = CancelDialogButton
    End Sub

    ''' <summary>
    ''' The fields offered.
    ''' </summary>
    Public Property Fields() As SapFieldArrayList
        Get
            Return _fields
        End Get
        Set(ByVal Value As SapFieldArrayList)
            _fields = Value
        End Set
    End Property

    ''' <summary>
    ''' Checked on opening; after OK, the list holds the checked fields.
    ''' </summary>
    Public Property SelectedFields() As SapFieldArrayList
        Get
            Return _selectedFields
        End Get
        Set(ByVal Value As SapFieldArrayList)
            _selectedFields = Value
        End Set
    End Property

    Public Property KeyFields() As SapFieldCollection
        Get
            Return _keyFields
        End Get
        Set(ByVal Value As SapFieldCollection)
            _keyFields = Value
        End Set
    End Property

    Public Property Replicator() As Replicator
        Get
            Return _replicator
        End Get
        Set(ByVal Value As Replicator)
            _replicator = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the button's Visible property. That reads False while the form is not
    ''' shown, even after True was set.
    ''' </summary>
    Public Property ShowSelectAll() As Boolean
        Get
            Return SelectAllButton.Visible
        End Get
        Set(ByVal Value As Boolean)
            SelectAllButton.Visible = Value
        End Set
    End Property

    Public Property ShowDeselectAll() As Boolean
        Get
            Return DeselectAllButton.Visible
        End Get
        Set(ByVal Value As Boolean)
            DeselectAllButton.Visible = Value
        End Set
    End Property

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        If Not _replicator Is Nothing Then Text = "SAP Fields of " & _replicator.SapTable
        FieldList.Items.Clear()
        For Each field As SapField In _fields
            Dim item As New ListViewItem(field.ID)
            item.SubItems.Add(field.Description)
            ' Only key rows get a third sub-item, so the Key column stays empty for other rows.
            ' Key rows are also shown in bold.
            If Not _keyFields Is Nothing AndAlso _keyFields.Contains(field.ID) Then
                item.SubItems.Add("Key")
                item.Font = New Drawing.Font(FieldList.Font, Drawing.FontStyle.Bold)
            End If
            ' This matching is by ID through SapFieldArrayList.Contains(String), not by object
            ' identity. A selected field whose ID is not among Fields checks nothing.
            item.Checked = _selectedFields.Contains(field.ID)
            ' The row keeps its SapField, so OK puts the very objects from Fields into
            ' SelectedFields.
            item.Tag = field
            FieldList.Items.Add(item)
        Next
        ' The base OnLoad is called after the rows are filled, so Load handlers already see them.
        MyBase.OnLoad(e)
    End Sub

    Private Sub SelectAllButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SelectAllButton.Click
        SetAllChecked(True)
    End Sub

    Private Sub DeselectAllButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DeselectAllButton.Click
        SetAllChecked(False)
    End Sub

    Private Sub SetAllChecked(ByVal value As Boolean)
        For Each item As ListViewItem In FieldList.Items
            item.Checked = value
        Next
    End Sub

    Private Sub OKButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OKButton.Click
        ' The result follows the order of Fields, and selected fields that are not offered are
        ' dropped. Example: Fields A, B, C with Selected B, D opens with B checked, and OK with no
        ' change leaves [B].
        _selectedFields.Clear()
        For Each item As ListViewItem In FieldList.Items
            If item.Checked Then _selectedFields.Add(item.Tag)
        Next
        ' Setting DialogResult on a modal form closes it, and ShowDialog returns OK.
        DialogResult = DialogResult.OK
    End Sub

End Class
