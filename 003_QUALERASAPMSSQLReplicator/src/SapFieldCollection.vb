''' <summary>
''' Keeps SapField objects in a hashtable keyed by field ID, so each ID can appear only once.
''' AddRange keys every item by its bracketed ID. Contains matches names loosely, but the indexer
''' needs the exact key.
''' </summary>
<Serializable()> _
Public Class SapFieldCollection
	Inherits System.Collections.DictionaryBase

	Public Function Add(ByVal fieldId As String, ByVal sapField As SapField) As SapField
		' A duplicate key makes the underlying Hashtable throw an ArgumentException.
		Me.Dictionary.Add(fieldId, sapField)
		Return sapField
	End Function

	Public Sub AddRange(ByVal fields As SapFieldArrayList)
		Dim item As SapField
		For Each item In fields
			Me.Add(item.ID, item)
		Next
	End Sub

	Public Function Remove(ByVal fieldId As String) As SapField
		Me.Dictionary.Remove(fieldId)
		Return Nothing

	End Function

	Default Public ReadOnly Property Item(ByVal fieldId As String) As SapField
		Get
			Return CType(Me.Dictionary.Item(fieldId), SapField)
		End Get
	End Property

	Public Overridable ReadOnly Property Values() As System.Collections.ICollection
		Get
			Return Me.InnerHashtable.Values
		End Get
	End Property

	Public Overridable ReadOnly Property Keys() As System.Collections.ICollection
		Get
			Return Me.InnerHashtable.Keys
		End Get
	End Property

	Public Function ToArray() As SapField()
		' Values come out in hashtable order, not insertion order, and an empty collection gives a
		' zero-length array.
		Dim arr As SapField() = New SapField(Me.Dictionary.Count - 1) {}
		Me.Dictionary.Values.CopyTo(arr, 0)
		Return arr
	End Function

	Public Function Contains(ByVal field As String) As Boolean
		Dim fld As String
		For Each fld In Me.Keys
			' Brackets are stripped and case is ignored on both sides. For example, key "[MatNr]"
			' matches "MATNR", even though Item("MATNR") would return Nothing.
			If fld.Replace("[", "").Replace("]", "").ToUpper = field.Replace("[", "").Replace("]", "").ToUpper Then
				Return True
			End If
		Next
		Return False
	End Function

End Class
