' Wraps native internal tables behind a cursor-based record API. Table holds the line layout
' (Fields) and one TableProperties instance, which carries the native handle, a hand-kept record
' count, the 1-based cursor, the per-field modified flags and the sort map. Negative PositionEnum
' values mark before-first, after-last or unknown positions. The native table is created lazily on
' the first Add or Remove, sized by InternalLength, so Fields must be final before rows are added.
' Sorting never reorders native lines: it builds a position-to-line map that PhysicalPosition
' applies. Tables keeps the Table objects of one connection, copies them row by row in Clone and
' lists the active ones.
Option Strict On

Imports System.ComponentModel

'''<Summary>
'''Class used to create a table parameter to pass into the call command
'''</Summary>
Public Class Table
    Implements IList, IDisposable

    ''' <summary>
    ''' Negative sentinels, so they never collide with a real 1-based row; RecordCount's setter
    ''' falls back to -1 when the count drops below the cursor.
    ''' </summary>
    Enum PositionEnum
        PositionUnknown = -1
        PositionBOF = -2
        PositionEOF = -3
    End Enum

    ''' <summary>
    ''' Selects what Remove deletes: only the row under the cursor, or every row through the native
    ''' free call.
    ''' </summary>
    Enum AffectEnum
        AffectCurrent = 1
        AffectAll = 3
    End Enum

    ''' <indexer>Returns the value of the field in the given row for a Table</indexer>
    Default Public Overloads Property Item(ByVal row As Int32, ByVal fieldIndex As String) As Object
        Get
            ' Reads one field straight from native memory. row is a 1-based native line number;
            ' neither the cursor nor the sort map is applied, so after a Sort row 1 is still the
            ' first native line. The value starts at the line pointer plus field.Offset and is
            ' decoded by the field's data type object with its internal length and decimals.
            Dim tablePointer As IntPtr = _tableProps.Handle
            If tablePointer.Equals(IntPtr.Zero) Then
                Throw New ApplicationException("Invalid table handle.")
            End If

            Dim rowCount As Integer
            rowCount = Win32.ItFill(_tableProps.Handle)
            ' The bound comes from the native count, not RecordCount: with 5 native lines, 0 and 6
            ' both throw.
            If (row < 1) OrElse (row > rowCount) Then
                Throw New ApplicationException("Invalid Row: " & row & ".")
            End If

            Dim field As Field = _fields(fieldIndex)
            Dim dataTypeObj As IDataType = field.DataTypeObject
            tablePointer = Win32.ItGetLine(_tableProps.Handle, row)
            Dim fieldPointer As IntPtr = New IntPtr(tablePointer.ToInt64() + field.Offset)
            Return dataTypeObj.GetValue(fieldPointer, field.InternalLength, field.Decimals)
        End Get
        Set(ByVal Value As Object)
            ' Writes through ItGupLine rather than ItGetLine, converts Value with AssignValue and
            ' copies it into the field's slot. The field is flagged modified by name only, not by
            ' row, and TableProperties drops every flag on the next cursor move.
            Dim tablePointer As IntPtr = _tableProps.Handle
            If tablePointer.Equals(IntPtr.Zero) Then
                Throw New ApplicationException("Invalid table handle.")
            End If

            Dim rowCount As Integer
            rowCount = Win32.ItFill(_tableProps.Handle)
            If (row < 1) OrElse (row > rowCount) Then
                Throw New ApplicationException("Invalid Row: " & row & ".")
            End If

            Dim field As Field = _fields(fieldIndex)
            Dim dataTypeObj As IDataType = field.DataTypeObject
            tablePointer = Win32.ItGupLine(_tableProps.Handle, row)
            Dim fieldPointer As IntPtr = New IntPtr(tablePointer.ToInt64() + field.Offset)
            dataTypeObj.CopyMemory(fieldPointer, dataTypeObj.AssignValue(Value), field.InternalLength, field.Decimals)
            _tableProps.FieldModified(field.Name) = True
            field = Nothing
        End Set
    End Property

    ''' <Indexer>Returns the value of the field in the given row for a Table</Indexer>
    Default Public Overloads Property Item(ByVal row As Int32, ByVal fieldIndex As Int32) As Object
        Get
            ' Same as the string overload except the field is picked by its position in Fields;
            ' the bounds and offset arithmetic are identical.
            Dim tablePointer As IntPtr = _tableProps.Handle
            If tablePointer.Equals(IntPtr.Zero) Then
                Throw New ApplicationException("Invalid table handle.")
            End If

            Dim rowCount As Integer
            rowCount = Win32.ItFill(_tableProps.Handle)
            If (row < 1) OrElse (row > rowCount) Then
                Throw New ApplicationException("Invalid Row: " & row & ".")
            End If

            Dim field As Field = _fields(fieldIndex)
            Dim dataTypeObj As IDataType = field.DataTypeObject
            tablePointer = Win32.ItGetLine(_tableProps.Handle, row)
            Dim fieldPointer As IntPtr = New IntPtr(tablePointer.ToInt64() + field.Offset)
            Return dataTypeObj.GetValue(fieldPointer, field.InternalLength, field.Decimals)
        End Get
        Set(ByVal Value As Object)
            Dim tablePointer As IntPtr = _tableProps.Handle
            If tablePointer.Equals(IntPtr.Zero) Then
                Throw New ApplicationException("Invalid table handle.")
            End If

            Dim rowCount As Integer
            rowCount = Win32.ItFill(_tableProps.Handle)
            If (row < 1) OrElse (row > rowCount) Then
                Throw New ApplicationException("Invalid Row: " & row & ".")
            End If

            Dim field As Field = _fields(fieldIndex)
            Dim dataTypeObj As IDataType = field.DataTypeObject

            tablePointer = Win32.ItGupLine(_tableProps.Handle, row)
            Dim fieldPointer As IntPtr = New IntPtr(tablePointer.ToInt64() + field.Offset)
            dataTypeObj.CopyMemory(fieldPointer, dataTypeObj.AssignValue(Value), field.InternalLength, field.Decimals)
            _tableProps.FieldModified(field.Name) = True
            field = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Passed to Win32.ItCreate when the native table is first built, and used as the DataTable
    ''' name in CopyToDataTable.
    ''' </summary>
    Private _name As String


    '''<summary>
    '''Name of the Table?
    '''</summary>
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = CType(Value, String)
        End Set
    End Property

    '''<summary>
    '''Pointer to the connection properties object parent of 
    '''this table
    '''</summary>
    Private _connectionProps As ConnectionProperties
    ''' <summary>
    ''' Layout of one line; each field's Offset and InternalLength drive the pointer arithmetic in
    ''' Item and the line width in InternalLength.
    ''' </summary>
    Private _fields As Fields
    Private _structureName As String
    Private _isOptional As Boolean
    ''' <summary>
    ''' Cursor, count, handle, flags and sort map live here rather than in Table, and this same
    ''' instance is handed to _fields.
    ''' </summary>
    Private _tableProps As TableProperties
    ''' <summary>
    ''' Only tables with this flag set are returned by Tables.GetStackCollection.
    ''' </summary>
    Private _isActive As Boolean
    Private _filter As String
    ''' <summary>
    ''' Defaults to True; the setter pushes it to every field present at that moment.
    ''' </summary>
    Private _autoRTrimValues As Boolean
    ''' <Summary>
    ''' Track whether Dispose has been called.
    ''' </Summary>
    Private _disposed As Boolean = False


    ''' <summary>
    ''' Sets defaults before any rows exist: active, not optional, right-trimmed values, character
    ''' data mode, and Fields tagged as table fields sharing this table's TableProperties. No native
    ''' table is created here; Add or Remove does that on first use.
    ''' </summary>
    Friend Sub New(ByVal connProps As ConnectionProperties)
        _fields = New Fields(connProps)
        _fields.FieldType = Field.FieldTypeEnum.FieldTypeTable
        _isOptional = False
        _tableProps = New TableProperties
        _fields.TableProps = _tableProps
        _isActive = True
        _autoRTrimValues = True
        _tableProps.DataMode = DataModeEnum.DataModeAsChar
        _connectionProps = connProps
    End Sub

    Public Property Fields() As Fields
        Get
            Return _fields
        End Get
        Set(ByVal Value As Fields)
            ' A collection from another connection is rejected before anything changes; an
            ' accepted one is re-tagged as table fields and given this table's TableProperties.
            If Value.ConnectionProps Is _connectionProps Then
                _fields = Value
            Else
                Throw New ApplicationException("Fields from a different connection")
            End If
            _fields.FieldType = Field.FieldTypeEnum.FieldTypeTable
            _fields.TableProps = _tableProps
        End Set
    End Property

    Public Property RecordCount() As Integer
        Get
            Return _tableProps.RecordCount
        End Get
        Set(ByVal Value As Integer)
            ' If the new count falls below the cursor, the cursor becomes PositionUnknown:
            ' position 5 with the count set to 3 gives -1. The BOF and EOF sentinels are negative,
            ' so they are kept.
            _tableProps.RecordCount = Value
            If _tableProps.RecordCount < _tableProps.AbsolutePosition Then
                _tableProps.AbsolutePosition = Table.PositionEnum.PositionUnknown
            End If
        End Set
    End Property

    ''' <Summary>
    ''' Gets the length of the internal structure
    ''' </Summary>
    Public ReadOnly Property InternalLength() As Integer
        Get
            ' The line width is the last field's Offset plus its InternalLength, so it relies on
            ' the last field ending the line: offset 20 with length 10 gives 30. With no fields it
            ' is 0, and this width is what ItCreate receives.
            Dim field As Field
            If _fields.Count > 0 Then
                field = _fields(_fields.Count - 1)
                With field
                    Return .Offset + .InternalLength
                End With
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <Summary>
    ''' Gets or sets the structure name. If table is a 
    ''' part of a structure then structure name should be identical.
    ''' Making the string empty it's pretty much the same.
    ''' </Summary>
    Public Property StructureName() As String
        Get
            Return _structureName
        End Get
        Set(ByVal Value As String)
            _structureName = Value
        End Set
    End Property

    Enum DataModeEnum
        DataModeAsChar = 1
        DataModeAsNative = 2
    End Enum

    ''' <summary>
    ''' Stored in TableProperties; CopyToDataTable switches it to native for the export and restores
    ''' the previous mode afterward.
    ''' </summary>
    Public Property DataMode() As DataModeEnum
        Get
            Return _tableProps.DataMode
        End Get
        Set(ByVal Value As DataModeEnum)
            _tableProps.DataMode = CType(Value, DataModeEnum)
        End Set
    End Property

    Public Property IsOptional() As Boolean
        Get
            Return _isOptional
        End Get
        Set(ByVal Value As Boolean)
            _isOptional = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting a list such as "MATNR, ERSDA DESC" stores it trimmed and rebuilds the
    ''' position-to-line map at once; an unknown field throws. An empty string makes IsSorted False,
    ''' and the cursor is then used as the native line again.
    ''' </summary>
    Public Property Sort() As String
        Get
            Return _tableProps.SortFields
        End Get
        Set(ByVal Value As String)
            _tableProps.SortFields = Value
            _tableProps.ExecuteSort(_fields)
        End Set
    End Property

    Public Property Filter() As String
        Get
            Return _filter
        End Get
        Set(ByVal Value As String)
            _filter = Value
        End Set
    End Property

    ''' <summary>
    ''' Accepts 1..RecordCount or one of the three sentinels; 0, values below -3 and anything past
    ''' the count throw. With RecordCount 4, 5 throws and -2 is accepted. Each accepted assignment
    ''' also clears all modified flags in TableProperties.
    ''' </summary>
    Public Property AbsolutePosition() As Integer
        Get
            Return _tableProps.AbsolutePosition
        End Get
        Set(ByVal Value As Integer)
            If Value > _tableProps.RecordCount OrElse _
                    (Value < 1 AndAlso Value <> Table.PositionEnum.PositionBOF _
                    AndAlso Value <> Table.PositionEnum.PositionEOF _
                    AndAlso Value <> Table.PositionEnum.PositionUnknown) Then
                Throw New ApplicationException("Assigned AbsolutePosition out of range")
            End If
            _tableProps.AbsolutePosition = CType(Value, Table.PositionEnum)
        End Set
    End Property

    ''' <summary>
    ''' True past the last row, on the EOF marker, or when the position is unknown.
    ''' </summary>
    Public ReadOnly Property EOF() As Boolean
        Get
            Return RecordCount < _tableProps.AbsolutePosition OrElse _
                        _tableProps.AbsolutePosition = PositionEnum.PositionEOF OrElse _
                        _tableProps.AbsolutePosition = PositionEnum.PositionUnknown
        End Get
    End Property

    ''' <summary>
    ''' Every sentinel is &lt;= 0, so BOF is True for -1, -2 and -3 alike, including after MoveNext
    ''' has run off the end; only positions 1 and above give False.
    ''' </summary>
    Public ReadOnly Property BOF() As Boolean
        Get
            Return _tableProps.AbsolutePosition <= 0 OrElse _
                        _tableProps.AbsolutePosition = PositionEnum.PositionBOF OrElse _
                        _tableProps.AbsolutePosition = PositionEnum.PositionUnknown
        End Get
    End Property

    Public Property IsActive() As Boolean
        Get
            Return _isActive
        End Get
        Set(ByVal Value As Boolean)
            _isActive = Value
        End Set
    End Property

    Public Property AutoRTrimValues() As Boolean
        Get
            Return _autoRTrimValues
        End Get
        Set(ByVal Value As Boolean)
            _autoRTrimValues = Value
            ' Only fields already in the collection receive the flag, so it has to be set again
            ' after Fields is replaced.
            Dim field As Field
            For Each field In _fields
                field.AutoRTrimValue = _autoRTrimValues
            Next
        End Set
    End Property

    ''' <summary>
    ''' Appends a row holding only initial values.
    ''' </summary>
    Public Sub Add()
        Add(Nothing, Nothing)
    End Sub

    Public Sub Add(ByVal fieldList() As String)
        Add(fieldList, Nothing)
    End Sub

    ''' <summary>
    ''' ItCreate runs only while the handle is zero, so the line width is fixed by the Fields
    ''' present at the first Add or Remove.
    ''' </summary>
    Public Sub Add(ByVal fieldList() As String, ByVal values() As Object)
        Dim currentLine As IntPtr = _tableProps.Handle
        If currentLine.Equals(IntPtr.Zero) Then
            _tableProps.Handle = Win32.ItCreate(_name, Me.InternalLength, 0, 0)
        End If

        'Add the record to the table
        'The record is added to the end of table.
        currentLine = Win32.ItAppLine(_tableProps.Handle)
        ' RecordCount is kept by hand alongside the native append. The cursor then points at the
        ' new last row, which also clears all modified flags.
        _tableProps.RecordCount += 1

        'The cursor moves to the new record, the last one
        _tableProps.AbsolutePosition = _tableProps.RecordCount

        'In order to move the new record to the correct order
        'Execute the sort procedure after the new record is added
        If _tableProps.IsSorted Then _tableProps.ExecuteSort(_fields)

        'Assign initial value for every field of the table
        Dim field As Field
        ' Each field gets its type's initial value for its length and an empty modified flag, so a
        ' freshly added row reports no changes.
        For Each field In _fields
            With field
                .Value = .DataTypeObject.GetInitialValue(.Length)
                _tableProps.FieldModified(.Name) = False
            End With
        Next

        'Assign user value
        If fieldList IsNot Nothing AndAlso values IsNot Nothing Then
            Dim i As Integer
            ' fieldList and values are paired by index, so values needs at least as many entries
            ' as fieldList. Supplied values are not flagged modified either, and passing only one
            ' of the two arrays skips this step.
            For i = 0 To fieldList.Length - 1
                _fields(fieldList(i)).Value = values(i)
                _tableProps.FieldModified(fieldList(i)) = False
            Next
        End If
    End Sub

    ''' <summary>
    ''' Deletes the row under the cursor.
    ''' </summary>
    Public Sub Remove()
        Remove(Table.AffectEnum.AffectCurrent)
    End Sub

    Public Sub Remove(ByVal affectRecords As Table.AffectEnum)
        'Check if the table has been already created
        Dim currentLine As IntPtr = _tableProps.Handle
        If currentLine.Equals(IntPtr.Zero) Then
            _tableProps.Handle = Win32.ItCreate(_name, Me.InternalLength, 0, 0)
        End If

        Select Case affectRecords
            Case Table.AffectEnum.AffectCurrent
                ' The cursor must be on a real row; every sentinel is <= 0 and throws. The native
                ' line deleted is PhysicalPosition, so with a sort active the mapped line goes,
                ' not the line with the cursor's number.
                If _tableProps.AbsolutePosition <= 0 Then
                    Throw New ApplicationException("No current record to delete")
                End If

                'Remove current line
                Win32.ItDelLine(_tableProps.Handle, _tableProps.PhysicalPosition)
                _tableProps.RecordCount -= 1

                ' Afterwards the cursor steps back one row: deleting at position 3 leaves it on 2,
                ' while deleting row 1, or the last remaining row, leaves it at BOF.
                If _tableProps.RecordCount < 1 Then
                    _tableProps.AbsolutePosition = Table.PositionEnum.PositionBOF
                ElseIf _tableProps.AbsolutePosition > 1 Then
                    _tableProps.AbsolutePosition -= 1
                Else : _tableProps.AbsolutePosition = Table.PositionEnum.PositionBOF
                End If
            ' Frees all lines but leaves _tableProps.Handle as it is, so later Adds append to the
            ' same native table without calling ItCreate again.
            Case Table.AffectEnum.AffectAll
                'Remove all the records from the table
                Win32.ItFree(_tableProps.Handle)
                _tableProps.AbsolutePosition = Table.PositionEnum.PositionBOF
                _tableProps.RecordCount = 0
        End Select

        ' The map is rebuilt for the new set of rows. The numeric position is saved and written
        ' back through the property, which also clears the modified flags.
        If _tableProps.IsSorted Then
            Dim currentPos As Integer

            currentPos = _tableProps.AbsolutePosition
            _tableProps.ExecuteSort(_fields)
            _tableProps.AbsolutePosition = currentPos
        End If
    End Sub

    ''' <summary>
    ''' From the last row or beyond, the cursor goes to the EOF marker instead of RecordCount + 1.
    ''' </summary>
    Public Sub MoveNext()
        If _tableProps.AbsolutePosition >= _tableProps.RecordCount Then
            _tableProps.AbsolutePosition = Table.PositionEnum.PositionEOF
        Else : _tableProps.AbsolutePosition += 1
        End If
    End Sub

    ''' <summary>
    ''' From row 1, or from any sentinel, the cursor goes to the BOF marker.
    ''' </summary>
    Public Sub MovePrevious()
        If _tableProps.AbsolutePosition <= 1 Then
            _tableProps.AbsolutePosition = Table.PositionEnum.PositionBOF
        Else : _tableProps.AbsolutePosition -= 1
        End If
    End Sub

    ''' <summary>
    ''' Writes through TableProperties and so skips the range check in AbsolutePosition; the
    ''' modified flags are still cleared.
    ''' </summary>
    Public Sub MoveFirst()
        _tableProps.AbsolutePosition = 1
    End Sub

    ''' <summary>
    ''' On an empty table this sets 0, which BOF reports as True.
    ''' </summary>
    Public Sub MoveLast()
        _tableProps.AbsolutePosition = _tableProps.RecordCount
    End Sub

    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Int32) Implements System.Collections.ICollection.CopyTo
        'Not Implemented yet
        Throw New System.NotImplementedException()
    End Sub

    ''' <summary>
    ''' The record count, not the number of fields.
    ''' </summary>
    Public ReadOnly Property Count() As Int32 Implements System.Collections.ICollection.Count
        Get
            Return Me.RecordCount
        End Get
    End Property

    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return Nothing
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return Nothing
    End Function


    Public Function Add(ByVal value As Object) As Int32 Implements System.Collections.IList.Add
        'Not Implemented yet
        Throw New System.NotImplementedException()
    End Function

    ''' <summary>
    ''' Empties every row through Remove(AffectAll) and keeps the native handle.
    ''' </summary>
    Public Sub Clear() Implements System.Collections.IList.Clear
        Remove(Table.AffectEnum.AffectAll)
    End Sub

    Public Function Contains(ByVal value As Object) As Boolean Implements System.Collections.IList.Contains
        'Not Implemented yet
        Throw New System.NotImplementedException()
    End Function

    Public Function IndexOf(ByVal value As Object) As Int32 Implements System.Collections.IList.IndexOf
        'Not Implemented yet
        Throw New System.NotImplementedException()
    End Function

    Public Sub Insert(ByVal index As Int32, ByVal value As Object) Implements System.Collections.IList.Insert
        'Not Implemented yet
        Throw New System.NotImplementedException()
    End Sub

    Public ReadOnly Property IsFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.IList.IsReadOnly
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The zero-based list index becomes the 1-based cursor (index 0 gives row 1), and the shared
    ''' Fields collection is returned. An index at or past RecordCount, or below 0, throws from the
    ''' AbsolutePosition setter.
    ''' </summary>
    Default Public Overloads Property Item(ByVal index As Int32) As Object Implements System.Collections.IList.Item
        Get
            AbsolutePosition = index + 1
            'Return the Fields collection to go thru the fields
            Return Me.Fields
        End Get
        Set(ByVal Value As Object)
            'Not Implemented yet
            Throw New System.NotImplementedException()
        End Set
    End Property

    Public Sub Remove(ByVal value As Object) Implements System.Collections.IList.Remove
        'Not Implemented yet
    End Sub

    ''' <summary>
    ''' Uses the same zero-based to 1-based conversion as Item, so an out-of-range index throws
    ''' before anything is deleted.
    ''' </summary>
    Public Sub RemoveAt(ByVal index As Int32) Implements System.Collections.IList.RemoveAt
        AbsolutePosition = index + 1
        Remove(AffectEnum.AffectCurrent)
    End Sub

    Friend Property SAPStructureName() As String
        Get
            Return _tableProps.SAPStructureName
        End Get
        Set(ByVal Value As String)
            _tableProps.SAPStructureName = CType(Value, String)
        End Set
    End Property

    ''' <summary>
    ''' Keeps Table, its Fields and its TableProperties on one connection; Tables.ConnectionProps
    ''' calls this for each table.
    ''' </summary>
    Friend Property ConnectionProps() As ConnectionProperties
        Get
            Return _connectionProps
        End Get
        Set(ByVal Value As ConnectionProperties)
            _connectionProps = CType(Value, ConnectionProperties)
            _fields.ConnectionProps = _connectionProps
            _tableProps.ConnectionProps = _connectionProps
        End Set
    End Property

    ''' <summary>
    ''' Assignment goes through TableProperties.Handle, which frees and deletes any different
    ''' previous native table first.
    ''' </summary>
    Friend Property Handle() As IntPtr
        Get
            Return _tableProps.Handle
        End Get
        Set(ByVal Value As IntPtr)
            _tableProps.Handle = CType(Value, IntPtr)
        End Set
    End Property

    ''' <Summary>
    ''' Copies a row from another table to this table
    ''' </Summary>
    Friend Sub CopyRow(ByVal sourceTable As Table, ByVal row As Integer)
        ' The row is checked against this table's native count, not the source's, so the
        ' destination line must already exist; Tables.Clone calls Add before each CopyRow.
        ' ItCpyLine receives the source handle, the row, and this table's line pointer for that
        ' same row.
        Dim currentLine As IntPtr = _tableProps.Handle
        If currentLine.Equals(IntPtr.Zero) Then
            Throw New ApplicationException("Invalid table handle.")
        End If

        Dim rowCount As Integer
        rowCount = Win32.ItFill(_tableProps.Handle)
        If (row < 1) OrElse (row > rowCount) Then
            Throw New ApplicationException("Invalid Row: " & row & ".")
        End If

        Win32.ItCpyLine(sourceTable.Handle, row, Win32.ItGetLine(_tableProps.Handle, row))
    End Sub

    ''' <Summary>
    ''' Copies the current pointer from another table.
    ''' </Summary>
    Friend Sub CopyPointer(ByVal table As Table)
        Dim field As Field

        ' The position is copied first because the AbsolutePosition setter clears all flags. The
        ' flags are then copied by name, so every field name of this table must exist in the other
        ' table's Fields.
        _tableProps.AbsolutePosition = table.AbsolutePosition
        For Each field In _fields
            _tableProps.FieldModified(field.Name) = table.Fields(field.Name).Modified
        Next
    End Sub

    ''' <summary>
    ''' Exports every row into a new DataTable with one typed column per field, in Fields order, and
    ''' reads the rows by moving the cursor. The cursor and DataMode are restored in Finally even if
    ''' a conversion throws.
    ''' </summary>
    Public Function CopyToDataTable() As System.Data.DataTable
        'Create the table and the columns
        Dim tab As New System.Data.DataTable(Name)
        Dim currentPos As Integer = AbsolutePosition
        Dim currDataMode As DataModeEnum = DataMode
        DataMode = DataModeEnum.DataModeAsNative

        Try
            Dim field As Field
            For Each field In Me.Fields
                Dim col As System.Data.DataColumn
                col = tab.Columns.Add(field.Name)
                Dim dataType As QUALERA.SAP.RFC.RfcDataTypeEnum = field.DataType
                ' A TYPC field uses its ConvertToDataType, so a character field can be exported as
                ' another column type; every other field uses its own DataType.
                If field.DataType = QUALERA.SAP.RFC.RfcDataTypeEnum.TYPC Then dataType = field.ConvertToDataType

                ' TYPC and TYPNUM keep the field Length as MaxLength; TYPP maps to Decimal,
                ' TYPDATE to DateTime, TYPTIME to TimeSpan, TYPINT, TYPINT2 and TYPINT1 to Int32,
                ' Int16 and Byte, TYPFLOAT to Double and TYPX to a byte array; anything else
                ' becomes a length-limited string.
                Select Case dataType
                    Case QUALERA.SAP.RFC.RfcDataTypeEnum.TYPC
                        With col
                            .DataType = GetType(System.String)
                            .MaxLength = field.Length
                        End With
                    Case QUALERA.SAP.RFC.RfcDataTypeEnum.TYPNUM
                        With col
                            .DataType = GetType(System.String)
                            .MaxLength = field.Length
                        End With
                    Case QUALERA.SAP.RFC.RfcDataTypeEnum.TYPP
                        With col
                            .DataType = GetType(System.Decimal)
                        End With
                    Case QUALERA.SAP.RFC.RfcDataTypeEnum.TYPDATE
                        With col
                            .DataType = GetType(System.DateTime)
                        End With
                    Case QUALERA.SAP.RFC.RfcDataTypeEnum.TYPTIME
                        With col
                            .DataType = GetType(System.TimeSpan)
                        End With
                    Case QUALERA.SAP.RFC.RfcDataTypeEnum.TYPINT
                        With col
                            .DataType = GetType(System.Int32)
                        End With
                    Case QUALERA.SAP.RFC.RfcDataTypeEnum.TYPFLOAT
                        With col
                            .DataType = GetType(System.Double)
                        End With
                    Case QUALERA.SAP.RFC.RfcDataTypeEnum.TYPINT2
                        With col
                            .DataType = GetType(System.Int16)
                        End With
                    Case QUALERA.SAP.RFC.RfcDataTypeEnum.TYPINT1
                        With col
                            .DataType = GetType(System.Byte)
                        End With
                    Case QUALERA.SAP.RFC.RfcDataTypeEnum.TYPX
                        With col
                            .DataType = GetType(Byte())
                        End With
                    Case Else
                        With col
                            .DataType = GetType(System.String)
                            .MaxLength = field.Length
                        End With
                End Select
            Next

            currentPos = AbsolutePosition
            If Me.RecordCount > 0 Then
                Dim rowNumber As Integer
                For rowNumber = 1 To Me.RecordCount
                    Dim row As System.Data.DataRow
                    row = tab.NewRow

                    ' Moving the cursor clears the modified flags. Column x lines up with field x
                    ' because the columns were added in the same order.
                    AbsolutePosition = rowNumber
                    Dim x As Integer
                    For x = 0 To Me.Fields.Count - 1
                        ' A value that is already a TimeSpan is stored as is; otherwise it is
                        ' converted to a date-time and only its TimeOfDay is kept.
                        If tab.Columns(x).DataType.Equals(GetType(System.TimeSpan)) Then
                            If TypeOf Me.Fields(x).Value Is TimeSpan Then
                                row(x) = Me.Fields(x).Value
                            Else
                                row(x) = Convert.ToDateTime(Me.Fields(x).Value).TimeOfDay
                            End If
                        ElseIf tab.Columns(x).DataType.Equals(GetType(System.DateTime)) Then
                            ' Eight zeros, or an empty or blank string, become DateTime.MinValue;
                            ' Convert.ToDateTime would throw a FormatException on them.
                            If Me.Fields(x).Value.ToString = "00000000" OrElse _
                            Me.Fields(x).Value.ToString.Trim = "" Then
                                row(x) = DateTime.MinValue
                            Else
                                row(x) = Convert.ToDateTime(Me.Fields(x).Value)
                            End If
                        Else
                            'Put the data
                            row(x) = Me.Fields(x).Value
                        End If
                    Next

                    tab.Rows.Add(row)
                Next
            End If

            ' Marks every added row Unchanged, so the returned table starts with no pending
            ' changes.
            tab.AcceptChanges()
        Finally
            ' The saved position is written back only if it is still valid for the current
            ' RecordCount, since the setter would otherwise throw; a 0 left by MoveLast on an
            ' empty table is skipped.
            If (currentPos >= 1 AndAlso currentPos <= RecordCount) OrElse _
                currentPos = PositionEnum.PositionBOF OrElse _
                currentPos = PositionEnum.PositionEOF OrElse _
                currentPos = PositionEnum.PositionUnknown Then
                AbsolutePosition = currentPos
            End If
            DataMode = currDataMode
        End Try

        Return tab
    End Function

#Region "Dispose"
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Managed references are dropped only when disposing is True. The native table is released by
    ''' assigning IntPtr.Zero to TableProperties.Handle, whose setter frees and deletes it. A second
    ''' call does nothing to the table because _disposed is checked first.
    ''' </summary>
    Private Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me._disposed Then
            If disposing Then
                Me._name = Nothing
                Me._connectionProps = Nothing
                Me._fields = Nothing
                Me._structureName = Nothing
                Me._filter = Nothing
            End If

            ' Release unmanaged resources.
            If Not _tableProps Is Nothing Then
                If Not (_tableProps.Handle.Equals(IntPtr.Zero)) Then
                    _tableProps.Handle = IntPtr.Zero
                End If

                _tableProps = Nothing
            End If
        End If
        Me._disposed = True
    End Sub

