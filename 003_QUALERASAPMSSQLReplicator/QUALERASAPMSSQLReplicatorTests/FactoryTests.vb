''' <summary>
''' Checks the job factory and the job store against the fresh database the base class builds. The
''' tests cover creating a job with its defaults and the ID length limit, loading a stored job with
''' its fields in order and its index sharing their objects, and the message raised when the
''' database cannot be reached. They also cover how SAP field IDs are bracketed and looked up, and
''' reading the SAP table's fields and keys through an open logon.
''' </summary>
Public Class FactoryTests
    Inherits JobStore

    <Fact>
    Public Sub CreateReplicatorMakesANewJob()
        Dim rep As Replicator = Jobs.CreateReplicator("JOB", "MARA")
        Assert.Equal("JOB", rep.ID)
        Assert.Equal("MARA", rep.SqlTable)
        Assert.False(rep.AllowNulls)
        rep = Jobs.CreateReplicator("JOB", "MARA", "Materials", True)
        Assert.Equal("Materials", rep.SqlTable)
        Assert.True(rep.AllowNulls)
        Assert.Equal("MARA", Jobs.CreateReplicator("JOB", "MARA", "Materials").SapTable)
        ' 129 characters is one over the limit of 128.
        Dim ex As ArgumentException = Assert.Throws(Of ArgumentException)(Function() Jobs.CreateReplicator(New String("J"c, 129), "MARA"))
        Assert.Equal("Maximum length allowed is 128.", ex.Message)
    End Sub

    <Fact>
    Public Sub StoredJobsAreLoadedWithTheirFieldsAndIndexes()
        Assert.Empty(Jobs.GetReplicators())
        ' Columns follow the loader's order: job, position, field ID, length, description, key
        ' flag, index flag; so MATNR is a key and index field and BRGEW is neither.
        Execute("insert into saprReplicator values ('MAT', 'MARA', 'Materials', 1), ('TXT', 'MAKT', 'Texts', 0);" &
                "insert into saprReplicatorField values ('MAT', 1, '[MATNR]', 18, 'Material', 1, 1), ('MAT', 2, '[BRGEW]', 13, 'Weight', 0, 0)")
        Dim rep As Replicator = Jobs.GetReplicator("MAT")
        Assert.Equal("Materials", rep.SqlTable)
        Assert.True(rep.AllowNulls)
        Assert.Equal(2, rep.SapFields.Count)
        Assert.Equal(13L, CType(rep.SapFields(1), SapField).Length)
        ' The index holds the very object in the field list, not a copy.
        Assert.Same(rep.SapFields(0), rep.Indexes(0))
        Assert.Equal(1, rep.Indexes.Count)
        Assert.Equal(New String() {"MAT", "TXT"}, Array.ConvertAll(Jobs.GetReplicators(), Function(r) r.ID))
        Assert.Throws(Of ArgumentException)(Function() Jobs.GetReplicator("NONE"))
    End Sub

    <Fact>
    Public Sub AnUnreachableDatabaseIsAValidationException()
        ' Pointing the database setting at a file that does not exist makes every query fail to
        ' connect.
        Environment.SetEnvironmentVariable("QUALERA_SQL_DB", IO.Path.Combine(Folder, "missing.db"))
        Dim ex As QUALERA.ValidationException = Assert.Throws(Of QUALERA.ValidationException)(Function() Jobs.GetReplicators())
        Assert.Equal("SAP Replicator: SQL Connectivity (Server Object is not Available).", ex.Message)
    End Sub

    <Fact>
    Public Sub SapFieldIdsAreBracketedAndFoundWithoutBrackets()
        ' The trailing space is dropped and the name is bracketed; an empty name is refused with
        ' ArgumentNullException.
        Assert.Equal("[MATNR]", Jobs.CreateSapField("MATNR ").ID)
        Assert.Throws(Of ArgumentNullException)(Function() Jobs.CreateSapField(""))
        Dim list As New SapFieldArrayList
        list.Add(Jobs.CreateSapField("MATNR"))
        Dim fields As New SapFieldCollection
        fields.AddRange(list)
        ' Lookup matches a name given without brackets and in another case.
        Assert.True(fields.Contains("matnr"))
        Assert.False(fields.Contains("MAKTX"))
    End Sub

    <Fact>
    Public Sub GetSapStructureAndGetKeysReadTheSapTable()
        Dim rep As Replicator = LoggedOn(Jobs.CreateReplicator("JOB", "MARA"))
        Dim fields As SapFieldArrayList = rep.GetSapStructure()
        Assert.Equal(6, fields.Count)
        Dim weight As SapField = CType(fields(5), SapField)
        Assert.Equal("[BRGEW]", weight.ID)
        Assert.Equal(13L, weight.Length)
        Assert.Equal("Gross Weight", weight.Description)
        Assert.False(weight.IsKey)
        Dim keys As SapFieldCollection = rep.GetKeys()
        Assert.Equal(2, keys.Count)
        Assert.True(keys.Contains("MANDT") AndAlso keys.Contains("MATNR"))
    End Sub

End Class
