' Runs an RFC server on a native handle: Accept opens the handle from a connection string and may
' switch its code page, Start launches a worker thread that loops in PerformDispatch waiting for
' and dispatching requests, and Stop or Disconnect end that loop and close the handle. Two
' manual-reset events coordinate the threads: Stop sets the end-dispatch event, which the worker
' checks between polls, and the worker sets the shutdown event whenever it exits, which Stop waits
' on and IsRunning reads. Server functions are registered with the native layer through delegates
' onto their own call handlers. Transaction callbacks turn native ANSI transaction IDs into
' strings for optional user delegates. The worker reads the handle Accept stores, so Accept comes
' before Start.
Option Strict On
Option Explicit On
Imports System.Threading
Imports System.Runtime.InteropServices

Partial Public Class Server
    Implements IDisposable

    Private _disposed As Boolean
    ''' <summary>
    ''' Native connection handle; zero means not connected, which Accept checks and Disconnect
    ''' restores.
    ''' </summary>
    Private _rfcHandle As Int32
    Private _workerThread As Thread
    ''' <summary>
    ''' How long the worker waits on the end-dispatch event after each RFC_RETRY poll before polling
    ''' again.
    ''' </summary>
    Private _sleepTime As TimeSpan
    ''' <summary>
    ''' Signalled by the worker when PerformDispatch exits; while it is unsignalled, IsRunning
    ''' reports the server as running.
    ''' </summary>
    Private _shutdownEvent As ManualResetEvent
    ''' <summary>
    ''' Set by Stop to ask the worker to leave its polling loop.
    ''' </summary>
    Private _endDispatchEvent As ManualResetEvent
    Private _programID As String
    Private _hostName As String
    Private _serviceName As String

    Private _clientConnection As Connection
    Private _serverFunctionCollection As ServerFunctionCollection
    Private _attributes As Attributes

    Private _onRfcErrorHandler As OnRfcErrorDelegate
    Private _onCheckHandler As OnCheckDelegate
    Private _onCommitHandler As OnCommitDelegate
    Private _onRollbackHandler As OnRollbackDelegate
    Private _onConfirmHandler As OnConfirmDelegate


    Public Sub New()
        Me.New(Nothing, New Connection())
    End Sub

    Public Sub New(ByVal serverErrorHandler As OnRfcErrorDelegate)
        Me.New(serverErrorHandler, New Connection())
    End Sub

    Public Sub New(ByVal clientConnection As Connection)
        Me.New(Nothing, clientConnection)
    End Sub

    ''' <summary>
    ''' Forwards to the six-argument constructor with the remaining four handler arguments set to
    ''' Nothing.
    ''' </summary>
    Public Sub New(ByVal onRfcErrorHandler As OnRfcErrorDelegate, ByVal clientConnection As Connection)
        Me.New(clientConnection, onRfcErrorHandler, Nothing, Nothing, Nothing, Nothing)
    End Sub

    Friend Sub UninstallServerFunction(ByVal functionName As String)
        Dim result As RfcRcEnum

        ' Any code other than RFC_OK is raised as an exception carrying that code.
        result = Win32.RfcUninstallFunction(functionName)
        If result <> RfcRcEnum.RFC_OK Then
            Throw New ApplicationException(String.Format("Call to RfcUninstallFunction returned: {0}", result))
        End If

    End Sub
    Friend Sub InstallServerFunction(ByVal newServerFunction As ServerFunction)
        Dim result As RfcRcEnum
        ' Wraps the server function's own call handler so that native calls for this name reach
        ' that object.
        Dim listenFunc As New Win32.OnRfcCallDelegate(AddressOf newServerFunction.OnRfcCallHandler)

        ' A non-OK code becomes an exception naming the function, its description and the code.
        result = XRfcInstallFunction(newServerFunction.Name, listenFunc, newServerFunction.Description)
        If result <> RfcRcEnum.RFC_OK Then
            Throw New ApplicationException(String.Format("Call to RfcInstallFunction({0},,{1}) returned: {2}", newServerFunction.Name, newServerFunction.Description, result))
        End If

    End Sub

    Public ReadOnly Property ServerFunctions() As ServerFunctionCollection
        Get
            Return _serverFunctionCollection
        End Get
    End Property

    Public Property SleepTime() As TimeSpan
        Get
            Return _sleepTime
        End Get
        Set(ByVal Value As TimeSpan)
            _sleepTime = Value
        End Set
    End Property
    Public Property ProgramID() As String
        Get
            Return _programID
        End Get
        Set(ByVal Value As String)
            _programID = Value
        End Set
    End Property
    Public Property HostName() As String
        Get
            Return _hostName
        End Get
        Set(ByVal Value As String)
            _hostName = Value
        End Set
    End Property
    Public Property ServiceName() As String
        Get
            Return _serviceName
        End Get
        Set(ByVal Value As String)
            _serviceName = Value
        End Set
    End Property

    Friend ReadOnly Property ClientConnection() As Connection
        Get
            Return _clientConnection
        End Get
    End Property


    Public Sub Accept(ByVal connectionString As String)
        Dim newCodePage As String = String.Empty

        ' Only one accepted connection per instance; Disconnect resets the handle to zero before
        ' Accept can run again.
        If _rfcHandle <> 0 Then
            Throw New System.InvalidOperationException("The server is already connected.")
        End If

        ' A zero handle means the accept failed; the exception reads its details from the native
        ' last-error call, using the client connection's attributes and code pages.
        _rfcHandle = Win32.RfcAcceptExt(connectionString)
        If _rfcHandle = 0 Then
            Throw New RFCException("RfcAcceptExt", RfcRcEnum.RFC_FAILURE, _clientConnection.Attributes, _clientConnection.ConnectionProps.CodePageDictionary)
        End If

        If Not _clientConnection Is Nothing Then
            _attributes = _clientConnection.Attributes
        Else
            _attributes.Refresh(_rfcHandle)
        End If

        ' The assigned own code page is applied only when the partner's code page and character
        ' size are both numeric and the size exceeds 1; for example, a size of "2" applies it,
        ' while "1" or a non-numeric value leaves the handle's code page unchanged.
        If Not IsNumeric(_attributes.RealPartnerCodePage) Then
            newCodePage = ""
        ElseIf Not IsNumeric(_attributes.PartnerCharSize) Then
            newCodePage = ""
        ElseIf CInt(_attributes.PartnerCharSize) <= 1 Then
            newCodePage = ""
        Else
            newCodePage = _attributes.AssignedOwnCodePage
        End If

        If newCodePage.Length > 0 Then
            Win32.RfcSetCodePage(_rfcHandle, newCodePage)
        End If

    End Sub

    Public Sub Disconnect()

        ' Stopping the worker first keeps it from polling a handle that is about to be closed.
        SyncLock Me
            If IsRunning Then
                [Stop]()
            End If

            If _rfcHandle <> 0 Then

                Try
                    Win32.RfcClose(_rfcHandle)
                Finally
                    ' Reset even if RfcClose throws, so the instance reads as disconnected and
                    ' Accept can run again.
                    _rfcHandle = 0
                End Try

            End If
        End SyncLock

    End Sub

    Public Sub Start()

        If _disposed Then
            Throw New ObjectDisposedException("Server")
        End If

        SyncLock Me
            ' Fresh events on each Start, so a previous run's signalled state does not carry over
            ' into the new one.
            _shutdownEvent = New ManualResetEvent(False)
            _endDispatchEvent = New ManualResetEvent(False)
            _workerThread = New Thread(AddressOf PerformDispatch)
            _workerThread.Start()
        End SyncLock

    End Sub

    Public Sub [Stop]()
        [Stop](-1)
    End Sub
    Public Sub [Stop]( _
    ByVal maxWaitTimeMilliseconds As Integer)

        ' The default of -1 ms becomes a negative one-millisecond TimeSpan, which WaitOne treats
        ' as an infinite wait.
        Dim ts As TimeSpan = New TimeSpan(0, 0, 0, 0, maxWaitTimeMilliseconds)

        [Stop](ts)

    End Sub
    Public Sub [Stop]( _
    ByVal maxWaitTime As TimeSpan)

        If (_disposed) Then
            Throw New ObjectDisposedException("Server")
        End If

        SyncLock Me
            ' Nothing here means Start was never called, so there is no worker to signal.
            If (Not _endDispatchEvent Is Nothing) Then
                ' The worker only sees this signal between polls, after an RFC_RETRY result, so a
                ' dispatch already under way is not interrupted by the signal itself.
                _endDispatchEvent.Set()

                ' wait for thread to stop gracefully, or forcibly
                ' terminate it
                Dim gracefulShutdown As Boolean = False
                gracefulShutdown = _shutdownEvent.WaitOne(maxWaitTime, False)
                If Not gracefulShutdown Then
                    ' Abort raises ThreadAbortException in PerformDispatch; its handler returns,
                    ' and its Finally still sets the shutdown event.
                    _workerThread.Abort()
                End If
            End If
            ' Join waits for the worker to finish exiting, including after Abort, and clearing the
            ' field makes a later Stop skip this step.
            If Not _workerThread Is Nothing AndAlso _workerThread.ThreadState <> System.Threading.ThreadState.Unstarted Then
                _workerThread.Join()
                _workerThread = Nothing
            End If
        End SyncLock

    End Sub

    Public ReadOnly Property IsRunning() As Boolean
        Get
            If _shutdownEvent Is Nothing Then
                Return False
            End If
            ' An unsignalled shutdown event means PerformDispatch has not yet exited; the check
            ' blocks for at most one millisecond.
            Return Not _shutdownEvent.WaitOne(1, False)
        End Get
    End Property


#Region "IDisposable Members"

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub Dispose(ByVal disposing As Boolean)

        If Not _disposed Then
            ' Runs before _disposed is set, so Stop does not throw ObjectDisposedException; the
            ' worker gets one second before being aborted.
            [Stop](1000)
            If disposing Then
                ' Managed code.
                _onCheckHandler = Nothing
                _onCommitHandler = Nothing
                _onConfirmHandler = Nothing
                _onRfcErrorHandler = Nothing
                _onRollbackHandler = Nothing
                If Not _shutdownEvent Is Nothing Then
                    _shutdownEvent.Close()
                End If
                _shutdownEvent = Nothing
                If Not _endDispatchEvent Is Nothing Then
                    _endDispatchEvent.Close()
                End If
                _endDispatchEvent = Nothing
                _serverFunctionCollection.Clear()
                _serverFunctionCollection = Nothing
                _clientConnection = Nothing
            End If
            ' When disposing, the events are already Nothing, so IsRunning is False and Disconnect
            ' only closes the handle.
            Disconnect()
        End If

        _disposed = True

    End Sub

    Private Sub PerformDispatch()

        Try

            While True
                Dim retval As RfcRcEnum
                ' RFC_OK leads to a dispatch, RFC_RETRY to a wait and another poll, and RFC_CLOSED
                ' to a quiet exit; any other code ends the loop as an error.
                retval = Win32.RfcWaitForRequest(_rfcHandle, 1)
                Select Case retval
                    Case RfcRcEnum.RFC_OK
                        retval = Win32.RfcDispatch(_rfcHandle)
                        ' A failed dispatch is reported to the error handler when one is set and
                        ' ends the loop, leaving the Finally to signal shutdown.
                        If retval <> RfcRcEnum.RFC_OK Then
                            If Not _onRfcErrorHandler Is Nothing Then
                                _onRfcErrorHandler.Invoke(New ApplicationException(String.Format("Call to RfcDispatch returned: {0}", retval)))
                            End If
                            Exit While
                        End If
                    Case RfcRcEnum.RFC_RETRY
                        ' Waiting on the end-dispatch event doubles as the sleep between polls, so
                        ' Stop can cut it short; a zero SleepTime makes the wait return at once.
                        If _endDispatchEvent.WaitOne(_sleepTime, False) Then
                            ' Time to quit
                            Return
                        End If
                    Case RfcRcEnum.RFC_CLOSED
                        QUALERA.Diagnostics.Trace.Write("Server connection closed.")
                        Return
                    Case Else
                        ' Builds the exception from the native last error, so the handler receives
                        ' its group, key and message.
                        Dim listenException As RFCException = New RFCException("RfcListen", retval, _clientConnection.Attributes, _clientConnection.ConnectionProps.CodePageDictionary)
                        _onRfcErrorHandler.Invoke(listenException)
                        Return
                End Select
            End While

        Catch ex As ThreadAbortException
            ' An Abort from Stop lands here; returning still runs the Finally.
            Return
        Catch ex As Exception
            QUALERA.Diagnostics.Log.Write(ex)
        Finally
            ' Runs on every exit path; this is what Stop waits on and what makes IsRunning turn
            ' False.
            If Not _shutdownEvent Is Nothing Then
                _shutdownEvent.Set()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Matches OnRfcErrorDelegate and writes the exception to the diagnostics log.
    ''' </summary>
    Private Sub DefaultOnRfcErrorHandler(ByVal errorInfo As Exception)
        QUALERA.Diagnostics.Log.Write(errorInfo)
    End Sub
