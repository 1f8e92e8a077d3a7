''' <summary>
''' A check-in step for options. When CheckinConfig.InputOption is off it passes straight on, to
''' InputTime if the argument is True and otherwise to UseCoupon. When it is on it shows either a
''' yes/no chooser first or the option amount window directly, depending on ChooseOptionWindow.
''' Cancel steps back one screen. An idle countdown, driven by tick deltas, aborts the check-in.
''' </summary>
Public Class InputOptionsState
    Inherits StateBase
    Public Sub New()
        MyBase.New(ControlState.InputOptions)
    End Sub

    Private _CancelTimeout As TimeSpan
    Private _LastTick As TimeSpan
    Private _CancelCount As TimeSpan

    Public Overrides Sub EnterState(stateobj As Object)
        If CheckinConfig.InputOption Then
            If My.Settings.ChooseInputOption Then
                WinCon.ShowWindow(GetType(ChooseOptionWindow))
            Else
                WinCon.ShowWindow(GetType(OptionAmountWindow))
            End If
            AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        Else
            ' CBool of Nothing is False, so a missing argument leads to UseCoupon.
            If CBool(stateobj) Then
                TransitState(ControlState.InputTime, True)
            Else
                TransitState(ControlState.UseCoupon, Nothing)
            End If
        End If

        ' These lines run even after the immediate transition above, so the countdown is always
        ' initialised.
        _CancelTimeout = TimeSpan.FromSeconds(My.Settings.CINonOperationTimeout)
        _LastTick = New TimeSpan()
        _CancelCount = _CancelTimeout
    End Sub

    Public Overrides Sub LeaveState()
        If CheckinConfig.InputOption Then
            WinCon.HideWindow(GetType(ChooseOptionWindow), False)
            WinCon.HideWindow(GetType(OptionAmountWindow), False)
        End If
        ' Removing a handler that was never added has no effect, so this is safe when the option
        ' step was skipped.
        RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
    End Sub

    Private Sub WinCon_ButtonClicked(sender As Object, e As WindowController.ButtonClickedEventArgs)

        If e.WindowName = "ChooseOptionWindow" Then
            ' Only chooser clicks reset the idle countdown; clicks in the amount window do not.
            _CancelCount = _CancelTimeout
            If e.ButtonName = "Yes" Then
                WinCon.ShowWindow(GetType(OptionAmountWindow))
                WinCon.HideWindow(GetType(ChooseOptionWindow), False)
            ElseIf e.ButtonName = "No" Then
                ' Answering No clears all four options so that no earlier amounts carry into the
                ' coupon step.
                Dataman.CheckinInfo.Option1 = 0
                Dataman.CheckinInfo.Option2 = 0
                Dataman.CheckinInfo.Option3 = 0
                Dataman.CheckinInfo.Option4 = 0
                TransitState(ControlState.UseCoupon, Nothing)
            ElseIf e.ButtonName = "Cancel"
                TransitState(ControlState.InputTime, True)
            End If
        ElseIf e.WindowName = "OptionAmountWindow" Then
            If e.ButtonName = "Cancel" Then
                ' Cancel returns to the chooser when it is in use, and otherwise goes back to
                ' InputTime.
                If My.Settings.ChooseInputOption Then
                    WinCon.ShowWindow(GetType(ChooseOptionWindow))
                    WinCon.HideWindow(GetType(OptionAmountWindow), False)
                Else
                    TransitState(ControlState.InputTime, True)
                End If
            ElseIf e.ButtonName = "Next" Then
                TransitState(ControlState.UseCoupon, Nothing)
            End If
        End If
    End Sub

    Public Overrides Sub TimerTick(elapsed As TimeSpan)
        ' For ticks at 1.0 and then 1.5 seconds, 0.5 seconds is taken off the idle countdown.
        Dim delta As TimeSpan = elapsed - _LastTick
        _LastTick = elapsed

        _CancelCount -= delta
        If _CancelCount.Ticks <= 0 Then
            Logger.WriteTrace("DEBUG", "Idle Timeout")
            TransitState(ControlState.CheckinAborting, Nothing)
        End If
    End Sub

End Class
