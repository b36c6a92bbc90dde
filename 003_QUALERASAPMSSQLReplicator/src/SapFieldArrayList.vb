''' <summary>
''' List of SapField objects, found by field ID.
''' </summary>
<Serializable()> _
Public Class SapFieldArrayList
    Inherits ArrayList

    Public Overloads Function Contains(ByVal fieldId As String) As Boolean
        Dim field As SapField
        For Each field In Me
            If field.ID = fieldId Then
                Return True
            End If
        Next
        Return False
    End Function

End Class
