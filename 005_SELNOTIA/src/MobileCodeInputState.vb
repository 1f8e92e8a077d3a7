''' <summary>
''' Shows the mobile payment code input screen with a voice prompt, clears any previous user input
''' and waits for a button. PaymentCancel aborts, Back returns to payment selection and Code moves
''' to MobileProcessing, and an idle timeout also returns to payment selection. The chosen target is
''' kept in _ToState so that LeaveState can leave the input window visible while the code is
''' processed.
''' </summary>
Public Class MobileCodeInputState
    Inherits StateBase
    Public Sub New()
        MyBase.New(ControlState.MobileInput)
    End Sub
    Private _LastTick As TimeSpan
    Private _CancelCount As TimeSpan
    Private _DisableTimeout As Boolean = False
    ''' <summary>
    ''' Target of the last transition; only MobileProcessing keeps the window on screen when
    ''' leaving.
    ''' </summary>
    Private _ToState As ControlState = Nothing
    Public Overrides Sub EnterState(stateobj As Object)
        Util.PlayMedia(Util.WavPath + "mobilecode.wav")

        Mobile.UserInputData = ""
        WinCon.ShowWindow(GetType(MobileInputWindow))
        AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked

        _LastTick = Nothing
        _CancelCount = TimeSpan.FromSeconds(My.Settings.NonOperationTimeout)

    End Sub

    Public Overrides Sub LeaveState()
        RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        If _ToState <> ControlState.MobileProcessing Then
            WinCon.HideWindow(GetType(MobileInputWindow), False)
        End If

    End Sub

    Private Sub WinCon_ButtonClicked(sender As Object, e As WindowController.ButtonClickedEventArgs)
        ' Any button resets the idle countdown, even one that matches none of the cases below.
        _CancelCount = TimeSpan.FromSeconds(My.Settings.NonOperationTimeout)
        _DisableTimeout = False

        If e.ButtonName = "PaymentCancel" Then
            _ToState = ControlState.Aborted
            TransitState(_ToState, Nothing)
            Return
        End If
        If e.ButtonName = "Back" Then
            _ToState = ControlState.PaymentSelect
            TransitState(_ToState, Nothing)
            Return
        End If
        If e.ButtonName = "Code" Then
            _ToState = ControlState.MobileProcessing
            TransitState(_ToState, Nothing)
            Return
        End If


    End Sub

    Public Overrides Sub TimerTick(elapsed As TimeSpan)
        Dim delta As TimeSpan = elapsed - _LastTick

        _LastTick = elapsed
        _CancelCount -= delta

        ' Running out of idle time here goes back to payment selection rather than aborting.
        If Not _DisableTimeout AndAlso _CancelCount.Ticks <= 0 Then
            Logger.WriteTrace("DEBUG", "MobileCodeInputState Idle Timeout")
            _ToState = ControlState.PaymentSelect
            TransitState(_ToState, Nothing)
        End If
    End Sub
End Class
