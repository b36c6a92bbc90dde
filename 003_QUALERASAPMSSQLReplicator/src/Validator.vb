''' <summary>
''' Throws ArgumentException when a non-null string is longer than maxLen; Nothing always passes.
''' </summary>
<Serializable()> _
Friend Class Validator
    Friend Shared Sub CheckValueLength(ByVal value As String, ByVal maxLen As Integer)
        If Not (value Is Nothing) AndAlso value.Length > maxLen Then
            Throw New ArgumentException("Maximum length allowed is " + maxLen.ToString() + ".")
        End If
    End Sub
End Class
