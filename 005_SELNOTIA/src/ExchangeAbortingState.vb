''' <summary>
''' Cancels a money exchange by stopping deposits, handing back the inserted money, waiting until it
''' is removed, and then returning to Init. It uses the same flag handshake as cash payment
''' aborting: callbacks enable leaving, while MoneyRemoved or a change timeout ends waiting. There
''' is no window, no transaction handling and no configurable target. Money unit errors go straight
''' to the Error state.
''' </summary>
Public Class ExchangeAbortingState
    Inherits StateBase

    Public Sub New()
        MyBase.New(ControlState.ExchangeAborting)

    End Sub

    Private _CallbackEnabled As Boolean
    Private _LeaveEnabled As Boolean
    Private _Waiting As Boolean

    Public Overrides Sub EnterState(stateobj As Object)
        AddHandler MoneyUnit.OnError, AddressOf MoneyUnit_Error
        AddHandler MoneyUnit.MoneyRemoved, AddressOf MoneyUnit_MoneyRemoved

        _CallbackEnabled = True
        _LeaveEnabled = False
        _Waiting = False
        MoneyUnit.DisallowDeposit(AddressOf DisallowDepositCallback)
    End Sub

    Public Overrides Sub LeaveState()
        _CallbackEnabled = False

        MoneyUnit.BuzzerOff()

        RemoveHandler MoneyUnit.OnError, AddressOf MoneyUnit_Error
        RemoveHandler MoneyUnit.MoneyRemoved, AddressOf MoneyUnit_MoneyRemoved
    End Sub

    Private Sub DisallowDepositCallback()
        If _CallbackEnabled Then
            MoneyUnit.RepayDeposit(AddressOf RepayDepositCallback)
        End If
    End Sub

    Private Sub RepayDepositCallback()
        If _CallbackEnabled Then
            ' With nothing deposited, no wait or buzzer starts, so the next tick returns to Init.
            If MoneyUnit.GetDepositAmount > 0 Then
                _Waiting = True
                MoneyUnit.BuzzerOn()
            End If
            _LeaveEnabled = True
        End If
    End Sub

    Private Sub MoneyUnit_MoneyRemoved(sender As Object, e As EventArgs)
        If _LeaveEnabled Then
            _Waiting = False
        End If
    End Sub

    Private Sub MoneyUnit_Error(sender As Object, e As MoneyUnit.ErrorEventArgs)
        TransitState(ControlState.Error, New String() {e.Code, e.AdditionalInformation})
    End Sub

    ''' <summary>
    ''' Elapsed seconds frozen once repayment finishes; the five-second change timeout counts from
    ''' it.
    ''' </summary>
    Private _Removed As Double

    Public Overrides Sub TimerTick(elapsed As TimeSpan)
        If Not _LeaveEnabled Then
            ' Updated only while repayment is still pending, so it keeps roughly the moment
            ' leaving became possible.
            _Removed = elapsed.TotalSeconds
        End If
        If _Waiting Then
            If _LeaveEnabled Then
                ' For example, if frozen at 4.0, waiting ends on the first tick after 9.0 seconds
                ' once no change remains.
                If Not MoneyUnit.ChangeExist AndAlso elapsed.TotalSeconds > _Removed + 5 Then
                    _Waiting = False
                End If
            End If
        Else
            If _LeaveEnabled Then

                TransitState(ControlState.Init, Nothing)
            End If

        End If
    End Sub

End Class
