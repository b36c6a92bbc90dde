Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.IO
Imports System.Web.UI
Imports System.Windows.Forms
Imports System.Windows.Forms.Design
Imports QUALERA.Web.UI.ComponentModel

''' <summary>
''' Plays the property grid for an editor: its context and its editor service, whose ShowDialog
''' hands the dialog to the test.
''' </summary>
Friend Class Grid
    Implements ITypeDescriptorContext, IWindowsFormsEditorService

    ''' <summary>
    ''' The object whose property is edited; the editor sees it as the context's Instance.
    ''' </summary>
    Private ReadOnly _instance As Object
    Private ReadOnly _property As PropertyDescriptor
    ''' <summary>
    ''' Plays the user: it gets the dialog the editor shows, works its controls and returns the
    ''' result that ShowDialog passes back to the editor.
    ''' </summary>
    Private ReadOnly _onDialog As Func(Of SapFieldEditorForm, DialogResult)

    Public Sub New(ByVal instance As Object, ByVal propertyName As String, ByVal onDialog As Func(Of SapFieldEditorForm, DialogResult))
        _instance = instance
        ' An unknown property name gives Nothing here, and Edit then fails when it reads the
        ' value.
        _property = TypeDescriptor.GetProperties(instance)(propertyName)
        _onDialog = onDialog
    End Sub

    Public Function Edit(ByVal editor As Drawing.Design.UITypeEditor) As SapFieldArrayList
        ' This object is passed as both the context and the service provider, so the editor
        ' reaches ShowDialog through GetService and gets the property's current list as the value
        ' to edit.
        Return CType(editor.EditValue(Me, Me, _property.GetValue(_instance)), SapFieldArrayList)
    End Function

    Public ReadOnly Property Container() As IContainer Implements ITypeDescriptorContext.Container
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Instance() As Object Implements ITypeDescriptorContext.Instance
        Get
            Return _instance
        End Get
    End Property

    Public ReadOnly Property PropertyDescriptor() As PropertyDescriptor Implements ITypeDescriptorContext.PropertyDescriptor
        Get
            Return _property
        End Get
    End Property

    ''' <summary>
    ''' Returning True lets every change go ahead; the test vetoes nothing.
    ''' </summary>
    Public Function OnComponentChanging() As Boolean Implements ITypeDescriptorContext.OnComponentChanging
        Return True
    End Function

    Public Sub OnComponentChanged() Implements ITypeDescriptorContext.OnComponentChanged
    End Sub

    Public Function GetService(ByVal serviceType As Type) As Object Implements IServiceProvider.GetService
        ' Only the editor service is offered; any other request gets Nothing.
        If serviceType Is GetType(IWindowsFormsEditorService) Then Return Me
        Return Nothing
    End Function

    Public Sub CloseDropDown() Implements IWindowsFormsEditorService.CloseDropDown
    End Sub

    Public Sub DropDownControl(ByVal control As System.Windows.Forms.Control) Implements IWindowsFormsEditorService.DropDownControl
    End Sub

    Public Function ShowDialog(ByVal dialog As Form) As DialogResult Implements IWindowsFormsEditorService.ShowDialog
        Dim form As SapFieldEditorForm = CType(dialog, SapFieldEditorForm)
        ' The form is shown so the callback can check and click its controls; Hide sits in Finally
        ' so the form is hidden even when an assertion in the callback throws.
        form.Show()
        Try
            Return _onDialog(form)
        Finally
            form.Hide()
        End Try
    End Function

End Class

