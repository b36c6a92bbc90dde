Option Strict On
Option Explicit On 

Public Enum RfcErrorGroupEnum
    ''' <summary>
    ''' Only this value is set; the rest count up to 110, so inserting or reordering members changes
    ''' every later code.
    ''' </summary>
    RfcErrorProgram = 101       ' Error in ABAP program or in your call structure
    RfcErrorCommunication       ' Error in network communication
    RfcErrorLogonFailure        ' Errors that occur with logon
    RfcErrorSystemFailure       ' Error reported by remote SAP system
    RfcErrorApplicationException        ' Exception raised by remote ABAP program and not caught
    RfcErrorResource        ' Out of memory, too many users, and so on
    RfcErrorProtocol        ' Error between external program and RFC library
    RfcErrorInternal        ' Error inside the RFC library
    RfcErrorCancelled       ' Execution of function cancelled by user
    RfcErrorBusy    ' An RFC call is still in progress (not returned a reply)
End Enum
