Option Strict On
Option Explicit On 

''' <summary>
''' Each RfcType name shares its numeric value with a TYP name, so values from either set compare
''' equal.
''' </summary>
Public Enum RfcDataTypeEnum
    TYPC = 0
    TYPDATE
    TYPP
    TYPTIME
    TYPX
    TYPTABH
    TYPNUM
    TYPFLOAT
    TYPINT
    TYPINT2
    TYPINT1
    ''' <summary>
    ''' Value 11 is skipped, so TYP1 and TYP2 match RfcTypeDate1 and RfcTypeDate2 at 12 and 13.
    ''' </summary>
    TYP1 = 12
    TYP2
    ''' <summary>
    ''' Int32.MaxValue, not 17, so TYPSTRUCT never equals RfcTypeStructure.
    ''' </summary>
    TYPSTRUCT = Int32.MaxValue

    ''' <summary>
    ''' With duplicate values, ToString may return the TYP name instead.
    ''' </summary>
    RfcTypeChar = 0
    RfcTypeDate = 1
    RfcTypeBCD = 2
    RfcTypeTime = 3
    RfcTypeByte = 4
    RfcTypeITab = 5
    RfcTypeNum = 6
    RfcTypeFloat = 7
    RfcTypeInt = 8
    RfcTypeInt2 = 9
    RfcTypeInt1 = 10
    RfcTypeDate1 = 12
    RfcTypeDate2 = 13
    RfcTypeNull = 14
    RfcTypeWide2 = 15
    RfcTypeWide4 = 16
    RfcTypeStructure = 17
    RfcTypeABAP4Object = 18
    RfcTypeIUnknown = 19

    ' ----- new types in 4.0 DLLs
    ' see comments for RFC_WIDEi in r3type.h about how these types vary between normal and unicode libraries
    RfcTypeWString = 20
    RfcTypeSAPAutomation = 21
    RfcTypeStub = 22
    RfcTypeWireObject = 23
    RfcTypeBlob = 24
    RfcTypeCorbaObject = 25
    RfcTypePadding = 26

    ' ----- unicode variants of existing types
    RfcTypeUnicode = 27 ' same meaning as RfcTypeWeide2
    RfcTypeXMLData = 28  ' in older libraries was interpreted as RFCTYPEXML

    ' ----- abstract types
    RfcTypeString = 29 ' Based on the current cusp it is either RFCTYPE_CHAR or RFCTYPE_UNICODE. 
    '                  It is introduced with the new environment based on UnicodeEnabled(). 
    RfcTypeXString = 30 ' Based on the current cusp it is either RFCTYPE_BYTE or RFCTYPE_CHAR. 
    '                   It is introduced with the new environment based on UnicodeEnabled().
End Enum