Public Class EditorTests
    Inherits JobStore

    ''' <summary>
    ''' Turns a field list into its IDs in enumeration order so lists can be compared with
    ''' Assert.Equal; an item that is not a SapField makes the For Each cast fail.
    ''' </summary>
    Private Shared Function IDs(ByVal fields As IEnumerable) As String()
        Dim result As New ArrayList
        For Each field As SapField In fields
            result.Add(field.ID)
        Next
        Return CType(result.ToArray(GetType(String)), String())
    End Function

    ''' <summary>
    ''' Three fields, with A as the only index field; the IDs come back bracketed, as [A], [B] and
    ''' [C].
    ''' </summary>
    Private Function FieldsABC() As Replicator
        Dim rep As Replicator = Jobs.CreateReplicator("JOB", "MARA")
        For Each name As String In New String() {"A", "B", "C"}
            rep.SapFields.Add(Jobs.CreateSapField(name))
        Next
        rep.Indexes.Add(rep.SapFields(0))
        Return rep
    End Function

    <Fact>
    Public Sub IndexesEditorTakesTheCheckedFieldsOnOKOnly()
        Dim rep As Replicator = FieldsABC()
        ' With A unchecked, B checked and OK clicked, the checked rows become the index, so it
        ' should read [B] only.
        Dim grid As New Grid(rep, "Indexes", Function(form)
                                                 Assert.False(form.SelectAllButton.Visible OrElse form.DeselectAllButton.Visible)
                                                 Assert.True(form.FieldList.Items(0).Checked)
                                                 form.FieldList.Items(0).Checked = False
                                                 form.FieldList.Items(1).Checked = True
                                                 form.OKButton.PerformClick()
                                                 Return form.DialogResult
                                             End Function)
        Dim indexes As SapFieldArrayList = grid.Edit(New IndexesEditor)
        ' The editor must change the existing list in place rather than hand back a new one.
        Assert.Same(rep.Indexes, indexes)
        Assert.Equal(New String() {"[B]"}, IDs(indexes))

        ' Second pass: checking C and then cancelling must leave the index at [B].
        grid = New Grid(rep, "Indexes", Function(form)
                                            form.FieldList.Items(2).Checked = True
                                            form.CancelDialogButton.PerformClick()
                                            Return form.DialogResult
                                        End Function)
        Assert.Equal(New String() {"[B]"}, IDs(grid.Edit(New IndexesEditor)))
    End Sub

    <Fact>
    Public Sub SapFieldEditorOffersTheSapTableAndPrunesTheIndexes()
        ' The SAP logon is opened first, because this editor lists the SAP table's fields.
        Dim rep As Replicator = LoggedOn(Jobs.CreateReplicator("JOB", "MARA"))
        rep.SapFields.Add(Jobs.CreateSapField("MATNR"))
        rep.SapFields.Add(Jobs.CreateSapField("MTART"))
        rep.Indexes.AddRange(rep.SapFields)
        Dim grid As New Grid(rep, "SapFields", Function(form)
                                                   Dim items As ListView.ListViewItemCollection = form.FieldList.Items
                                                   ' Six rows, one per field of the SAP table; MATNR,
                                                   ' already a field, sits in row 1 and is marked Key.
                                                   Assert.Equal(6, items.Count)
                                                   Assert.Equal("[MATNR]", items(1).Text)
                                                   Assert.Equal("Key", items(1).SubItems(2).Text)
                                                   Assert.Equal(1, items(3).SubItems.Count - 1)
                                                   Assert.True(items(1).Checked AndAlso items(3).Checked)
                                                   ' Unchecking row 3 and checking row 5 on OK should
                                                   ' give [MATNR] and [BRGEW] as the fields.
                                                   items(3).Checked = False
                                                   items(5).Checked = True
                                                   form.OKButton.PerformClick()
                                                   Return form.DialogResult
                                               End Function)
        Assert.Equal(New String() {"[MATNR]", "[BRGEW]"}, IDs(grid.Edit(New SapFieldEditor)))
        ' The index held both fields at the start; once MTART leaves the fields it must leave the
        ' index too, so only [MATNR] remains.
        Assert.Equal(New String() {"[MATNR]"}, IDs(rep.Indexes))
    End Sub

    ''' <summary>
    ''' Does the web host's part: finds the property's web editor, begins, renders, applies the
    ''' posted checkbox values and ends.
    ''' </summary>
    Private Shared Function EditOnTheWeb(ByVal rep As Replicator, ByVal propertyName As String, ByVal ParamArray posted As String()) As String
        Dim prop As PropertyDescriptor = TypeDescriptor.GetProperties(rep)(propertyName)
        Dim editor As UITypeEditorBase = CType(prop.GetEditor(GetType(UITypeEditorBase)), UITypeEditorBase)
        editor.PropertyOwner = rep
        ' The editor gets the current list object, so EndEdit can refill that same list.
        editor.PropertyValue = prop.GetValue(rep)
        ' The order is BeginEdit, render, load the post, EndEdit, as a page request would run it.
        editor.BeginEdit()
        Dim html As New StringWriter
        editor.EditorControl.RenderControl(New HtmlTextWriter(html))
        Dim post As New NameValueCollection
        ' Every value goes under the one key "selection", the way a browser posts several checked
        ' boxes that share a name; each value is a row position.
        For Each value As String In posted
            post.Add("selection", value)
        Next
        CType(editor.EditorControl, IPostBackDataHandler).LoadPostData("selection", post)
        editor.EndEdit()
        ' The HTML was rendered before the post was applied, so it shows the starting selection.
        Return html.ToString()
    End Function

    <Fact>
    Public Sub SapFieldWebEditorRendersTheSapTableAndRefillsTheFields()
        Dim rep As Replicator = LoggedOn(Jobs.CreateReplicator("JOB", "MARA"))
        rep.SapFields.Add(Jobs.CreateSapField("MATNR"))
        Dim fields As SapFieldArrayList = rep.SapFields
        ' Posting rows 1 and 5 asks for MATNR and BRGEW.
        Dim html As String = EditOnTheWeb(rep, "SapFields", "1", "5")
        ' One checkbox per row of the six-field SAP table.
        Assert.Equal(6, System.Text.RegularExpressions.Regex.Matches(html, "name=""selection""").Count)
        ' MATNR is already a field, so row 1 renders checked; row 5 is only chosen by the post.
        Assert.Contains("value=""1"" checked=""checked""", html)
        Assert.DoesNotContain("value=""5"" checked", html)
        ' Two key icons, one for each of the table's two key fields.
        Assert.Equal(2, System.Text.RegularExpressions.Regex.Matches(html, "src=""Scripts/Key.gif""").Count)
        Assert.Contains("Gross Weight", html)
        ' The fields are refilled in place, not replaced.
        Assert.Same(fields, rep.SapFields)
        Assert.Equal(New String() {"[MATNR]", "[BRGEW]"}, IDs(rep.SapFields))
    End Sub

    <Fact>
    Public Sub IndexesWebEditorRefillsTheIndexes()
        Dim rep As Replicator = FieldsABC()
        ' Posting rows 1 and 2 should make B and C the index, dropping A.
        Dim html As String = EditOnTheWeb(rep, "Indexes", "1", "2")
        ' Row 0 (A, the starting index field) renders checked.
        Assert.Contains("value=""0"" checked=""checked""", html)
        ' The Indexes web editor renders no click script.
        Assert.DoesNotContain("onclick", html)
        Assert.Equal(New String() {"[B]", "[C]"}, IDs(rep.Indexes))
    End Sub

End Class
