' Describes remote structures field by field and registers each layout with the native RFC library
' so it gets a type handle. A Structures collection hands out Structure objects and, when
' AutoCreate is on, creates and defines a missing one the first time it is looked up.
' GetDefinition fills the Fields list in one of two ways. For a few known names it uses fixed
' layouts chosen by the first character of the partner system release; for any other name it reads
' the rows returned by a DDIF_FIELDINFO_GET call. It then copies types, offsets, lengths and
' decimals into a native element array and installs it. All objects share one
' ConnectionProperties, and setting it on the collection pushes it down to every stored structure
' and its fields.
Imports System
Imports System.Runtime.InteropServices
Imports System.Text

Public Class [Structure]
	''' <summary>
	''' The Fields list starts empty and is bound to the same ConnectionProperties object that the
	''' Fields setter later checks by reference.
	''' </summary>
	Friend Sub New(ByVal connProps as ConnectionProperties) 
		_fields = New Fields(connProps)
		_connectionProps = connProps
	End Sub

	Public Property Name() As String
		Get
			Return _name
		End Get
		Set(ByVal Value As String)
			_name = Value
		End Set
	End Property
	
	Public Property Fields() As Fields
		Get
			Return _fields
		End Get
		Set(ByVal Value As Fields)
			' Is compares references, so a Fields built for another ConnectionProperties object is
			' refused even if it describes the same system; only an accepted list gets the
			' structure FieldType marker.
			If Value.ConnectionProps Is _connectionProps Then
				_fields = Value
			Else
				Throw New ApplicationException("Fields from a different connection")
			End If				
			_fields.FieldType = Field.FieldTypeEnum.FieldTypeStructure
		End Set
	End Property
	
	''' <summary>
	''' Derives the buffer size from the last field in the list, e.g. a last field at offset 120
	''' with internal length 10 gives 130; this assumes the last field in list order also ends last
	''' in memory. With no fields the property returns the Integer default 0.
	''' </summary>
	Public ReadOnly Property InternalLength() As Integer
		Get
			Dim f As Field
			If _fields.Count > 0 Then
				f = _fields(_fields.Count - 1)
				InternalLength = f.Offset + f.InternalLength
			End If
		End Get
	End Property
	
	''' <summary>
	''' Only GetDefinition hands this field to the native install call, so before a definition has
	''' been installed it holds 0.
	''' </summary>
	Public ReadOnly Property TypeHandle() As Integer
		Get
			Return _typeHandle
		End Get
	End Property				
	
       ''' <summary>
       ''' Setting a new connection also rebinds the Fields list, so a Fields object created later
       ''' on the new connection still passes the reference check in the Fields setter.
       ''' </summary>
       Friend Property ConnectionProps() As ConnectionProperties
		Get
			Return _connectionProps
		End Get

		Set(ByVal Value As ConnectionProperties)
			_connectionProps = value
			_fields.ConnectionProps = _connectionProps
		End Set
	End Property
	
	''' <summary>
	''' Appends fields to the current list and then installs the result; since nothing is cleared
	''' first, it expects an empty Fields, as Structures.Item provides. A nonzero return from the
	''' native install raises RFCException with the connection's attributes and code page
	''' dictionary.
	''' </summary>
	Friend Sub GetDefinition()
		Dim i As Integer
		Dim errorCode As Integer
		Dim unicode1 As Byte()
		Dim fieldInfoRfc As RFC

		' Only the names listed here get a layout built locally without a remote call; every other
		' name is looked up through DDIF_FIELDINFO_GET in Case Else.
		Select Case _name
			Case "RFC_FINT_P"   'parameter info structure
				' Compares the first character of the trimmed release case-insensitively. A
				' release starting with "7" or "6" takes this branch with OPTIONAL, one starting
				' with "4" or "5" takes the next branch, and one starting with "3" falls to the
				' last branch with 10-character TABNAME and FIELDNAME. An empty release makes
				' Substring throw.
				If String.Compare(_connectionProps.Attributes.PartnerSystemRelease.Trim().Substring(0,1),"6",True, System.Globalization.CultureInfo.InvariantCulture)>=0 Then
					_fields.Add("PARAMCLASS", RfcDataTypeEnum.TYPC,1)
					_fields.Add("PARAMETER",  RfcDataTypeEnum.TYPC,30)
					_fields.Add("TABNAME",    RfcDataTypeEnum.TYPC,30)
					_fields.Add("FIELDNAME",  RfcDataTypeEnum.TYPC,30)
					_fields.Add("EXID",       RfcDataTypeEnum.TYPC,1)
					_fields.Add("POSITION",   RfcDataTypeEnum.TYPNUM,4)
					_fields.Add("OFFSET",     RfcDataTypeEnum.TYPNUM,6)
					_fields.Add("INTLENGTH",  RfcDataTypeEnum.TYPNUM,6)
					_fields.Add("DECIMALS",   RfcDataTypeEnum.TYPNUM,6)
					_fields.Add("DEFAULT",    RfcDataTypeEnum.TYPC,21)
					_fields.Add("PARAMTEXT",  RfcDataTypeEnum.TYPC,79)
					_fields.Add("OPTIONAL",  RfcDataTypeEnum.TYPC,1)
				Elseif String.Compare(_connectionProps.Attributes.PartnerSystemRelease.Trim().Substring(0,1),"4",True, System.Globalization.CultureInfo.InvariantCulture)>=0 Then
					_fields.Add("PARAMCLASS", RfcDataTypeEnum.TYPC,1)
					_fields.Add("PARAMETER",  RfcDataTypeEnum.TYPC,30)
					_fields.Add("TABNAME",    RfcDataTypeEnum.TYPC,30)
					_fields.Add("FIELDNAME",  RfcDataTypeEnum.TYPC,30)
					_fields.Add("EXID",       RfcDataTypeEnum.TYPC,1)
					_fields.Add("POSITION",   RfcDataTypeEnum.TYPNUM,4)
					_fields.Add("OFFSET",     RfcDataTypeEnum.TYPNUM,6)
					_fields.Add("INTLENGTH",  RfcDataTypeEnum.TYPNUM,6)
					_fields.Add("DECIMALS",   RfcDataTypeEnum.TYPNUM,6)
					_fields.Add("DEFAULT",    RfcDataTypeEnum.TYPC,21)
					_fields.Add("PARAMTEXT",  RfcDataTypeEnum.TYPC,79)
				Else
					_fields.Add("PARAMCLASS", RfcDataTypeEnum.TYPC,1)
					_fields.Add("PARAMETER",  RfcDataTypeEnum.TYPC,30)
					_fields.Add("TABNAME",    RfcDataTypeEnum.TYPC,10)
					_fields.Add("FIELDNAME",  RfcDataTypeEnum.TYPC,10)
					_fields.Add("EXID",       RfcDataTypeEnum.TYPC,1)
					_fields.Add("POSITION",   RfcDataTypeEnum.TYPNUM,4)
					_fields.Add("OFFSET",     RfcDataTypeEnum.TYPNUM,6)
					_fields.Add("INTLENGTH",  RfcDataTypeEnum.TYPNUM,6)
					_fields.Add("DECIMALS",   RfcDataTypeEnum.TYPNUM,6)
					_fields.Add("DEFAULT",    RfcDataTypeEnum.TYPC,21)
					_fields.Add("PARAMTEXT",  RfcDataTypeEnum.TYPC,79)
				End If

			' This layout is the same for every release.
			Case "RFC_FLDS_P"   'field info
				_fields.Add("TABNAME",    RfcDataTypeEnum.TYPC,30)
				_fields.Add("FIELDNAME",  RfcDataTypeEnum.TYPC,30)
				_fields.Add("POSITION",   RfcDataTypeEnum.TYPNUM,4)
				_fields.Add("OFFSET",     RfcDataTypeEnum.TYPNUM,6)
				_fields.Add("INTLENGTH",  RfcDataTypeEnum.TYPNUM,6)
				_fields.Add("DECIMALS",   RfcDataTypeEnum.TYPNUM,6)
				_fields.Add("EXID",       RfcDataTypeEnum.TYPC,1)
			
			Case "DFIES"
				' Releases from "4" on get 30-character name fields and the extra trailing fields
				' F4AVAILABL through LFIELDNAME; older ones get 10-character names and end at
				' DYNPFLD.
				If String.Compare(_connectionProps.Attributes.PartnerSystemRelease.Trim().Substring(0,1),"4",True, System.Globalization.CultureInfo.InvariantCulture)>=0 Then
					_fields.Add("TABNAME",    RfcDataTypeEnum.TYPC,30)
					_fields.Add("FIELDNAME",  RfcDataTypeEnum.TYPC,30)
					_fields.Add("LANGU",      RfcDataTypeEnum.TYPC,1)
					_fields.Add("POSITION",   RfcDataTypeEnum.TYPNUM,4)
					_fields.Add("OFFSET",     RfcDataTypeEnum.TYPNUM,6)
					_fields.Add("DOMNAME",    RfcDataTypeEnum.TYPC,30)
					_fields.Add("ROLLNAME",  RfcDataTypeEnum.TYPC,30)
					_fields.Add("CHECKTABLE",  RfcDataTypeEnum.TYPC,30)
					_fields.Add("LENG",       RfcDataTypeEnum.TYPNUM,6)
					_fields.Add("INTLEN",     RfcDataTypeEnum.TYPNUM,6)
					_fields.Add("OUTPUTLEN",  RfcDataTypeEnum.TYPNUM,6)
					_fields.Add("DECIMALS",   RfcDataTypeEnum.TYPNUM,6)
					_fields.Add("DATATYPE",   RfcDataTypeEnum.TYPC,4)
					_fields.Add("INTTYPE",    RfcDataTypeEnum.TYPC,1)
					_fields.Add("REFTABLE",  RfcDataTypeEnum.TYPC,30)
					_fields.Add("REFFIELD",  RfcDataTypeEnum.TYPC,30)
					_fields.Add("PRECFIELD",  RfcDataTypeEnum.TYPC,30)
					_fields.Add("AUTHORID",   RfcDataTypeEnum.TYPC,3)
					_fields.Add("MEMORYID",    RfcDataTypeEnum.TYPC,20)
					_fields.Add("LOGFLAG",    RfcDataTypeEnum.TYPC,1)
					_fields.Add("MASK",  RfcDataTypeEnum.TYPC,20)
					_fields.Add("MASKLEN",    RfcDataTypeEnum.TYPNUM,4)
					_fields.Add("CONVEXIT",   RfcDataTypeEnum.TYPC,5)
					_fields.Add("HEADLEN",   RfcDataTypeEnum.TYPNUM,2)
					_fields.Add("SCRLEN1",    RfcDataTypeEnum.TYPNUM,2)
					_fields.Add("SCRLEN2",    RfcDataTypeEnum.TYPNUM,2)
					_fields.Add("SCRLEN3",   RfcDataTypeEnum.TYPNUM,2)
					_fields.Add("FIELDTEXT", RfcDataTypeEnum.TYPC,60) 
					_fields.Add("REPTEXT",    RfcDataTypeEnum.TYPC,55) 
					_fields.Add("SCRTEXT_S",RfcDataTypeEnum.TYPC,10)
					_fields.Add("SCRTEXT_M", RfcDataTypeEnum.TYPC,20)
					_fields.Add("SCRTEXT_L",  RfcDataTypeEnum.TYPC,40)
					_fields.Add("KEYFLAG",    RfcDataTypeEnum.TYPC,1)
					_fields.Add("LOWERCASE",  RfcDataTypeEnum.TYPC,1)
					_fields.Add("MAC",   RfcDataTypeEnum.TYPC,1)
					_fields.Add("GENKEY",     RfcDataTypeEnum.TYPC,1)
					_fields.Add("NOFORKEY",   RfcDataTypeEnum.TYPC,1)
					_fields.Add("VALEXI",    RfcDataTypeEnum.TYPC,1)
					_fields.Add("NOAUTHCH",   RfcDataTypeEnum.TYPC,1)
					_fields.Add("SIGN",       RfcDataTypeEnum.TYPC,1)
					_fields.Add("DYNPFLD",    RfcDataTypeEnum.TYPC,1)
					_fields.Add("F4AVAILABL",    RfcDataTypeEnum.TYPC,1)
					_fields.Add("COMPTYPE",    RfcDataTypeEnum.TYPC,1)
					_fields.Add("LFIELDNAME",   RfcDataTypeEnum.TYPC,132)								
				Else
					_fields.Add("TABNAME",    RfcDataTypeEnum.TYPC,10)
					_fields.Add("FIELDNAME",  RfcDataTypeEnum.TYPC,10)
					_fields.Add("LANGU",      RfcDataTypeEnum.TYPC,1)
					_fields.Add("POSITION",   RfcDataTypeEnum.TYPNUM,4)
					_fields.Add("OFFSET",     RfcDataTypeEnum.TYPNUM,6)
					_fields.Add("DOMNAME",    RfcDataTypeEnum.TYPC,10)
					_fields.Add("ROLLNAME",  RfcDataTypeEnum.TYPC,10)
					_fields.Add("CHECKTABLE",  RfcDataTypeEnum.TYPC,10)
					_fields.Add("LENG",       RfcDataTypeEnum.TYPNUM,6)
					_fields.Add("INTLEN",     RfcDataTypeEnum.TYPNUM,6)
					_fields.Add("OUTPUTLEN",  RfcDataTypeEnum.TYPNUM,6)
					_fields.Add("DECIMALS",   RfcDataTypeEnum.TYPNUM,6)
					_fields.Add("DATATYPE",   RfcDataTypeEnum.TYPC,4)
					_fields.Add("INTTYPE",    RfcDataTypeEnum.TYPC,1)
					_fields.Add("REFTABLE",  RfcDataTypeEnum.TYPC,10)
					_fields.Add("REFFIELD",  RfcDataTypeEnum.TYPC,10)
					_fields.Add("PRECFIELD",  RfcDataTypeEnum.TYPC,10)
					_fields.Add("AUTHORID",   RfcDataTypeEnum.TYPC,3)
					_fields.Add("MEMORYID",    RfcDataTypeEnum.TYPC,3)
					_fields.Add("LOGFLAG",    RfcDataTypeEnum.TYPC,1)
					_fields.Add("MASK",  RfcDataTypeEnum.TYPC,20)
					_fields.Add("MASKLEN",    RfcDataTypeEnum.TYPNUM,4)
					_fields.Add("CONVEXIT",   RfcDataTypeEnum.TYPC,5)
					_fields.Add("HEADLEN",   RfcDataTypeEnum.TYPNUM,2)
					_fields.Add("SCRLEN1",    RfcDataTypeEnum.TYPNUM,2)
					_fields.Add("SCRLEN2",    RfcDataTypeEnum.TYPNUM,2)
					_fields.Add("SCRLEN3",   RfcDataTypeEnum.TYPNUM,2)
					_fields.Add("FIELDTEXT", RfcDataTypeEnum.TYPC,60) 
					_fields.Add("REPTEXT",    RfcDataTypeEnum.TYPC,55) 
					_fields.Add("SCRTEXT_S",RfcDataTypeEnum.TYPC,10)
					_fields.Add("SCRTEXT_M", RfcDataTypeEnum.TYPC,20)
					_fields.Add("SCRTEXT_L",  RfcDataTypeEnum.TYPC,40)
					_fields.Add("KEYFLAG",    RfcDataTypeEnum.TYPC,1)
					_fields.Add("LOWERCASE",  RfcDataTypeEnum.TYPC,1)
					_fields.Add("MAC",   RfcDataTypeEnum.TYPC,1)
					_fields.Add("GENKEY",     RfcDataTypeEnum.TYPC,1)
					_fields.Add("NOFORKEY",   RfcDataTypeEnum.TYPC,1)
					_fields.Add("VALEXI",    RfcDataTypeEnum.TYPC,1)
					_fields.Add("NOAUTHCH",   RfcDataTypeEnum.TYPC,1)
					_fields.Add("SIGN",       RfcDataTypeEnum.TYPC,1)
					_fields.Add("DYNPFLD",    RfcDataTypeEnum.TYPC,1)
				End If
			Case "X030L"
				If String.Compare(_connectionProps.Attributes.PartnerSystemRelease.Trim().Substring(0,1),"4",True, System.Globalization.CultureInfo.InvariantCulture)>=0 Then
					_fields.Add("TABNAME",    RfcDataTypeEnum.TYPC,30)
					_fields.Add("DBASE",          RfcDataTypeEnum.TYPC,1)
					_fields.Add("UUID",     RfcDataTypeEnum.TYPX,16)
					_fields.Add("CRSTAMP",    RfcDataTypeEnum.TYPC,14)
					_fields.Add("ABSTAMP",    RfcDataTypeEnum.TYPC,14)
					_fields.Add("DYSTAMP",    RfcDataTypeEnum.TYPC,14)
					_fields.Add("FLDCNT",     RfcDataTypeEnum.TYPX,2)
					' Left takes the untrimmed first character and uses VB string comparison,
					' unlike the trimmed String.Compare above; from "6" on TABLEN widens from 2 to
					' 4 bytes and KEYLEN from 1 to 2.
					If Left(_connectionProps.Attributes.PartnerSystemRelease,1) < "6" Then
						_fields.Add("TABLEN",     RfcDataTypeEnum.TYPX,2)
						_fields.Add("KEYCNT",     rfcDataTypeEnum.TYPX,1)
						_fields.Add("KEYLEN",     rfcDataTypeEnum.TYPX,1)
					Else
						_fields.Add("TABLEN",     RfcDataTypeEnum.TYPX,4)
						_fields.Add("KEYCNT",     rfcDataTypeEnum.TYPX,1)
						_fields.Add("KEYLEN",     rfcDataTypeEnum.TYPX,2)
					End If
					_fields.Add("CLPOS",      RfcDataTypeEnum.TYPX,1)
					_fields.Add("TABTYPE",    RfcDataTypeEnum.TYPC,1)
					_fields.Add("TABFORM",    RfcDataTypeEnum.TYPC,1)
					_fields.Add("REFNAME",  RfcDataTypeEnum.TYPC,30)
					_fields.Add("FLAGBYTE",    RfcDataTypeEnum.TYPX,1)
					_fields.Add("EXROUT",  RfcDataTypeEnum.TYPX,1)
					_fields.Add("FLAG3",    RfcDataTypeEnum.TYPX,1)
					_fields.Add("FLAG4",  RfcDataTypeEnum.TYPX,1)
					_fields.Add("FLAG5",  RfcDataTypeEnum.TYPX,1)
					_fields.Add("FLAG6",  RfcDataTypeEnum.TYPX,1)
					_fields.Add("BUFSTATE",  RfcDataTypeEnum.TYPC,1)
					_fields.Add("BUFPARM", RfcDataTypeEnum.TYPX,2)
					_fields.Add("ALIGN",	  RfcDataTypeEnum.TYPX,1)
					_fields.Add("POINTERLG",  RfcDataTypeEnum.TYPX,1)
					_fields.Add("UNICODELG",  RfcDataTypeEnum.TYPX,1)
					' COMPCNT and LEAFCNT are appended after UNICODELG only for releases starting
					' at "6" or later.
					If Left(_connectionProps.Attributes.PartnerSystemRelease,1) >= "6" Then        
						_fields.Add("COMPCNT",    RfcDataTypeEnum.TYPX,2)
						_fields.Add("LEAFCNT",    RfcDataTypeEnum.TYPX,2)
					End If
				Else
					' Releases before "4" have no UUID, FLAG3 to FLAG6, POINTERLG or UNICODELG,
					' put FLAGBYTE before REFNAME and place DBASE last instead of second.
					_fields.Add("TABNAME",    RfcDataTypeEnum.TYPC,10)
					_fields.Add("CRSTAMP",    RfcDataTypeEnum.TYPC,14)
					_fields.Add("ABSTAMP",    RfcDataTypeEnum.TYPC,14)
					_fields.Add("DYSTAMP",    RfcDataTypeEnum.TYPC,14)
					_fields.Add("FLDCNT",     RfcDataTypeEnum.TYPX,2)
					_fields.Add("TABLEN",     RfcDataTypeEnum.TYPX,2)
					_fields.Add("KEYCNT",     rfcDataTypeEnum.TYPX,1)
					_fields.Add("KEYLEN",     rfcDataTypeEnum.TYPX,1)
					_fields.Add("CLPOS",      RfcDataTypeEnum.TYPX,1)
					_fields.Add("TABTYPE",    RfcDataTypeEnum.TYPC,1)
					_fields.Add("TABFORM",    RfcDataTypeEnum.TYPC,1)
					_fields.Add("FLAGBYTE",    RfcDataTypeEnum.TYPX,1)
					_fields.Add("REFNAME",  RfcDataTypeEnum.TYPC,10)
					_fields.Add("EXROUT",  RfcDataTypeEnum.TYPX,1)
					_fields.Add("BUFSTATE",  RfcDataTypeEnum.TYPC,1)
					_fields.Add("BUFPARM", RfcDataTypeEnum.TYPX,2)
					_fields.Add("ALIGN",	  RfcDataTypeEnum.TYPX,1)
					_fields.Add("DBASE",          RfcDataTypeEnum.TYPC,1)
				End If
			Case "DDFIXVALUES"
				_fields.Add("LOW",	 		RfcDataTypeEnum.TYPC,10)
				_fields.Add("HIGH",			RfcDataTypeEnum.TYPC,10)
				_fields.Add("OPTION",		RfcDataTypeEnum.TYPC,2)
				_fields.Add("DDLANGUAGE",	RfcDataTypeEnum.TYPC,1)
				_fields.Add("DDTEXT",		RfcDataTypeEnum.TYPC,60)
				
			' Positions, decimals and the per-width offsets and lengths are TYPINT with length 10
			' here, not TYPNUM as in RFC_FLDS_P.
			Case "RFC_FLDS_U"
				_fields.Add("TABNAME",		RfcDataTypeEnum.TYPC,30)
				_fields.Add("FIELDNAME",	RfcDataTypeEnum.TYPC,30)
				_fields.Add("POSITION",		RfcDataTypeEnum.TYPINT,10)
				_fields.Add("EXID",			RfcDataTypeEnum.TYPC,1)
				_fields.Add("DECIMALS",		RfcDataTypeEnum.TYPINT,10)
				_fields.Add("OFFSET_B1",	RfcDataTypeEnum.TYPINT,10)
				_fields.Add("LENGTH_B1",	RfcDataTypeEnum.TYPINT,10)
				_fields.Add("OFFSET_B2",	RfcDataTypeEnum.TYPINT,10)
				_fields.Add("LENGTH_B2",	RfcDataTypeEnum.TYPINT,10)
				_fields.Add("OFFSET_B4",	RfcDataTypeEnum.TYPINT,10)
				_fields.Add("LENGTH_B4",	RfcDataTypeEnum.TYPINT,10)
			Case Else
				' Works on a clone rather than on the entry held in RFCs, so the export value and
				' active flags set below are applied to the copy.
				fieldInfoRfc = _connectionProps.RFCs("DDIF_FIELDINFO_GET").Clone()
				fieldInfoRfc.Exports("TABNAME").Value = _name
				' Only DFIES_TAB is read afterwards; from release "4" on the fixed values table
				' and the DFIES_WA and DDOBJTYPE imports are switched off as well.
				fieldInfoRfc.Imports("X030L_WA").IsActive = False
				If Left(_connectionProps.Attributes.PartnerSystemRelease, 1) >= "4" Then
					fieldInfoRfc.Tables("FIXED_VALUES").IsActive = False
					fieldInfoRfc.Imports("DFIES_WA").IsActive = False
					fieldInfoRfc.Imports("DDOBJTYPE").IsActive = False
				End If
				With _connectionProps
					' From release "6" on, UCLEN is sent as a one-element byte array holding the
					' connection's own character size.
					If Left(.Attributes.PartnerSystemRelease, 1) >= "6" Then
						unicode1 = New Byte(0) {}
						unicode1(0) = CType(.Attributes.OwnCharSize, Byte)
						fieldInfoRfc.Exports("UCLEN").Value = unicode1
					End If
				End With
				fieldInfoRfc.CallReceive()
				With fieldInfoRfc.Tables("DFIES_TAB")
					' MoveFirst is called only when rows exist; the loop then walks the rows until
					' EOF and adds one field per row in table order.
					If .RecordCount > 0 Then
						.MoveFirst()
					End If
					Do While (Not .EOF)
						' The trimmed INTTYPE code is mapped through the connection's DataTypes
						' lookup; internal length, length, offset and decimals are then set
						' straight from the row's INTLEN, LENG, OFFSET and DECIMALS columns.
						Dim typ As RfcDataTypeEnum = _connectionProps.DataTypes(Trim(.Fields("INTTYPE").Value)).DataType
						Dim f As Field = _fields.Add(Trim(.Fields("FIELDNAME").Value), typ)
						f.InternalLength = CType(.Fields("INTLEN").Value, Integer)
						f.Length = CType(.Fields("LENG").Value, Integer)
						f.Offset = CType(.Fields("OFFSET").Value, Integer)
						f.Decimals = CType(.Fields("DECIMALS").Value, Integer)
						' A flag column counts as set only when it holds exactly "X"; a blank or
						' any other value gives False.
						f.SetAllowMixedCase(CType(.Fields("LOWERCASE").Value, String) = "X")
						f.SetIsKey(CType(.Fields("KEYFLAG").Value, String) = "X")
						f.SetSapCheckTable(.Fields("CHECKTABLE").Value)
                           f.SetSapDomainName(CType(.Fields("DOMNAME").Value, String))
                           f.SetSapParameterID(CType(.Fields("MEMORYID").Value, String))
                           f.SetSapRollName(CType(.Fields("ROLLNAME").Value, String))
                           f.SetDescription(CType(.Fields("FIELDTEXT").Value, String))
						f = Nothing
						.MoveNext()
					Loop
				End With
		End Select

		' The upper bound is Count - 1, so the array has exactly one element per field and is
		' empty when there are none; each element's Name is a null pointer, and only the structure
		' name is passed to the install call.
		_rfcTypeElements = New Win32.RFC_TYPE_ELEMENT2(_fields.Count - 1) {}
		i = 0										 'we have to use an index, since in case of 
		For Each f As Field In _fields					'a subtype, fields.Item(i) <> _rfctypeelements(i)
			With _rfcTypeElements(i)
				.Decimals = f.Decimals
				.Length = f.InternalLength
				.Name = IntPtr.Zero
				.Offset = f.Offset
				.Type = f.DataType
			End With
			i += 1
		Next
		' A nonzero code aborts with RFCException, but the fields already added remain in the
		' list.
		errorCode = Win32.RfcInstallStructure2(_name, _rfcTypeElements, _fields.Count, _typeHandle)
		If errorCode <> 0 Then
			Throw New RFCException("RfcInstallStructure2", errorCode, _connectionProps.Attributes, _connectionProps.CodePageDictionary)
		End If
	End Sub
	
	
	Private _name As String
	Private _connectionProps As ConnectionProperties
	Private _fields As Fields
	''' <summary>
	''' Keeps the element array that was handed to the native install after GetDefinition returns.
	''' </summary>
	Private _rfcTypeElements As win32.RFC_TYPE_ELEMENT2()
	Private _rfcUnicodeTypeElements As Win32.RFC_UNICODE_TYPE_ELEMENT()
	Private _typeHandle As Integer
	
