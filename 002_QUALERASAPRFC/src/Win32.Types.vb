Imports System.Runtime.InteropServices

Partial Friend Class Win32

    ''' <summary>
    ''' Cast from the reason argument of OnRfcPasswordExpired, so the numbers must match the
    ''' native codes.
    ''' </summary>
    Friend Enum PasswordStateEnum
        PasswordStateUnknown = 0
        PasswordStateOK = 1
        PasswordStateMustChange = 2
        PasswordStateNoChange = 3
    End Enum

    ''' <summary>
    ''' Field order and SizeConst values must mirror the native structure byte for byte.
    ''' Changing one shifts every later field. Strings use the default ANSI charset, one byte
    ''' per character. SizeConst counts the terminating null, so Dest holds at most 64
    ''' characters.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Friend Structure RFC_ATTRIBUTES
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=65)> Public Dest As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=101)> Public OwnHost As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=101)> Public PartnerHost As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=3)> Public SystNr As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=9)> Public SysID As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=4)> Public Client As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=13)> Public User As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=2)> Public Language As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=1)> Public Trace As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=3)> Public ISOLanguage As String
        ''' <summary>
        ''' Four digits plus terminator. Clean compares this field with "4103".
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=5)> Public OwnCodePage As String
        ''' <summary>
        ''' Clean uses this value as the key into the code page dictionary.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=5)> Public PartnerCodePage As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=1)> Public RfcRole As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=1)> Public OwnType As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=5)> Public OwnRel As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=1)> Public PartnerType As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=5)> Public PartnerRel As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=5)> Public KernelRel As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=9)> Public CPICConvID As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=1)> Public PasswordState As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=5)> Public OwnCodePagePCS As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=2)> Public PCS As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=5)> Public RealPartnerCodePage As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=41)> Public ProgName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=161)> Public Reserved As String
    End Structure

    ''' <summary>
    ''' Message stays a byte array so Clean can decode it with the partner's code page instead
    ''' of the marshaller's ANSI conversion. Its 513 bytes are fixed by the native layout.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Friend Structure RFC_ERROR_INFO_EX
        Public Group As RfcErrorGroupEnum
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=33)> Public Key As String
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=513, ArraySubType:=UnmanagedType.U1)> Public Message As Byte()
    End Structure

    ''' <summary>
    ''' Passed as an array to RfcInstallStructure2. All fields are blittable, so the array is
    ''' passed without copying field by field.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Friend Structure RFC_TYPE_ELEMENT2
        Public Name As IntPtr
        Public Type As Integer
        Public Length As Integer
        Public Decimals As Integer
        Public Offset As Integer
    End Structure

    ''' <summary>
    ''' NamePtr is an Integer, so it can carry only a 32-bit address. The nine 4-byte fields
    ''' must stay in this order.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Friend Structure RFC_UNICODE_TYPE_ELEMENT
        Public NamePtr As Integer
        Public Type As Integer
        Public Decimals As Integer
        Public C1Length As Integer
        Public C1Offset As Integer
        Public C2Length As Integer
        Public C2Offset As Integer
        Public C4Length As Integer
        Public C4Offset As Integer
    End Structure

    Friend Enum RfcConnectionType
        RfcConnTypeAppServer = 0
        RfcConnTypeLoadBalanced = 1
        RfcConnTypeSAPLogon = 2
    End Enum


    ''' <summary>
    ''' The TYP* names and the RfcType* names are aliases for the same numbers; TYPC and
    ''' RfcTypeChar are both 0. Enum.ToString on such a value may return either name, so compare
    ''' numerically. 11 has no name. TYPSTRUCT is 99, while RfcTypeStructure is &amp;H11 (17),
    ''' so they are distinct codes.
    ''' </summary>
    Friend Enum RfcDataTypeEnum
        TYPC = 0
        TYPDATE = 1
        TYPP = 2
        TYPTIME = 3
        TYPX = 4
        TYPTABH = 5
        TYPNUM = 6
        TYPFLOAT = 7
        TYPINT = 8
        TYPINT2 = 9
        TYPINT1 = 10
        TYP1 = 12
        TYP2 = 13
        TYPSTRUCT = 99

        ''' <summary>
        ''' These numbers are type codes exchanged with the native library, so renumbering
        ''' breaks every descriptor that carries them.
        ''' </summary>
        RfcTypeChar = &H0          ' Character string (blank padded, not 0-terminated)
        RfcTypeDate = &H1          ' Character string (YYYYMMDD, no internal structure)
        RfcTypeBCD = &H2           ' Packed number (n DIV 2 + 1 Bytes, n = # of decimals = const)
        RfcTypeTime = &H3          ' Character string (hhmmss, no internal structure)
        RfcTypeByte = &H4          ' Byte string (n Bytes, not 0-terminated)
        RfcTypeITab = &H5          ' Pointer to other internal table handle (see table)
        RfcTypeNum = &H6           ' Character string (digits only, not 0-terminated)
        RfcTypeFloat = &H7         ' Floating point no, 8 bytes, IEEE-conform, exchange format
        RfcTypeInt = &H8           ' Integer, 4 bytes
        RfcTypeInt2 = &H9          ' Integer, 2 bytes
        RfcTypeInt1 = &HA          ' Integer, 1 byte
        RfcTypeDate1 = &HC         ' Character string, 8 characters, DDMMJJJJ
        RfcTypeDate2 = &HD         ' Character string, 8 characters, MMDDJJJJ
        RfcTypeNull = &HE          ' Zero compatible with TYPE I, no length
        RfcTypeWide2 = &HF         ' UCS-2, upper half, Big Endian, I.e. 2 bytes per char
        RfcTypeWide4 = &H10        ' UCS-4, upper half, Big Endian, I.e. 4 bytes per char
        RfcTypeStructure = &H11    ' Nested structure. 
        RfcTypeABAP4Object = &H12  ' DEPRECATED: ABAP4 references and complex objects. 
        RfcTypeIUnknown = &H13     ' DEPRECATED: Reference type to IUnknown interface,IDispatch derived. Reserved for future use.
        RfcTypeWString = &H14      ' DEPRECATED: Zero terminated String. All national characters. 
        RfcTypeSAPAutomation = &H15 ' DEPRECATED: SAPAutomation base types, like TYPE_XINT1 and such, explicit types. Reserved for future use.
        RfcTypeStub = &H16          ' DEPRECATED: Any Interface type. 
        RfcTypeWireObject = &H17    ' DEPRECATED: Object Communicator base type, explicit types. 
        RfcTypeBlob = &H18          ' DEPRECATED: BLOB of mixed components and deep types like objects, reference, tables,
        RfcTypeCorbaObject = &H19   ' DEPRECATED: Reference to a CORBA object
        RfcTypePadding = &H1A       ' Padding/Ignore data.

        RfcTypeUnicode = &H1B    ' Unicode structure type.
        RfcTypeXMLData = &H1C    ' XML Data that knows its own length.
        RfcTypeString = &H1D     ' Zero terminated and terminating String. All national characters. 
        RfcTypeXString = &H1E    ' String of any length with optional terminating character and all national characters bevaior.
    End Enum

    Friend Enum RfcRoleEnum
        RfcClient = 0
        RfcServer = 1
    End Enum

    Friend Enum RfcTypeEnum
        RfcR2 = 0
        RfcR3 = 1
        RfcExt = 2
        RfcRegExt = 3
    End Enum

End Class
