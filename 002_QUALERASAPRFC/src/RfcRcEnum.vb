Option Explicit On 
Option Strict On
Imports System

''' <summary>
''' No value is set, so RFC_OK is 0, which is also what an unassigned variable of this type holds.
''' </summary>
Public Enum RfcRcEnum As Integer
    '-----------------------------------------------------------------------
    '    return codes of RFC library
    '-----------------------------------------------------------------------

    RFC_OK          'No error
    RFC_FAILURE         'Program error
    RFC_EXCEPTION       'ABAP exception
    RFC_SYS_EXCEPTION       'ABAP exception
    RFC_CALL            'call to RFM in call state from within callback function
    RFC_INTERNAL_COM 'Internal communication error
    RFC_CLOSED          'Connection is already closed
    RFC_RETRY           'Connection to APPC gateway lost
    RFC_NO_TID          'Invalid TID
    RFC_EXECUTED        'TID already processed
    RFC_SYNCHRONIZE         'System message to synchronize server shutdown



    ''' <summary>
    ''' Blank lines leave no gap: this is 11, right after RFC_SYNCHRONIZE at 10.
    ''' </summary>
    RFC_MEMORY_INSUFFICIENT         'no more memory left
    RFC_VERSION_MISMATCH 'Incompatible kernel versions
    RFC_NOT_FOUND       'Function name known but module not flagged remote-enabled
    RFC_CALL_NOT_SUPPORTED      'Method not supported by partner
    RFC_NOT_OWNER       'Can't save state because no open authorization
    RFC_NOT_INITIALIZED 'RfcInstallXXX not yet called
    RFC_SYSTEM_CALLED   'current function uses RFC or any SAP function


    ''' <summary>
    ''' Codes follow position, ending at 20, so reordering members changes them.
    ''' </summary>
    RFC_INVALID_HANDLE
    RFC_INVALID_PARAMETER
    RFC_CANCELED    '3.1I: user cancel
End Enum
