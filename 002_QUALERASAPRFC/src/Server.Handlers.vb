Option Strict On
Option Explicit On

Partial Public Class Server

    ''' <summary>
    ''' The RFC library keeps one handler per function name for the whole process, so the
    ''' delegates handed to it are kept here, by name, for as long as they may be called.
    ''' </summary>
    Private Shared _installedHandlers As New Hashtable

    Public Sub New(ByVal clientConnection As Connection, ByVal onRfcErrorHandler As OnRfcErrorDelegate, _
                   ByVal onCheckHandler As OnCheckDelegate, ByVal onCommitHandler As OnCommitDelegate, _
                   ByVal onRollbackHandler As OnRollbackDelegate, ByVal onConfirmHandler As OnConfirmDelegate)
        _clientConnection = clientConnection
        If onRfcErrorHandler Is Nothing Then onRfcErrorHandler = AddressOf DefaultOnRfcErrorHandler
        _onRfcErrorHandler = onRfcErrorHandler
        _onCheckHandler = onCheckHandler
        _onCommitHandler = onCommitHandler
        _onRollbackHandler = onRollbackHandler
        _onConfirmHandler = onConfirmHandler
        _serverFunctionCollection = New ServerFunctionCollection(Me)
        _sleepTime = TimeSpan.FromMilliseconds(100)
    End Sub

    Private Function XRfcInstallFunction(ByVal functionName As String, ByVal handler As Win32.OnRfcCallDelegate, ByVal description As String) As RfcRcEnum
        SyncLock _installedHandlers
            _installedHandlers(functionName.ToUpper) = handler
        End SyncLock
        Return Win32.RfcInstallFunction(functionName, handler, description)
    End Function

End Class
