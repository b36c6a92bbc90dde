''' <summary>
''' Keeps an ordered, name-keyed list of Field objects that describe one flat record and the byte
''' layout behind it. Add creates each field and gives it the list's connection, parameter or table
''' properties according to FieldType. For structure, parameter and table lists, Add also chains the
''' field's Offset, C1Offset, C2Offset and C4Offset from the entry at Count - 2, aligned by the new
''' field's data type. Offsets are computed only inside Add, so FieldType should be set before
''' fields are added; the FieldType and property setters copy later changes onto every field already
''' held. PrepareForExport writes all fields into an unmanaged buffer at their offsets, Value reads
''' the current table row back as bytes, and GetStackCollection picks out the modified or active
''' fields.
''' </summary>
Public Class Fields
    Implements IEnumerable

    ''' <summary>
    ''' Holds the fields keyed by name; the Item overloads, Remove and Exists pass their index or
    ''' key straight to it, and Clear replaces it with a new empty collection.
    ''' </summary>
    Private _fields As Collection
    Private _connectionProps As ConnectionProperties
    Private _parameterProps As ParameterProperties
    ''' <summary>
    ''' Structure is the default, so a list whose FieldType is never set gives each field its own
    ''' ParameterProperties and chains their offsets.
    ''' </summary>
    Private _fieldType As Field.FieldTypeEnum = Field.FieldTypeEnum.FieldTypeStructure
    Private _tableProps As TableProperties
    Private _providerColumnNames() As String = Split("Name,Value", ",")

    ''' <summary>
    ''' Clear runs first so _fields exists before any other call; parameter and table properties
    ''' stay Nothing until their setters are used.
    ''' </summary>
    Friend Sub New(ByVal connProps As ConnectionProperties)

        Clear()
        _connectionProps = connProps

    End Sub

    Default Public ReadOnly Property Item(ByVal indexKey As Integer) As Field

        Get
            Return _fields(indexKey)
        End Get

    End Property

    Default Public ReadOnly Property Item(ByVal indexKey As String) As Field

        Get
            Return _fields(indexKey)
        End Get

    End Property

    Public ReadOnly Property Count() As Integer

        Get
            Count = _fields.Count()
        End Get

    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator

        Return _fields.GetEnumerator()

    End Function

    Public ReadOnly Property Value() As Object

        Get

            Dim data() As Byte
            Dim itabRows As Integer
            Dim tempField As Field

            If Count > 0 Then
                tempField = _fields(Count - 1)
                ' The buffer is sized from where the field at index Count - 1 ends. For
                ' example, Offset 16 plus InternalLength 8 gives 24 bytes, ReDim data(23).
                ReDim data(tempField.Offset + tempField.InternalLength - 1)
                itabRows = Win32.ItFill(_tableProps.Handle)
                ' The position is checked against the count returned by ItFill, so valid rows run
                ' from 1 to itabRows; TableProps must already be set, and the line itself is then
                ' fetched by PhysicalPosition.
                If _tableProps.AbsolutePosition < 1 _
                Or _tableProps.AbsolutePosition > itabRows Then
                    Throw New ApplicationException("Invalid Row: " & _tableProps.AbsolutePosition & ".")
                End If
                ' Copies exactly data.Length bytes, the record size computed above, from the
                ' returned row pointer into the managed array.
                Runtime.InteropServices.Marshal.Copy(Win32.ItGetLine(_tableProps.Handle, _tableProps.PhysicalPosition), data, 0, data.Length)
                Return data
            Else
                Return Nothing
            End If

        End Get

    End Property

    Public Overloads Function Add(ByVal name As String) As Field

        ' Casting -1 to the enum gives a value that the dataType >= 0 test below skips, so the
        ' field keeps whatever data type Field starts with.
        Return Add(name, CType(-1, RfcDataTypeEnum), 0, 0, "")

    End Function

    Public Overloads Function Add(ByVal name As String, ByVal dataType As RfcDataTypeEnum) As Field

        Return Add(name, dataType, 0, 0, "")

    End Function

    Public Overloads Function Add(ByVal name As String, ByVal dataType As RfcDataTypeEnum, ByVal length As Integer) As Field

        Return Add(name, dataType, length, 0, "")

    End Function

    Public Overloads Function Add(ByVal name As String, ByVal dataType As RfcDataTypeEnum, ByVal length As Integer, ByVal decimals As Integer) As Field

        Return Add(name, dataType, length, decimals, "")

    End Function

    ''' <summary>
    ''' Creates a field under the given name. For structure, parameter and table lists, it also
    ''' places the field directly after the previous one in the record.
    ''' </summary>
    Public Overloads Function Add(ByVal name As String, ByVal dataType As RfcDataTypeEnum, ByVal length As Integer, ByVal decimals As Integer, ByVal defaultValue As String) As Field

        Dim tempField As New Field
        Dim tempField2 As Field

        tempField.FieldType = _fieldType
        ' Structure and function-call fields each get a new ParameterProperties, parameter fields
        ' share this list's object, and table fields share its TableProperties, so the setters
        ' below can later swap them on every field.
        Select Case _fieldType
            Case Field.FieldTypeEnum.FieldTypeStructure, Field.FieldTypeEnum.FieldTypeFunctionCall
                tempField.ParameterProps = New ParameterProperties
            Case Field.FieldTypeEnum.FieldTypeParameter
                tempField.ParameterProps = _parameterProps
            Case Field.FieldTypeEnum.FieldTypeTable
                tempField.TableProps = _tableProps
        End Select
        tempField.ConnectionProps = _connectionProps
        tempField.Name = name
        _fields.Add(name, tempField)
        Add = tempField
        ' A negative dataType or a length of 0 or less leaves the Field's own setting in place,
        ' while decimals and the default text are always assigned, even as 0 and an empty string.
        If dataType >= 0 Then
            tempField.DataType = dataType
        End If
        If length > 0 Then
            tempField.Length = length
        End If
        tempField.Decimals = decimals
        tempField.Default = defaultValue

        ' Function-call lists skip this block, so their fields keep whatever offsets Field starts
        ' with.
        Select Case _fieldType
            Case Field.FieldTypeEnum.FieldTypeStructure, Field.FieldTypeEnum.FieldTypeParameter, Field.FieldTypeEnum.FieldTypeTable
                If _fields.Count > 1 Then
                    tempField2 = _fields(_fields.Count - 2)
                    ' Each offset continues from where the entry at Count - 2 ends: if that entry
                    ' has Offset 5 and InternalLength 1, a new four-byte integer field starts at
                    ' 6, and AdjustOffset below raises it to 8.
                    tempField.Offset = tempField2.Offset + tempField2.InternalLength
                    tempField.C1Offset = tempField2.C1Offset + tempField2.C1Length
                    tempField.C2Offset = tempField2.C2Offset + tempField2.C2Length
                    tempField.C4Offset = tempField2.C4Offset + tempField2.C4Length
                    ' AdjustOffset takes its argument ByRef, and Visual Basic copies the result
                    ' back into each property passed; DataType was set above, so the alignment
                    ' follows the new field's type.
                    With tempField.DataTypeObject
                        .AdjustOffset(tempField.Offset)
                        .AdjustOffset(tempField.C1Offset)
                        .AdjustOffset(tempField.C2Offset)
                        .AdjustOffset(tempField.C4Offset)
                    End With
                Else
                    tempField.Offset = 0
                    tempField.C1Offset = 0
                    tempField.C2Offset = 0
                    tempField.C4Offset = 0
                End If
        End Select

    End Function

    Public Sub Remove(ByVal indexKey As Object)

        _fields.Remove(indexKey)

    End Sub

    Public Sub Clear()

        _fields = New Collection()

    End Sub

    ''' <summary>
    ''' Builds a new list on the same connection properties and re-adds each field by name, type and
    ''' length, then copies its layout and attributes.
    ''' </summary>
    Public Function Clone() As Fields

        Dim tempFields As New Fields(_connectionProps)
        Dim tempField, tempField2 As Field

        ' FieldType is set before the loop so that each Add below takes the same branch as in the
        ' source list.
        tempFields.FieldType = _fieldType
        For Each tempField In _fields
            tempField2 = tempFields.Add(tempField.Name, tempField.DataType, tempField.Length)
            ' Offset and InternalLength overwrite what Add just computed, so the copy keeps the
            ' source's values rather than recomputed ones.
            tempField2.InternalLength = tempField.InternalLength
            tempField2.Offset = tempField.Offset
            tempField2.Decimals = tempField.Decimals
            ' A field with nested Fields gets a recursive clone; a plain field's Value is copied
            ' only when Modified, so unmodified ones keep the new Field's own value.
            If tempField.Fields Is Nothing Then
                If tempField.Modified Then
                    tempField2.Value = tempField.Value
                End If
            Else
                tempField2.Fields = tempField.Fields.Clone
            End If
            tempField2.StructureName = tempField.StructureName
            tempField2.Default = tempField.Default
            tempField2.IsOptional = tempField.IsOptional
            tempField2.IsActive = tempField.IsActive
            tempField2.AutoRTrimValue = tempField.AutoRTrimValue
            tempField2.SetAllowMixedCase(tempField.AllowMixedCase)
            tempField2.SetIsKey(tempField.IsKey)
            tempField2.SetSapCheckTable(tempField.SapCheckTable)
            tempField2.SetSapDomainName(tempField.SapDomainName)
            tempField2.SetSapParameterID(tempField.SapParameterID)
            tempField2.SetSapRollName(tempField.SapRollName)
        Next

        Return tempFields

    End Function

    Public Function Exists(ByVal indexKey As Object) As Boolean

        Return _fields.Contains(indexKey)

    End Function

    ''' <summary>
    ''' This setter and those of FieldType, ParameterProps and TableProps store the value and push
    ''' it onto every field already in the list; changing FieldType this way does not recompute any
    ''' offsets.
    ''' </summary>
    Friend Property ConnectionProps() As ConnectionProperties

        Get
            Return _connectionProps
        End Get
        Set(ByVal Value As ConnectionProperties)
            Dim tempField As Field

            _connectionProps = Value
            For Each tempField In _fields
                tempField.ConnectionProps = _connectionProps
            Next
        End Set

    End Property

    Friend Property FieldType() As Field.FieldTypeEnum

        Get
            FieldType = _fieldType
        End Get
        Set(ByVal Value As Field.FieldTypeEnum)
            Dim tempField As Field

            _fieldType = Value
            For Each tempField In _fields
                tempField.FieldType = _fieldType
            Next
        End Set

    End Property

    Friend Property ParameterProps() As ParameterProperties

        Get
            ParameterProps = _parameterProps
        End Get
        Set(ByVal Value As ParameterProperties)
            Dim tempField As Field

            _parameterProps = Value
            For Each tempField In _fields
                tempField.ParameterProps = _parameterProps
            Next
        End Set

    End Property

    Friend Property TableProps() As TableProperties

        Get
            TableProps = _tableProps
        End Get
        Set(ByVal Value As TableProperties)
            Dim tempField As Field

            _tableProps = Value
            For Each tempField In _fields
                tempField.TableProps = _tableProps
            Next
        End Set

    End Property

    ''' <summary>
    ''' Writes every field into the unmanaged record, each at ptrValue plus its Offset, through its
    ''' data type's CopyMemory with InternalLength and Decimals; the caller's buffer must reach past
    ''' the end of the furthest field.
    ''' </summary>
    Friend Sub PrepareForExport(ByVal ptrValue As IntPtr)

        Dim tempField As Field
        Dim ptrToField As IntPtr

        For Each tempField In _fields
            ' The address is summed as Int64 so that pointers above the 32-bit range keep their
            ' full value.
            ptrToField = New IntPtr(ptrValue.ToInt64 + tempField.Offset)
            tempField.DataTypeObject.CopyMemory(ptrToField, tempField.Value, tempField.InternalLength, tempField.Decimals)
        Next

    End Sub

    ''' <summary>
    ''' Collects modified fields for structure lists and active fields for function-call lists;
    ''' mustStack starts False and is set only in those two cases, so parameter and table lists
    ''' return an empty ArrayList.
    ''' </summary>
    Friend Function GetStackCollection() As ArrayList

        Dim collectionToStack As New ArrayList
        Dim tempField As Field
        Dim mustStack As Boolean

        For Each tempField In _fields
            Select Case _fieldType
                Case Field.FieldTypeEnum.FieldTypeStructure
                    mustStack = tempField.Modified

                Case Field.FieldTypeEnum.FieldTypeFunctionCall
                    mustStack = tempField.IsActive
            End Select
            If mustStack Then
                collectionToStack.Add(tempField)
            End If
        Next

        Return collectionToStack

    End Function

End Class
