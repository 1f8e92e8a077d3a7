''' <summary>
''' Asks the data manager to abort the check-in and returns to Init when it reports the abort or a
''' communication error, so a failed call does not leave the machine stuck. Both handlers are
''' attached before AbortCheckin runs, so an event raised at once is not missed.
''' </summary>
Public Class CheckinAbortingState
    Inherits StateBase

    Public Sub New()
        MyBase.New(ControlState.CheckinAborting)
    End Sub

    Public Overrides Sub EnterState(stateobj As Object)
        AddHandler Dataman.CommunicationError, AddressOf Dataman_CommunicationError
        AddHandler Dataman.CheckinAborted, AddressOf Dataman_CheckinAborted

        Dataman.AbortCheckin()
    End Sub

    Public Overrides Sub LeaveState()
        RemoveHandler Dataman.CheckinAborted, AddressOf Dataman_CheckinAborted
        RemoveHandler Dataman.CommunicationError, AddressOf Dataman_CommunicationError
    End Sub

    Private Sub Dataman_CommunicationError(sender As Object, e As DataManager.CommunicationErrorEventArgs)
        TransitState(ControlState.Init, Nothing)
    End Sub

    Private Sub Dataman_CheckinAborted(sender As Object, e As EventArgs)
        TransitState(ControlState.Init, Nothing)
    End Sub

End Class
