''' <summary>
''' Switches the key lock monitor into operation mode and immediately hands control to the WebApp
''' state, passing LeaveRoomTop as its argument.
''' </summary>
Public Class LeaveRoomTopState
    Inherits StateBase
    Public Sub New()
        MyBase.New(ControlState.LeaveRoomTop)
    End Sub
    Public Overrides Sub EnterState(stateobj As Object)
        Call KeylockMonitor.OperationMode()
        TransitState(ControlState.WebApp, ControlState.LeaveRoomTop)
    End Sub

    Public Overrides Sub LeaveState()

    End Sub
End Class
