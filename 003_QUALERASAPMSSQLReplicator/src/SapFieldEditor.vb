''' <summary>
''' Supplies a modal dialog for editing a Replicator's selected fields from a property grid.
''' EditValue finds the Replicator that owns the property being edited. It fills SapFieldEditorForm
''' with that owner's structure, current selection and keys, and shows the form through the editor
''' service. It then calls RemoveFieldsFromIndexes on the owner before returning either the new or
''' the existing selection.
''' </summary>
<Serializable()> _
Public Class SapFieldEditor
	Inherits System.Drawing.Design.UITypeEditor

	''' <summary>
	''' OK returns the form's selected fields; any other result returns the owner's existing
	''' SapFields. A null context or provider, or an error, returns the value unchanged.
	''' </summary>
	Public Overloads Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
		Try
			Using f As SapFieldEditorForm = New SapFieldEditorForm

				Dim es As System.Windows.Forms.Design.IWindowsFormsEditorService = CType(provider.GetService(GetType(System.Windows.Forms.Design.IWindowsFormsEditorService)), System.Windows.Forms.Design.IWindowsFormsEditorService)

				If (Not context Is Nothing) And (Not provider Is Nothing) Then
					Dim instance As Object = context.Instance
					Dim owner As Replicator

					' When the grid wraps the object in a TypeDescriptor, the real owner of this
					' property is fetched. Otherwise the instance is cast directly, and an
					' instance that is not a Replicator throws into the outer handler.
					If TypeOf (instance) Is ComponentModel.TypeDescriptor Then
						owner = CType(CType(instance, ComponentModel.TypeDescriptor).GetPropertyOwner(context.PropertyDescriptor), Replicator)
					Else
						owner = CType(instance, Replicator)
					End If

					Try
						f.Fields = owner.GetSapStructure
						f.SelectedFields = owner.SapFields
						f.KeyFields = owner.GetKeys
						f.Replicator = owner
						es.ShowDialog(f)

						' Runs once the dialog closes, whatever its result, but is skipped if
						' loading or showing the form threw.
						owner.RemoveFieldsFromIndexes()
					Catch ex As Exception
						' The error is shown and execution continues, so the DialogResult check
						' below still runs.
						MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
					End Try

					If f.DialogResult = DialogResult.OK Then
						Return f.SelectedFields
					Else
						Return owner.SapFields
					End If
				End If
			End Using

		Catch ex As Exception
			System.Windows.Forms.Cursor.Current = Cursors.Default
			MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
		End Try

		Return value
	End Function

	Public Overloads Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
		' Modal makes the property grid show an ellipsis button that invokes EditValue.
		Return System.Drawing.Design.UITypeEditorEditStyle.Modal
	End Function
End Class
