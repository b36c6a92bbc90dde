Imports System.Data

''' Public Class Replicator
''' Purpose:    One replication job: an SAP table copied into an SQL table, with the SAP
'''             fields it copies and the fields of its index.
<Serializable()> _
Public Class Replicator
    Inherits MarshalByRefObject

#Region " MEMBERS "
    Private _id As String
    Private _sapTable As String
    Private _sqlTable As String
    Private _allowNulls As Boolean
    ''' <summary>
    ''' Both lists start empty for a new job; a loaded job puts each index field into both lists as
    ''' one shared object.
    ''' </summary>
    Private _sapFields As New SapFieldArrayList
    Private _indexes As New SapFieldArrayList
    ''' <summary>
    ''' The logon is not serialized; SapConnection makes a new one on first use after
    ''' deserialization.
    ''' </summary>
    <NonSerialized()> Private _sapConnection As RFC.Connection
#End Region

#Region " CONSTRUCTORS "
    ''' <summary>
    ''' Loads the stored job with this ID, its fields and its index.
    ''' </summary>
    Public Sub New(ByVal ID As String)
        ' An ID over the size limit is refused before any query runs.
        Validator.CheckValueLength(ID, Factory.ID_TYPE_SIZE)
        _id = ID

        ' OleDb binds each ? by position, so the parameter names do not matter, only the order in
        ' which they are added.
        Dim cmd As New OleDbCommand("select [SapTable], [SqlTable], [AllowNulls] from saprReplicator where [ID] = ?")
        cmd.Parameters.AddWithValue("ID", ID)
        Dim job As DataTable = QUALERA.Data.SQLTools.ExecuteFillDataTable(cmd)
        ' An unknown ID is an ArgumentException, which the caller gets instead of an empty job.
        If job.Rows.Count = 0 Then
            Throw New ArgumentException("SAP Replicator '" & ID & "' does not exist.")
        End If
        _sapTable = job.Rows(0)("SapTable").ToString
        _sqlTable = job.Rows(0)("SqlTable").ToString
        _allowNulls = Convert.ToBoolean(job.Rows(0)("AllowNulls"))

        ' Sorting by Position keeps the fields in their stored order, and the index keeps the same
        ' relative order.
        cmd = New OleDbCommand("select [FieldID], [Length], [Description], [IsKey], [IsIndex] from saprReplicatorField where [ReplicatorID] = ? order by [Position]")
        cmd.Parameters.AddWithValue("ReplicatorID", ID)
        For Each row As DataRow In QUALERA.Data.SQLTools.ExecuteFillDataTable(cmd).Rows
            Dim field As New SapField(row("FieldID").ToString)
            field.Length = Convert.ToInt64(row("Length"))
            field.Description = row("Description").ToString
            field.IsKey = Convert.ToBoolean(row("IsKey"))
            _sapFields.Add(field)
            ' An index field is the same object as the one just added to the fields, so a later
            ' change to either is seen through both lists.
            If Convert.ToBoolean(row("IsIndex")) Then _indexes.Add(field)
        Next
    End Sub

    ''' <summary>
    ''' Jobs made this way do not allow nulls.
    ''' </summary>
    Public Sub New(ByVal ID As String, ByVal sapTable As String, ByVal sqlTable As String)
        Me.New(ID, sapTable, sqlTable, False)
    End Sub

    ''' <summary>
    ''' A new job reads nothing from the database; its field lists stay empty until filled.
    ''' </summary>
    Public Sub New(ByVal ID As String, ByVal sapTable As String, ByVal sqlTable As String, ByVal allowNulls As Boolean)
        Validator.CheckValueLength(ID, Factory.ID_TYPE_SIZE)
        _id = ID
        _sapTable = sapTable
        _sqlTable = sqlTable
        _allowNulls = allowNulls
    End Sub
#End Region