#End Region


    Delegate Function OnCheckDelegate(ByVal transactionID As String) As Boolean

    Delegate Sub OnCommitDelegate(ByVal transactionID As String)

    Delegate Sub OnConfirmDelegate(ByVal transactionID As String)

    Delegate Sub OnRfcErrorDelegate(ByVal rfcException As Exception)

    Delegate Sub OnRollbackDelegate(ByVal transactionID As String)

    ''' <summary>
    ''' With no check delegate set, every transaction is answered with RFC_OK.
    ''' </summary>
    Friend Function OnCheckHandler(ByVal pTransactionID As IntPtr) As RfcRcEnum

        If _onCheckHandler Is Nothing Then
            Return RfcRcEnum.RFC_OK
        End If

        ' The native side passes a pointer to a null-terminated ANSI string, which is copied here
        ' into a managed string.
        Dim transactionID As String = Marshal.PtrToStringAnsi(pTransactionID)

        Dim returnValue As Boolean
        returnValue = _onCheckHandler.Invoke(transactionID)

        ' A False result from the delegate maps to RFC_OK, and True maps to RFC_FAILURE.
        Return DirectCast(IIf(returnValue = False, RfcRcEnum.RFC_OK, RfcRcEnum.RFC_FAILURE), RfcRcEnum)

    End Function
    ''' <summary>
    ''' Commit, rollback and confirm follow one pattern: with no delegate nothing happens, otherwise
    ''' the ANSI transaction ID is read and passed on.
    ''' </summary>
    Friend Sub OnCommitHandler(ByVal pTransactionID As IntPtr)

        If _onCommitHandler Is Nothing Then
            Return
        End If

        Dim transactionID As String = Marshal.PtrToStringAnsi(pTransactionID)

        _onCommitHandler.Invoke(transactionID)

    End Sub
    Friend Sub OnRollbackHandler(ByVal pTransactionID As IntPtr)

        If _onRollbackHandler Is Nothing Then
            Return
        End If

        Dim transactionID As String = Marshal.PtrToStringAnsi(pTransactionID)

        _onRollbackHandler.Invoke(transactionID)

    End Sub

    Friend Sub OnConfirmHandler(ByVal pTransactionID As IntPtr)

        If _onConfirmHandler Is Nothing Then
            Return
        End If

        Dim transactionID As String = Marshal.PtrToStringAnsi(pTransactionID)

        _onConfirmHandler.Invoke(transactionID)

    End Sub

End Class
