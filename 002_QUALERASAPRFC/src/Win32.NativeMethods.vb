' Declares the P/Invoke entry points into librfc32.dll for connections, parameter spaces, calling,
' receiving and serving remote functions, transactional calls, internal tables and value
' conversion. Every declaration that passes strings uses CharSet.Ansi, so .NET strings cross as
' single-byte text in the system ANSI code page. Connection handles are typed Integer in most
' declarations and IntPtr in a few, while table, parameter-space and string handles are IntPtr.
' StringBuilder arguments are buffers the native side writes into, so callers must size their
' capacity before the call.
Imports System.Runtime.InteropServices
Imports System.Text

Partial Friend Class Win32
    ''' <summary>
    ''' Has no CharSet, which it does not need because no string is passed; it takes a table handle
    ''' of the kind ItCreate returns.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="ItFill")> Friend Shared Function ItFill(ByVal hIt As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Returns the table handle as IntPtr; the other It* functions and RfcAddTable take this same
    ''' kind of handle.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="ItCreate", CharSet:=CharSet.Ansi)> Friend Shared Function ItCreate(ByVal itName As String, ByVal itRecLen As Integer, ByVal itOccurs As Integer, ByVal mem As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' ItGetLine and ItGupLine return an IntPtr to line data rather than a managed copy, so callers
    ''' read or write the line through Marshal.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="ItGetLine", CharSet:=CharSet.Ansi)> Friend Shared Function ItGetLine(ByVal hIt As IntPtr, ByVal itLine As Integer) As IntPtr
    End Function

    <DllImport("librfc32.dll", EntryPoint:="ItGupLine", CharSet:=CharSet.Ansi)> Friend Shared Function ItGupLine(ByVal hIt As IntPtr, ByVal itLine As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Takes only the handle and returns an IntPtr for the appended line.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="ItAppLine", CharSet:=CharSet.Ansi)> Friend Shared Function ItAppLine(ByVal hIt As IntPtr) As IntPtr
    End Function

    <DllImport("librfc32.dll", EntryPoint:="ItDelete", CharSet:=CharSet.Ansi)> Friend Shared Function ItDelete(ByVal hIt As IntPtr) As Integer
    End Function

    <DllImport("librfc32.dll", EntryPoint:="ItFree", CharSet:=CharSet.Ansi)> Friend Shared Function ItFree(ByVal hIt As IntPtr) As Integer
    End Function

    <DllImport("librfc32.dll", EntryPoint:="ItDelLine", CharSet:=CharSet.Ansi)> Friend Shared Function ItDelLine(ByVal hIt As IntPtr, ByVal itLine As Integer) As Integer
    End Function

    ''' <summary>
    ''' Unlike ItGetLine, this writes the line into memory the caller owns, so destPtr must point to
    ''' an unmanaged buffer large enough for one line.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="ItCpyLine", CharSet:=CharSet.Ansi)> Friend Shared Function ItCpyLine(ByVal hIt As IntPtr, ByVal itLine As Integer, ByVal destPtr As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Returns the connection handle as an Integer, the type that most connection functions here
    ''' take. errorInfo is ByRef, so the structure is marshaled by reference and filled in place.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="RfcOpenEx", CharSet:=CharSet.Ansi)> Friend Shared Function RfcOpenEx(ByVal connectParam As String, ByRef errorInfo As RFC_ERROR_INFO_EX) As Integer
    End Function

    <DllImport("librfc32.dll", EntryPoint:="RfcSetCodePage", CharSet:=CharSet.Ansi)> Friend Shared Function RfcSetCodePage(ByVal rfcHandler As Integer, ByVal codePage As String) As Integer
    End Function

    ''' <summary>
    ''' par is a raw pointer to the value's bytes, so it must hold data in the format of partype and
    ''' extend for parlen bytes. parnamelen is passed apart from parname and must match the name as
    ''' sent.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="RfcAddExportParam", CharSet:=CharSet.Ansi)> Friend Shared Function RfcAddExportParam(ByVal hSpace As IntPtr, ByVal parpos As Integer, ByVal parname As String, ByVal parnamelen As Integer, ByVal partype As Integer, ByVal parlen As Integer, ByVal par As IntPtr) As Integer
    End Function

    <DllImport("librfc32.dll", EntryPoint:="RfcDefineImportParam", CharSet:=CharSet.Ansi)> Friend Shared Function RfcDefineImportParam(ByVal hSpace As IntPtr, ByVal parpos As Integer, ByVal parname As String, ByVal parnamelen As Integer, ByVal partype As Integer, ByVal parlen As Integer) As Integer
    End Function

    ''' <summary>
    ''' Returns a plain Integer status, while RfcReceiveExt, its usual partner on the same handle
    ''' and parameter space, returns RfcRcEnum.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="RfcCallExt", CharSet:=CharSet.Ansi)> Friend Shared Function RfcCallExt(ByVal rfcHandle As Integer, ByVal paramSpace As IntPtr, ByVal funcname As String) As Integer
    End Function

    ''' <summary>
    ''' exception is an output buffer, so the StringBuilder needs capacity before the call.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="RfcReceiveExt", CharSet:=CharSet.Ansi)> Friend Shared Function RfcReceiveExt(ByVal rfcHandle As Integer, ByVal paramSpace As IntPtr, ByVal exception As StringBuilder) As RfcRcEnum
    End Function

    ''' <summary>
    ''' par is a caller-owned unmanaged buffer that the library writes the parameter's value into.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="RfcGetImportParam", CharSet:=CharSet.Ansi)> Friend Shared Function RfcGetImportParam(ByVal hSpace As IntPtr, ByVal parpos As Integer, ByVal par As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Releases a space obtained from RfcAllocParamSpace.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="RfcFreeParamSpace", CharSet:=CharSet.Ansi)> Friend Shared Function RfcFreeParamSpace(ByVal hSpace As IntPtr) As RfcRcEnum
    End Function

    ''' <summary>
    ''' The returned IntPtr is the hSpace or paramSpace that the parameter, table, call and receive
    ''' functions take; each allocation is paired with RfcFreeParamSpace.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="RfcAllocParamSpace", CharSet:=CharSet.Ansi)> Friend Shared Function RfcAllocParamSpace(ByVal numaxp As Integer, ByVal numimp As Integer, ByVal numtab As Integer) As IntPtr

    End Function

    ''' <summary>
    ''' Declared as a Sub, so closing reports no status back.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="RfcClose", CharSet:=CharSet.Ansi)> Friend Shared Sub RfcClose(ByVal hRfc As Integer)
    End Sub

    ''' <summary>
    ''' RFC_ATTRIBUTES is filled by reference, and its fixed-size ByValTStr fields set the layout
    ''' the library writes into.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="RfcGetAttributes", CharSet:=CharSet.Ansi)> Friend Shared Function RfcGetAttributes(ByVal rfcHandler As Integer, ByRef rfcAttributes As RFC_ATTRIBUTES) As Integer
    End Function

    ''' <summary>
    ''' tabhandle is a table handle such as one from ItCreate, attached at position tabpos.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="RfcAddTable", CharSet:=CharSet.Ansi)> Friend Shared Function RfcAddTable(ByVal hSpace As IntPtr, ByVal tabpos As Integer, ByVal tabname As String, ByVal tabnamelen As Integer, ByVal tabtype As Integer, ByVal tablen As Integer, ByVal tabhandle As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' The element array is marshaled as a pointer to its first element, so entries must not exceed
    ''' its length. Each RFC_TYPE_ELEMENT2.Name is an IntPtr that the caller has to point at
    ''' unmanaged text. typeHandlePtr receives the installed type handle.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="RfcInstallStructure2", CharSet:=CharSet.Ansi)> Friend Shared Function RfcInstallStructure2(ByVal funcname As String, ByVal elementsArray As RFC_TYPE_ELEMENT2(), ByVal entries As Integer, ByRef typeHandlePtr As Integer) As Integer
    End Function

    ''' <summary>
    ''' elementsArrayPtr is typed Integer, so it can carry an address only in a 32-bit process.
    ''' identifier is marshaled as a pointer to its first byte.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="RfcInstallUnicodeStructure", CharSet:=CharSet.Ansi)> Friend Shared Function RfcInstallUnicodeStructure(ByVal funcname As String, ByVal elementsArrayPtr As Integer, ByVal entries As Integer, ByVal flag As Integer, ByVal identifier As Byte(), ByRef typeHandlePtr As Integer) As Integer
    End Function

    ''' <summary>
    ''' outPtr is marshaled as an LPStr buffer, so outLen must not exceed the capacity given to the
    ''' StringBuilder.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="RfcConvertBcdToChar", CharSet:=CharSet.Ansi)> Friend Shared Function RfcConvertBcdToChar(ByVal inPtr As IntPtr, ByVal inLen As Integer, ByVal decimals As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal outPtr As StringBuilder, ByVal outLen As Integer) As Integer
    End Function

    ''' <summary>
    ''' inPtr here is the ANSI text to pack, not a pointer. decimals is ByRef, so the library can
    ''' write it back. outPtr must have room for outLen bytes.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="RfcConvertCharToBcd", CharSet:=CharSet.Ansi)> Friend Shared Function RfcConvertCharToBcd(ByVal inPtr As String, ByVal inLen As Integer, ByRef decimalsPtr As Integer, ByVal outPtr As IntPtr, ByVal outLen As Integer) As Integer
    End Function

    ''' <summary>
    ''' stringPtr is typed Integer, so an address passed in it fits only in a 32-bit process; the
    ''' same holds for typePtr in RfcExidToRfcType.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="RfcTypeToString", CharSet:=CharSet.Ansi)> Friend Shared Function RfcTypeToString(ByVal rfcType As Integer, ByVal stringPtr As Integer, ByVal charCount As Integer) As Integer
    End Function

    <DllImport("librfc32.dll", EntryPoint:="RfcExidToRfcType", CharSet:=CharSet.Ansi)> Friend Shared Function RfcExidToRfcType(ByVal exid As Byte, ByVal typePtr As Integer) As Integer
    End Function

    ''' <summary>
    ''' Fills the structure by reference, and Message arrives as a fixed 513-byte array rather than
    ''' a string.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="RfcLastErrorEx", CharSet:=CharSet.Ansi)> Friend Shared Function RfcLastErrorEx(ByRef rfcErrorInfoEx As RFC_ERROR_INFO_EX) As Integer
    End Function

    'NEVER call these methods - crashes .NET - no one knows why though...
    <DllImport("librfc32.dll", EntryPoint:="RfcListen", CharSet:=CharSet.Ansi)> Friend Shared Function RfcListen(ByVal rfcHandle As Integer) As RfcRcEnum
    End Function
    ''' <summary>
    ''' cancelType is marshaled as the Integer value of RfcCancelTypeEnum.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="RfcCancel", CharSet:=CharSet.Ansi)> Friend Shared Function RfcCancel(ByVal rfcHandle As Integer, ByVal cancelType As RfcCancelTypeEnum) As Integer
    End Function
    <DllImport("librfc32.dll", EntryPoint:="RfcCleanupContext", CharSet:=CharSet.Ansi)> Friend Shared Function RfcCleanupContext(ByVal rfcHandle As Integer) As RfcRcEnum
    End Function

    ''' <summary>
    ''' The delegate is turned into a native function pointer. The managed instance must stay
    ''' referenced while the library can still call it, or the garbage collector may free it; the
    ''' same holds for the delegates given to RfcInstallFunction and RfcInstallTransactionControl.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="RfcRegisterPasswordChanger", CharSet:=CharSet.Ansi)> Friend Shared Function RfcRegisterPasswordChanger(ByVal pChangePasswordFcn As OnRfcPasswordExpiredDelegate) As Integer
    End Function
    ''' <summary>
    ''' Like RfcOpenEx, this returns an Integer connection handle, but it takes all its settings as
    ''' one ANSI argument string.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="RfcAcceptExt", CharSet:=CharSet.Ansi)> Friend Shared Function RfcAcceptExt(ByVal arguments As String) As Integer
    End Function
    ''' <summary>
    ''' Binds one handler to a function name; RfcUninstallFunction takes that same name to remove
    ''' it.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="RfcInstallFunction", CharSet:=CharSet.Ansi)> Friend Shared Function RfcInstallFunction(ByVal functionName As String, ByVal rfcCallHandler As OnRfcCallDelegate, ByVal functionDocumentation As String) As RfcRcEnum
    End Function
    <DllImport("librfc32.dll", EntryPoint:="RfcUninstallFunction", CharSet:=CharSet.Ansi)> Friend Shared Function RfcUninstallFunction(ByVal functionName As String) As RfcRcEnum
    End Function
    <DllImport("librfc32.dll", EntryPoint:="RfcDispatch", CharSet:=CharSet.Ansi)> Friend Shared Function RfcDispatch(ByVal rfcHandle As Integer) As RfcRcEnum
    End Function
    ''' <summary>
    ''' The connection handle is typed IntPtr here, and in RfcGetDataExt, RfcRaise and RfcAbort, so
    ''' an Integer handle must be converted for these calls. functionName is an output buffer that
    ''' needs capacity.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="RfcGetName", CharSet:=CharSet.Ansi)> Friend Shared Function RfcGetName(ByVal rfcHandle As IntPtr, ByVal functionName As StringBuilder) As Integer
    End Function
    <DllImport("librfc32.dll", EntryPoint:="RfcGetDataExt", CharSet:=CharSet.Ansi)> Friend Shared Function RfcGetDataExt(ByVal rfcHandle As IntPtr, ByVal paramSpace As IntPtr) As RfcRcEnum
    End Function
    ''' <summary>
    ''' Returns the IntPtr handle of the table at tablePosition in a received parameter space,
    ''' usable with the It* functions.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="RfcGetTableHandle", CharSet:=CharSet.Ansi)> Friend Shared Function RfcGetTableHandle(ByVal paramSpace As IntPtr, ByVal tablePosition As Integer) As IntPtr
    End Function
    <DllImport("librfc32.dll", EntryPoint:="RfcSendDataExt", CharSet:=CharSet.Ansi)> Friend Shared Function RfcSendDataExt(ByVal rfcHandle As Integer, ByVal paramSpace As IntPtr) As RfcRcEnum
    End Function
    <DllImport("librfc32.dll", EntryPoint:="RfcRaise", CharSet:=CharSet.Ansi)> Friend Shared Function RfcRaise(ByVal rfcHandle As IntPtr, ByVal exception As String) As Integer
    End Function
    <DllImport("librfc32.dll", EntryPoint:="RfcAbort", CharSet:=CharSet.Ansi)> Friend Shared Sub RfcAbort(ByVal rfcHandle As IntPtr, ByVal text As String)
    End Sub
    ''' <summary>
    ''' Each of the four delegates receives the transaction ID as an IntPtr to native text, which
    ''' managed code has to read through Marshal.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="RfcInstallTransactionControl", CharSet:=CharSet.Ansi)> Friend Shared Function RfcInstallTransactionControl(ByVal onCheckHandler As OnCheckDelegate, ByVal onCommitHandler As OnCommitDelegate, ByVal onRollbackHandler As OnRollbackDelegate, ByVal onConfirmHandler As OnConfirmDelegate) As RfcRcEnum
    End Function
    ''' <summary>
    ''' transactionID is passed as ANSI text, the same form that RfcConfirmTransID and
    ''' RfcCheckTransID take.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="RfcIndirectCallExt", CharSet:=CharSet.Ansi)> Friend Shared Function RfcIndirectCallExt(ByVal rfcHandler As Integer, ByVal paramSpace As IntPtr, ByVal functionName As String, ByVal transactionID As String) As RfcRcEnum
    End Function
    <DllImport("librfc32.dll", EntryPoint:="RfcIndirectCallExExt", CharSet:=CharSet.Ansi)> Friend Shared Function RfcIndirectCallExExt(ByVal rfcHandle As Integer, ByVal paramSpace As IntPtr, ByVal functionName As String, ByVal transactionID As String) As RfcRcEnum
    End Function
    ''' <summary>
    ''' transactionID is an output buffer, so the StringBuilder needs capacity before the call.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="RfcCreateTransID", CharSet:=CharSet.Ansi)> Friend Shared Function RfcCreateTransID(ByVal rfcHandle As Integer, ByVal transactionID As StringBuilder) As RfcRcEnum
    End Function
    <DllImport("librfc32.dll", EntryPoint:="RfcConfirmTransID", CharSet:=CharSet.Ansi)> Friend Shared Function RfcConfirmTransID(ByVal rfcHandle As Integer, ByVal transactionID As String) As RfcRcEnum
    End Function
    <DllImport("librfc32.dll", EntryPoint:="RfcCheckTransID", CharSet:=CharSet.Ansi)> Friend Shared Function RfcCheckTransID(ByVal rfcHandle As Integer, ByVal transactionID As String) As RfcRcEnum
    End Function
    ''' <summary>
    ''' Strings from RfcAllocString are resized with RfcResizeXString and released with
    ''' RfcFreeString.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="RfcAllocString", CharSet:=CharSet.Ansi)> Friend Shared Function RfcAllocString(ByVal length As Integer) As IntPtr
    End Function
    <DllImport("librfc32.dll", EntryPoint:="RfcResizeXString", CharSet:=CharSet.Ansi)> Friend Shared Function RfcResizeXString(ByVal xstring As IntPtr, ByVal length As Integer) As RfcRcEnum
    End Function
    <DllImport("librfc32.dll", EntryPoint:="RfcFreeString", CharSet:=CharSet.Ansi)> Friend Shared Sub RfcFreeString(ByVal rfcString As IntPtr)
    End Sub
    ''' <summary>
    ''' Takes waitTime as a plain Integer and reports the outcome as RfcRcEnum.
    ''' </summary>
    <DllImport("librfc32.dll", EntryPoint:="RfcWaitForRequest", CharSet:=CharSet.Ansi)> Friend Shared Function RfcWaitForRequest(ByVal rfcHandle As Integer, ByVal waitTime As Integer) As RfcRcEnum
    End Function
End Class