#Region " PROPERTIES "
    <ComponentModel.Order(0), _
     ComponentModel.DisplayName("ID", GetType(Replicator)), _
     ComponentModel.Description("Name of the replication job.", GetType(Replicator))> _
    Public ReadOnly Property ID() As String
        Get
            Return _id
        End Get
    End Property

    <ComponentModel.Order(1), _
     ComponentModel.DisplayName("SAP Table", GetType(Replicator)), _
     ComponentModel.Description("SAP table the rows are read from.", GetType(Replicator))> _
    Public ReadOnly Property SapTable() As String
        Get
            Return _sapTable
        End Get
    End Property

    <ComponentModel.Order(2), _
     ComponentModel.DisplayName("SQL Table", GetType(Replicator)), _
     ComponentModel.Description("SQL table the rows are written to.", GetType(Replicator))> _
    Public ReadOnly Property SqlTable() As String
        Get
            Return _sqlTable
        End Get
    End Property

    <ComponentModel.Order(3), _
     ComponentModel.DisplayName("Allow Nulls", GetType(Replicator)), _
     ComponentModel.Description("Whether the SQL columns allow nulls.", GetType(Replicator))> _
    Public ReadOnly Property AllowNulls() As Boolean
        Get
            Return _allowNulls
        End Get
    End Property

    ''' <summary>
    ''' Two editors are registered: a host that asks for a UITypeEditor gets the WinForms dialog,
    ''' and one that asks for UITypeEditorBase gets the web editor.
    ''' </summary>
    <ComponentModel.Order(4), _
     ComponentModel.DisplayName("Fields", GetType(Replicator)), _
     ComponentModel.Description("SAP fields that are replicated.", GetType(Replicator)), _
     System.ComponentModel.Editor(GetType(SapFieldEditor), GetType(System.Drawing.Design.UITypeEditor)), _
     System.ComponentModel.Editor(GetType(SapFieldWebEditor), GetType(QUALERA.Web.UI.ComponentModel.UITypeEditorBase))> _
    Public Property SapFields() As SapFieldArrayList
        Get
            Return _sapFields
        End Get
        Set(ByVal Value As SapFieldArrayList)
            ' Replacing the fields leaves Indexes as it was; RemoveFieldsFromIndexes brings it
            ' back in line.
            _sapFields = Value
        End Set
    End Property

    <ComponentModel.Order(5), _
     ComponentModel.DisplayName("Indexes", GetType(Replicator)), _
     ComponentModel.Description("SAP fields of the SQL table's index.", GetType(Replicator)), _
     System.ComponentModel.Editor(GetType(IndexesEditor), GetType(System.Drawing.Design.UITypeEditor)), _
     System.ComponentModel.Editor(GetType(IndexesWebEditor), GetType(QUALERA.Web.UI.ComponentModel.UITypeEditorBase))> _
    Public Property Indexes() As SapFieldArrayList
        Get
            Return _indexes
        End Get
        Set(ByVal Value As SapFieldArrayList)
            _indexes = Value
        End Set
    End Property

    ''' <summary>
    ''' The SAP logon, with the saved settings.
    ''' </summary>
    Friend ReadOnly Property SapConnection() As RFC.Connection
        Get
            ' Built on the first call, and its saved settings are loaded only then; later calls
            ' reuse the same connection.
            If _sapConnection Is Nothing Then
                _sapConnection = New RFC.Connection
                _sapConnection.LoadSettings()
            End If
            Return _sapConnection
        End Get
    End Property
#End Region

#Region " METHODS "
    ''' <summary>
    ''' The fields of the SAP table, as the SAP dictionary describes them.
    ''' </summary>
    Public Function GetSapStructure() As SapFieldArrayList
        Dim fields As New SapFieldArrayList
        ' Each call asks SAP for the structure named by the SAP table, so the logon must be open.
        For Each sapField As RFC.Field In SapConnection.Structures(_sapTable).Fields
            Dim field As New SapField(sapField.Name)
            field.Length = sapField.Length
            field.Description = sapField.Description
            field.IsKey = sapField.IsKey
            fields.Add(field)
        Next
        Return fields
    End Function

    ''' <summary>
    ''' The key fields of the SAP table.
    ''' </summary>
    Public Function GetKeys() As SapFieldCollection
        ' The whole structure is read on each call and only the key fields are kept; the MARA
        ' table in the tests gives two, MANDT and MATNR.
        Dim keyFields As New SapFieldArrayList
        For Each field As SapField In GetSapStructure()
            If field.IsKey Then keyFields.Add(field)
        Next
        Dim keys As New SapFieldCollection
        keys.AddRange(keyFields)
        Return keys
    End Function

    ''' <summary>
    ''' Drops the index fields that are no longer among the replicated fields.
    ''' </summary>
    Public Sub RemoveFieldsFromIndexes()
        ' Walking backwards means RemoveAt never moves an item not yet visited. Example: indexes
        ' A, B, C with fields A, C gives i = 2 (C kept), i = 1 (B removed) and i = 0 (A kept).
        For i As Integer = _indexes.Count - 1 To 0 Step -1
            ' The match is by ID, so an index field whose ID is still among the fields stays even
            ' if it is a different object.
            If Not _sapFields.Contains(CType(_indexes(i), SapField).ID) Then
                _indexes.RemoveAt(i)
            End If
        Next
    End Sub
#End Region

End Class