End Class 'Structure

''' <summary>
''' A set of Structure objects looked up by name, all sharing one ConnectionProperties.
''' </summary>
Public Class Structures
	Implements IEnumerable
	
	Friend Sub New(ByVal connProps as ConnectionProperties)
		_structures = New Collection()
		_connectionProps = connProps
	End Sub
	
	''' <summary>
	''' Creates a structure bound to this collection's connection and stores it without defining it,
	''' so it has no fields until GetDefinition runs or the caller supplies them.
	''' </summary>
	Public Function Add(ByVal name As String) As [Structure]
		Dim str As New [Structure](_connectionProps)
		str.Name = name
		_structures.Add(name, str)
		Add = str
	End Function

	
	''' <summary>
	''' When the lookup yields Nothing and AutoCreate is on, the structure is added and
	''' GetDefinition runs at once, which may call the remote system and install the type. If
	''' GetDefinition throws, the new entry stays in the collection undefined. With AutoCreate off,
	''' error 513 is raised instead.
	''' </summary>
	Default Public ReadOnly Property Item( ByVal indexKey As String) As [Structure]
		Get
			Dim struct As [Structure] = CType(_structures(indexKey), [Structure])
			If struct Is Nothing Then
				If _autoCreate Then
					struct = Add( indexKey)
					struct.GetDefinition()
					Return struct
				Else
					Err.Raise(513, "Type is wrong.")
				End If
			Else
				Return struct
			End If
			Return Nothing
		End Get
	End Property
	
	Public ReadOnly Property Count() As Integer
		Get
			Return _structures.Count
		End Get
	End Property
	
	''' <summary>
	''' Enumerates the stored items; the ConnectionProps setter casts each one to Structure.
	''' </summary>
	Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
		Return _structures.GetEnumerator()
	End Function

	Public Property AutoCreate() As Boolean
		Get
			Return _autoCreate
		End Get

		Set(ByVal Value As Boolean)
			_autoCreate = value
		End Set
	End Property		
	
	''' <summary>
	''' Takes whatever key or index the underlying Collection accepts; the installed native type is
	''' not touched here.
	''' </summary>
	Public Sub Remove(ByVal indexKey As Object)
		_structures.Remove(indexKey)
	End Sub

       ''' <summary>
       ''' Setting pushes the new connection to every stored structure, which rebinds its Fields in
       ''' turn, so the whole tree keeps one ConnectionProperties reference.
       ''' </summary>
       Friend Property ConnectionProps() As ConnectionProperties
           Get
               Return _connectionProps
           End Get

           Set(ByVal Value As ConnectionProperties)
               _connectionProps = value
               If (Not _structures Is Nothing) Then
                   For Each  str As [Structure] In _structures
                       str.ConnectionProps = _connectionProps
                   Next
               End If
           End Set
       End Property

       Private _structures As Collection
       Private _connectionProps As ConnectionProperties
       ''' <summary>
       ''' Defaults to True, so Item defines unknown names on demand unless a caller turns this off.
       ''' </summary>
       Private _autoCreate As Boolean = True

End Class 'Structures
