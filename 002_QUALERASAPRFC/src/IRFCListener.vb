''' <summary>
''' Hooks called around an RFC call and its receive; OnNoDataAvailable can set cancel.
''' </summary>
Public Interface IRFCListener
    Sub OnBeforeCall()
    ReadOnly Property SleepTimeMilliSecs() As Integer
    Sub OnNoDataAvailable(ByRef cancel As Boolean)
    Sub OnBeforeReceive()
    Sub OnAfterRecieve()
End Interface
