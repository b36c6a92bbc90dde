'(internal) hashtable based collection
'Allows simultaneous access by string and int (field index)
Friend Class Collection
    Implements System.Collections.IEnumerable

    ''' <summary>
    ''' _col maps each key to its value; _colIndex keeps the same keys in insertion order, so every
    ''' add, remove and clear has to touch both or positions and lookups drift apart.
    ''' </summary>
    Private _col As System.Collections.Hashtable
    Private _colIndex As System.Collections.ArrayList

    Friend Sub New()
        Me._col = New System.Collections.Hashtable
        Me._colIndex = New System.Collections.ArrayList
    End Sub

    ''' <summary>
    ''' Copies the values into a new list in insertion order and enumerates that copy, so the caller
    ''' gets a fixed snapshot that later adds or removes do not change.
    ''' </summary>
    Public Overloads Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Dim result As New System.Collections.ArrayList
        For Each objIndex As Object In Me._colIndex
            result.Add(Me._col.Item(objIndex))
        Next
        Return result.GetEnumerator
    End Function

    Public Overloads Sub Add(ByVal key As String, ByVal value As Object)
        ' The key is uppercased, so later lookups by name ignore case. Because "abc" and "ABC" are
        ' the same key, Hashtable.Add throws on the second one before _colIndex changes, so the
        ' two stay in step.
        Me._col.Add(key.ToUpper, value)
        Me._colIndex.Add(key.ToUpper)
    End Sub

    Public Overloads Sub Add(ByVal key As Integer, ByVal value As Object)
        ' Integer keys are stored as given. Item(Integer) still reads by position, not by key:
        ' after Add("A", x) and Add(5, y), Item(1) returns y and Item(5) is out of range.
        Me._col.Add(key, value)
        Me._colIndex.Add(key)
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As Object
        Get
            Dim key As Object = Me._colIndex(index)
            Return Me._col(key)
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal name As String) As Object
        Get
            ' A name that was never added returns Nothing rather than throwing.
            Return Me._col(name.ToUpper)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return Me._col.Count
        End Get
    End Property

    ''' <summary>
    ''' The key is passed as given, not uppercased, so Contains("abc") is False for an entry added
    ''' as "abc", which is stored as "ABC".
    ''' </summary>
    Public Function Contains(ByVal key As Object) As Boolean
        Return Me._col.Contains(key)
    End Function

    Public Function ContainsKey(ByVal key As Object) As Boolean
        Return Me._col.ContainsKey(key)
    End Function

    Public Function ContainsValue(ByVal value As Object) As Boolean
        Return Me._col.ContainsValue(value)
    End Function

    ''' <summary>
    ''' The key is not uppercased here. Calling Remove with an Integer binds to the Integer overload
    ''' below and removes by position.
    ''' </summary>
    Public Overloads Sub Remove(ByVal key As Object)
        Me._col.Remove(key)
        Me._colIndex.Remove(key)
    End Sub

    Public Overloads Sub Remove(ByVal index As Integer)
        Dim key As Object = Me._colIndex(index)
        Me._col.Remove(key)
        Me._colIndex.RemoveAt(index)
    End Sub

    Public Sub Clear()
        Me._col.Clear()
        Me._colIndex.Clear()
    End Sub

    ''' <summary>
    ''' Keys and Values come straight from the Hashtable, so their order is not insertion order. Use
    ''' enumeration or Item(Integer) where order matters.
    ''' </summary>
    Public ReadOnly Property Keys() As System.Collections.ICollection
        Get
            Return Me._col.Keys
        End Get
    End Property

    Public ReadOnly Property Values() As System.Collections.ICollection
        Get
            Return Me._col.Values
        End Get
    End Property
End Class