#End Region

End Class


''' <summary>
''' Per-table state shared by Table and its Fields: native handle, hand-kept record count, cursor,
''' set of modified fields and the sort map.
''' </summary>
Class TableProperties
    'Pointer to the Header Area For this table
    Private _handle As IntPtr
    ''' <summary>
    ''' Starts at PositionUnknown (-1), so a new table reports both BOF and EOF.
    ''' </summary>
    Private _absolutePosition As Integer = -1
    Private _connectionProps As ConnectionProperties 'parent connection
    ''' <summary>
    ''' A field counts as modified while its name is a key here; the whole table is replaced by a
    ''' new, empty Hashtable on every cursor assignment.
    ''' </summary>
    Private _colModifiedFieldNames As Collections.Hashtable = New Collections.Hashtable
    Private _filter As String
    Private _sortFields As String = ""
    Private _recordCount As Integer
    Private _sortInProgress As Boolean
    ''' <summary>
    ''' Indexed by sorted position from 1 to RecordCount, with slot 0 unused; each entry is a native
    ''' line number. It stays Nothing until the first sort.
    ''' </summary>
    Private _absPos2SortedPos() As Integer
    Private _SAPStructureName As String
    Private _dataMode As Table.DataModeEnum

    Friend Property DataMode() As Table.DataModeEnum
        Get
            Return _dataMode
        End Get
        Set(ByVal Value As Table.DataModeEnum)
            _dataMode = Value
        End Set
    End Property

    Friend Property SortFields() As String
        Get
            Return Trim(_sortFields)
        End Get
        Set(ByVal Value As String)
            _sortFields = Trim(Value)
        End Set
    End Property

    Friend Property RecordCount() As Integer
        Get
            Return _recordCount
        End Get
        Set(ByVal Value As Integer)
            _recordCount = Value
        End Set
    End Property

    Friend Property SAPStructureName() As String
        Get
            Return _SAPStructureName
        End Get
        Set(ByVal Value As String)
            _SAPStructureName = CType(Value, String)
        End Set
    End Property

    ''' <summary>
    ''' Translates the cursor into a native line. When sorted and on a real row the map gives the
    ''' line (cursor 2 with map(2) = 1 yields 1). Sentinels, unsorted tables and the key-reading
    ''' pass of a sort get the raw position.
    ''' </summary>
    Friend ReadOnly Property PhysicalPosition() As Integer
        Get
            If Me.IsSorted And Convert.ToInt32(_absolutePosition) >= 1 And _
                        Not _sortInProgress Then
                Return _absPos2SortedPos(_absolutePosition)
            Else
                Return _absolutePosition
            End If
        End Get

    End Property

    ''' <summary>
    ''' False while ExecuteSort is collecting keys, which makes PhysicalPosition return unmapped
    ''' lines during that pass.
    ''' </summary>
    Friend ReadOnly Property IsSorted() As Boolean
        Get
            Return CType(_sortFields.Trim.Length > 0 And Not _sortInProgress, Boolean)
        End Get
    End Property

    Friend Property ConnectionProps() As ConnectionProperties
        Get
            Return _connectionProps
        End Get
        Set(ByVal Value As ConnectionProperties)
            _connectionProps = CType(Value, ConnectionProperties)
        End Set
    End Property

    ''' <summary>
    ''' Replacing a non-zero handle with a different value, IntPtr.Zero included, first frees the
    ''' lines and deletes the old native table; assigning the same handle again leaves it alone.
    ''' Dispose relies on this to release the table.
    ''' </summary>
    Friend Property Handle() As IntPtr
        Get
            Return _handle
        End Get
        Set(ByVal Value As IntPtr)
            'Free allocated memory
            If (Not _handle.Equals(IntPtr.Zero) AndAlso Not _handle.Equals(Value)) OrElse _
                (Not _handle.Equals(IntPtr.Zero) And value.Equals(IntPtr.Zero)) Then
                Win32.ItFree(_handle)
                Win32.ItDelete(_handle)
                _handle = IntPtr.Zero
            End If

            _handle = value
        End Set
    End Property

    ''' <summary>
    ''' Every assignment, even of the same value, discards all modified flags; ExecuteSort writes
    ''' _absolutePosition directly so it can move without losing them.
    ''' </summary>
    Friend Property AbsolutePosition() As Integer
        Get
            Return _absolutePosition
        End Get
        Set(ByVal Value As Integer)
            _absolutePosition = CType(Value, Integer)
            'Whenever the record pointer changes remove all the modified fields.
            _colModifiedFieldNames = New Collections.Hashtable
        End Set
    End Property

    ''' <summary>
    ''' Get is True only when the name is a key. Setting False removes the key, which is harmless
    ''' when it is absent because Hashtable.Remove ignores missing keys; a Nothing name makes
    ''' Hashtable throw.
    ''' </summary>
    Default Friend Property FieldModified(ByVal name As String) As Boolean
        Get
            Dim errorCode As Integer = 0
            Dim o As Object

            o = _colModifiedFieldNames.Item(name)
            Return o IsNot Nothing
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                _colModifiedFieldNames(name) = name
            Else 'Remove value
                _colModifiedFieldNames.Remove(name)
            End If
        End Set
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Orders the rows by the sort fields, e.g. "MATNR, ERSDA DESC": afterwards
    ''' _absPos2SortedPos(n) is the native row at position n. The cursor stays on its row.
    ''' </summary>
    Friend Sub ExecuteSort(ByRef objFields As Fields)
        ' Returns at once when the sort list is empty or a sort is already running. Otherwise
        ' every named field must exist, or AllSortFieldsExistInTable throws before anything
        ' changes.
        If Not IsSorted Then Return
        AllSortFieldsExistInTable(objFields, _sortFields)

        ' The native line under the cursor is remembered so it can be found again after sorting;
        ' if an earlier map covers the position, the position is translated through it.
        Dim position As Integer = _absolutePosition
        Dim currentRow As Integer = position
        If _absPos2SortedPos IsNot Nothing AndAlso position >= 1 AndAlso position < _absPos2SortedPos.Length Then currentRow = _absPos2SortedPos(position)
        ' Each comma-separated entry is trimmed and split on spaces: the first word is the field
        ' name, and the entry is descending only if its last word is DESC in any case. "MATNR,
        ' ERSDA DESC" gives MATNR ascending and ERSDA descending; a lone "MATNR" is ascending
        ' because its last word is the name itself.
        Dim names() As String = _sortFields.Split(","c)
        Dim descending(names.Length - 1) As Boolean
        For i As Integer = 0 To names.Length - 1
            Dim words() As String = names(i).Trim.Split(" "c)
            names(i) = words(0)
            descending(i) = words(words.Length - 1).ToUpper = "DESC"
        Next

        ' One key array per native line; with RecordCount 0 both arrays are empty and the map ends
        ' up holding only slot 0.
        Dim rows(_recordCount - 1) As Integer
        Dim keys(_recordCount - 1)() As Object
        ' While _sortInProgress is set, IsSorted is False and PhysicalPosition returns the raw
        ' cursor, so setting _absolutePosition to 1..n reads the native lines in order. Writing
        ' the field rather than the property keeps the modified flags, and Finally restores both
        ' values even if reading a value throws.
        _sortInProgress = True
        Try
            For row As Integer = 1 To _recordCount
                _absolutePosition = row
                rows(row - 1) = row
                keys(row - 1) = New Object(names.Length - 1) {}
                For i As Integer = 0 To names.Length - 1
                    keys(row - 1)(i) = objFields(names(i)).Value
                Next
            Next
        Finally
            _sortInProgress = False
            _absolutePosition = position
        End Try

        ' Compares key by key with Comparer.Default and negates the result for descending entries.
        ' Ties fall back to the native line number, so equal keys keep their original order even
        ' though Array.Sort is not stable.
        Array.Sort(rows, Function(a As Integer, b As Integer)
                             For i As Integer = 0 To names.Length - 1
                                 Dim c As Integer = Comparer.Default.Compare(keys(a - 1)(i), keys(b - 1)(i))
                                 If c <> 0 Then Return If(descending(i), -c, c)
                             Next
                             Return a.CompareTo(b)
                         End Function)
        ReDim _absPos2SortedPos(_recordCount)
        For n As Integer = 1 To _recordCount
            _absPos2SortedPos(n) = rows(n - 1)
            If position >= 1 AndAlso rows(n - 1) = currentRow Then _absolutePosition = n
        Next
    End Sub

    ''' <summary>
    ''' Uppercases the list, strips ASC and DESC, splits on commas and checks each trimmed name with
    ''' Fields.Exists, throwing on the first one that is missing; otherwise it returns True.
    ''' </summary>
    Private Function AllSortFieldsExistInTable(ByRef fields As Fields, ByRef sortFields As String) As Boolean
        'If the sort string contains several fields separated by comma
        'then has to split up the values in all the fields
        Dim s As String = _sortFields
        Dim strArray() As String
        Dim sortField As String
        Dim flag As Boolean = True

        'Removing any extra info
        s = s.ToUpper()
        s = s.Replace("ASC", "")
        s = s.Replace("DESC", "")
        strArray = s.Split(","c)
        For Each sortField In strArray
            If Not fields.Exists(sortField.Trim) Then
                flag = False
                Throw New ApplicationException("The column ['" & sortField & "] does not exist in the Table")
            End If
        Next

        Return flag
    End Function

    Private Sub ParseSortFields()
    End Sub

