''' <summary>
''' ｸﾚｼﾞｯﾄｶｰﾄﾞE/J状態
''' </summary>
Public Class CreditEjectingState : Inherits StateBase

    ''' <summary>
    ''' Cancel details from the caller. They choose the screen shown in EnterState and whether the
    ''' eject handler sounds the buzzer.
    ''' </summary>
    Private _CancelEventArgs As CatDevice.CancelEventArgs
    ''' <summary>
    ''' The state entered once the card has been taken out.
    ''' </summary>
    Private _ToState As ControlState

    Public Sub New()
        MyBase.New(ControlState.CreditEjecting)
    End Sub

    ''' <summary>
    ''' stateobj may be Nothing, which gives fresh CancelEventArgs and a return to CreditInsertCard.
    ''' It may also be a CancelEventArgs alone, or an Object() of {CancelEventArgs, ControlState}.
    ''' Any non-null form first sets the target to SwitchingToCash.
    ''' </summary>
    Public Overrides Sub EnterState(ByVal stateobj As Object)
        AddHandler CAT.CardEject, AddressOf CAT_CardEject
        AddHandler CAT.CardRemoved, AddressOf CAT_CardRemoved
        AddHandler CAT.ExecutionError, AddressOf CAT_Error

        _CancelEventArgs = New CatDevice.CancelEventArgs()
        _ToState = ControlState.CreditInsertCard
        If (Not stateobj Is Nothing) Then
            _ToState = ControlState.SwitchingToCash
            ' Only the first two array items are read. {args, ControlState.CreditInsertCard} sets
            ' both fields, a one-item array keeps SwitchingToCash, and any later items are
            ' ignored.
            If (TypeOf (stateobj) Is Object()) Then
                Dim i As Integer = 0
                For Each obj As Object In CType(stateobj, Object())
                    If (i = 0) Then
                        _CancelEventArgs = CType(obj, CatDevice.CancelEventArgs)
                    End If
                    If (i = 1) Then
                        _ToState = CType(obj, ControlState)
                    End If
                    i = i + 1
                Next
            ElseIf (TypeOf (stateobj) Is CatDevice.CancelEventArgs) Then
                _CancelEventArgs = CType(stateobj, CatDevice.CancelEventArgs)
            End If
        End If


        ' The card is ejected before the screen is chosen, and the handlers above are already
        ' attached to catch its events.
        CAT.EjectCard()

        ' Credit cancels show "Eject". For other cards, CancelType picks the screen, with
        ' ReadValue choosing "Eject2" over "Eject1". An Unknown cancel with Indicate off shows
        ' nothing.
        If _CancelEventArgs.IsCredit Then
            WinCon.NotifyAction("Eject")
        Else
            Select Case _CancelEventArgs.CancelType
                Case CatDevice.CancelType.Unknown
                    If _CancelEventArgs.Indicate Then
                        If _CancelEventArgs.ReadValue Then
                            WinCon.NotifyAction("Eject2")
                        Else
                            WinCon.NotifyAction("Eject1")
                        End If
                    End If
                    Exit Select
                Case CatDevice.CancelType.ShowError
                    WinCon.NotifyAction("Error")
                    Exit Select
                Case CatDevice.CancelType.TimeOut
                    WinCon.NotifyAction("TimeOut")
                    Exit Select
                Case CatDevice.CancelType.ServerError
                    WinCon.NotifyAction("ServerError")
                    Exit Select
                Case CatDevice.CancelType.CardUnable
                    WinCon.NotifyAction("BadCard")
                    Exit Select
                Case CatDevice.CancelType.DifferentCard
                    WinCon.NotifyAction("DifferentCard")
                    Exit Select
                Case CatDevice.CancelType.NonBalance
                    WinCon.NotifyAction("NonBalance")
                    Exit Select
                Case CatDevice.CancelType.Cancel
                    If _CancelEventArgs.ReadValue Then
                        WinCon.NotifyAction("Eject2")
                    Else
                        WinCon.NotifyAction("Eject1")
                    End If
                    Exit Select
                Case Else
                    WinCon.NotifyAction("Retry")
                    Exit Select

            End Select
        End If

    End Sub

    ''' <summary>
    ''' The credit card window is hidden on every way out, including the Error transition.
    ''' </summary>
    Public Overrides Sub LeaveState()
        WinCon.HideWindow(GetType(CreditcardWindow), False)
        RemoveHandler CAT.CardEject, AddressOf CAT_CardEject
        RemoveHandler CAT.CardRemoved, AddressOf CAT_CardRemoved
        RemoveHandler CAT.ExecutionError, AddressOf CAT_Error
    End Sub

#Region "Event Handler"

    ''' <summary>
    ''' Only credit cancels turn the buzzer on, while CAT_CardRemoved turns it off for every kind of
    ''' cancel.
    ''' </summary>
    Private Sub CAT_CardEject(ByVal sender As Object, ByVal e As EventArgs)
        If _CancelEventArgs.IsCredit Then
            MoneyUnit.BuzzerOn()
        ElseIf _CancelEventArgs.Indicate Then
            If _CancelEventArgs.ReadValue Then
            Else
            End If
        End If
    End Sub

    ''' <summary>
    ''' The target was fixed in EnterState, so removing the card resumes the flow the caller asked
    ''' for.
    ''' </summary>
    Private Sub CAT_CardRemoved(ByVal sender As Object, ByVal e As EventArgs)
        MoneyUnit.BuzzerOff()
        TransitState(_ToState)

    End Sub

    ''' <summary>
    ''' A device error during the eject goes to the Error state with the CAT code, whatever target
    ''' was set.
    ''' </summary>
    Private Sub CAT_Error(ByVal sender As Object, ByVal e As CatDevice.ErrorEventArgs)
        TransitState(ControlState.Error, e.Code)
    End Sub

#End Region

End Class
