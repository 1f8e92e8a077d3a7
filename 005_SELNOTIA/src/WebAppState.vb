''' <summary>
''' Shows the web application window after recording, in the data manager, the ControlState passed
''' in stateobj, and then listens for button clicks. A WindowClose click from that window returns to
''' Init and then notifies the window controller of the close.
''' </summary>
Public Class WebAppState
    Inherits StateBase

    Public Sub New()
        MyBase.New(ControlState.WebApp)
    End Sub

    Public Overrides Sub EnterState(ByVal stateobj As Object)
        ' stateobj is expected to hold a ControlState; Nothing converts to the enum's zero value.
        DataManager.GetInstance().WebAppState = CType(stateobj, ControlState)
        ' Web画面を表示
        Me.WinCon.ShowWindow(GetType(WebAppWindow))
        AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
    End Sub
    Public Overrides Sub LeaveState()
        RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
    End Sub
    Private Sub WinCon_ButtonClicked(ByVal sender As Object, ByVal e As WindowController.ButtonClickedEventArgs)
        If e.WindowName = "WebAppWindow" Then
            If e.ButtonName = "WindowClose" Then
                TransitState(ControlState.Init, Nothing)
                WinCon.NotifyAction("WindowClose")
            End If
        End If
    End Sub
End Class