End Class


''' <summary>
''' Holds the Table objects created for one connection; Clone and GetStackCollection walk them in
''' collection order.
''' </summary>
Public Class Tables
    Implements IEnumerable

    Private _tables As New Collection
    Private _connectionProps As ConnectionProperties
    Friend Sub New(ByVal connProps As ConnectionProperties)
        _connectionProps = connProps
    End Sub

    ''' <summary>
    ''' Creates a Table on this collection's connection, names it, and adds it to _tables together
    ''' with that name.
    ''' </summary>
    Public Function Add(ByVal name As String) As Table
        Dim newTable As New Table(_connectionProps)

        With newTable
            .Name = name.ToString
        End With

        _tables.Add(name, newTable)

        Return newTable
    End Function

    Default Public ReadOnly Property Item(ByVal indexKey As String) As Table
        Get
            Return CType(_tables.Item(indexKey), Table)
        End Get
    End Property


    Default Public ReadOnly Property Item(ByVal indexKey As Int32) As Table
        Get
            Return CType(_tables.Item(indexKey), Table)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return _tables.Count
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return _tables.GetEnumerator
    End Function

    ''' <summary>
    ''' An Integer is passed on as an Integer and anything else is converted to a string key; unlike
    ''' Clear, the removed Table is not disposed.
    ''' </summary>
    Public Sub Remove(ByVal indexKey As Object)
        If TypeOf indexKey Is Integer Then _tables.Remove(CInt(indexKey)) Else _tables.Remove(CStr(indexKey))
    End Sub

    Public Function Contains(ByVal indexKey As Object) As Boolean
        Return _tables.ContainsKey(indexKey)
    End Function

    ''' <summary>
    ''' Each Table is disposed first, which releases its native table through
    ''' TableProperties.Handle, and only then is the collection emptied.
    ''' </summary>
    Public Sub Clear()
        For Each t As Table In _tables
            t.Dispose()
        Next
        _tables.Clear()
    End Sub

    Friend Property ConnectionProps() As ConnectionProperties
        Get
            Return _connectionProps
        End Get
        Set(ByVal Value As ConnectionProperties)
            ' Pushes the new connection into every table, which passes it on to that table's
            ' Fields and TableProperties.
            _connectionProps = Value
            Dim table As Table
            For Each table In _tables
                table.ConnectionProps = _connectionProps
            Next
        End Set
    End Property

    ''' <summary>
    ''' Fields are cloned and assigned before any row is added, because the first Add creates the
    ''' native table with the cloned InternalLength. Each Add appends line x, so CopyRow's check
    ''' against the new table's count passes before line x is copied. CopyPointer runs after all
    ''' rows because every Add moves the cursor and clears the flags, and AutoRTrimValues comes last
    ''' so it reaches every cloned field.
    ''' </summary>
    Friend Function Clone() As Tables
        Dim tab As Table
        Dim newTables As Tables
        Dim x As Integer
        newTables = New Tables(_connectionProps)

        For Each tab In _tables
            With newTables.Add(tab.Name)
                .Fields = tab.Fields.Clone
                .StructureName = tab.StructureName
                .IsOptional = tab.IsOptional
                .IsActive = tab.IsActive
                For x = 1 To tab.RecordCount
                    .Add()
                    .CopyRow(tab, x)
                Next
                .CopyPointer(tab)
                .AutoRTrimValues = tab.AutoRTrimValues
            End With
        Next

        Return newTables
    End Function

    ''' <summary>
    ''' Returns a new ArrayList with only the tables whose IsActive is set, in collection order; the
    ''' Table objects themselves are shared, not copied.
    ''' </summary>
    Friend Function GetStackCollection() As ArrayList
        Dim list As New ArrayList
        Dim t As Table

        For Each t In _tables
            If t.IsActive Then
                list.Add(t)
            End If
        Next

        Return list
    End Function

End Class
