''' <summary>
'''  クレジット会計処理状態
''' </summary>
Public Class CreditInquiringState
    Inherits StateBase
    Public Sub New()
        MyBase.New(ControlState.CreditInquiring)
    End Sub

    ''' <summary>
    ''' Subscribes before CheckCard so that the card-info or error result of the check is not
    ''' missed; LeaveState removes both handlers.
    ''' </summary>
    Public Overrides Sub EnterState(stateobj As Object)
        AddHandler CAT.CardInfo, AddressOf CAT_CardInfo
        AddHandler CAT.ExecutionError, AddressOf CAT_Error

        CAT.CheckCard()
    End Sub

    Public Overrides Sub LeaveState()
        RemoveHandler CAT.CardInfo, AddressOf CAT_CardInfo
        RemoveHandler CAT.ExecutionError, AddressOf CAT_Error
    End Sub

    Private Sub CAT_CardInfo(ByVal sender As Object, ByVal e As CatDevice.CardInfoEventArgs)
        ' A card that needs a PIN goes to PIN entry first; otherwise the sale is sent directly.
        If e.PinRequired Then
            TransitState(ControlState.CreditInputPIN)
        Else
            TransitState(ControlState.CreditSending)
        End If
    End Sub

    Private Sub CAT_Error(ByVal sender As Object, ByVal e As CatDevice.ErrorEventArgs)
        ' Fatal errors go to the Error state and others eject the card; both carry the error code.
        If e.IsFatal Then
            TransitState(ControlState.Error, e.Code)
        Else
            TransitState(ControlState.CreditEjectForError, e.Code)
        End If
    End Sub
End Class
