' Supplies two editors for a Replicator's Indexes property: a modal Windows Forms dialog and a web
' control. Both offer the replicator's SapFields as choices with the current Indexes preselected.
' The desktop editor returns the chosen list when the dialog ends with OK. The web editor builds
' its control in BeginEdit and passes the selection back in EndEdit, so BeginEdit must run first.
Imports System
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design
Imports System.Windows.Forms
Imports System.Web.UI
Imports QUALERA.Web.UI.ComponentModel

''' Public Class IndexesEditor
''' Purpose:    Contains the logic which allows user to edit the Replicator project 
''' SAP field indexes.
<Serializable()> _
Public Class IndexesEditor
	Inherits System.Drawing.Design.UITypeEditor


	Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
		Try
			Using frm As New SapFieldEditorForm
				Dim service As IWindowsFormsEditorService = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
				If (Not context Is Nothing) And (Not provider Is Nothing) Then
					Dim inst As Object = context.Instance
					Dim rep As Replicator
					' When the grid wraps the object in a QUALERA TypeDescriptor, the owning
					' Replicator is looked up through the edited property; otherwise the instance
					' itself is cast to Replicator.
					If TypeOf inst Is QUALERA.ComponentModel.TypeDescriptor Then
						rep = CType(CType(inst, QUALERA.ComponentModel.TypeDescriptor).GetPropertyOwner(context.PropertyDescriptor), Replicator)
					Else
						rep = CType(inst, Replicator)
					End If
					frm.ShowSelectAll = False
					frm.ShowDeselectAll = False
					frm.Fields = rep.SapFields
					' Preselecting the current indexes means an unchanged dialog shows the
					' existing choice.
					frm.SelectedFields = rep.Indexes
					frm.Replicator = rep
					service.ShowDialog(frm)
					If frm.DialogResult = DialogResult.OK Then
						Return (frm.SelectedFields)
					Else
						Return (rep.Indexes)
					End If
				End If
			End Using
		Catch ex As Exception
			' On any error the cursor is reset and the message shown, then control falls through
			' to return the incoming value.
			Cursor.Current = Cursors.Default
			System.Windows.Forms.MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
		End Try
		' Reached when context or provider is Nothing or after an error, so the property keeps its
		' old value.
		Return value
	End Function


	Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
		' Modal makes the property grid show a button that opens EditValue's dialog.
		Return UITypeEditorEditStyle.Modal
	End Function

End Class

Friend Class IndexesWebEditor
    Inherits UITypeEditorBase

    Private _replicator As Replicator
    Private _editor As SelectionEditorControl

    Public Overrides ReadOnly Property EditorControl() As System.Web.UI.Control
        Get
            Return _editor
        End Get
    End Property

    Public Overrides Sub BeginEdit()
        ' properties(1) declares two elements, indexes 0 and 1, one per displayed column.
        Dim properties(1) As QUALERA.Web.UI.ComponentModel.SelectionEditorFormColumnDescriptor

        Me.Text = "Indexes"

        _replicator = CType(PropertyOwner, Replicator)

        properties(0).ColumnHeader = "Name"
        properties(0).PropertyName = "ID"

        properties(1).ColumnHeader = "Description"
        properties(1).PropertyName = "Description"

        _editor = New SelectionEditorControl
        _editor.Width = System.Web.UI.WebControls.Unit.Percentage(100)
        ' All SapFields are listed as choices, with the replicator's Indexes as the starting
        ' selection.
        _editor.DataBind(_replicator.SapFields, _replicator.Indexes, properties)
        _editor.AllowSelectAll = False

        _editor.Text = "SAP Replicator Indexes"
        _editor.HelpUrl = "Help/PTAdmin_CSH.htm#SAPReplicator/ReplicatorSelectIndexes.htm"
    End Sub

    ''' <summary>
    ''' Nothing is passed back on cancel; only EndEdit hands the selection to the replicator's
    ''' lists.
    ''' </summary>
    Public Overrides Sub CancelEdit()
    End Sub

    Public Overrides Sub EndEdit()
        ' Depends on BeginEdit having set _editor and _replicator; without it both are Nothing.
        _editor.UpdateSelectedItems(_replicator.SapFields, _replicator.Indexes)
    End Sub

End Class
