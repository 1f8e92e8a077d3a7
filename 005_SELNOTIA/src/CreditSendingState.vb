' Sends the credit sale to the CAT device and follows it until it completes, fails or is aborted.
' EnterState subscribes to the device and button events, decides whether abort is allowed for the
' configured terminal, sends the sale and starts a one-second DispatcherTimer. Device display ids
' drive the screen and turn abort on or off. Each timer tick counts down the abort delay and
' watches the timeout started by display id 10. LeaveState removes every handler and stops the
' timer.
Imports System.Windows.Threading
Imports SELNOTIA.PMHost

Public Class CreditSendingState
    Inherits StateBase

    Private Const TIMEOUT_THRESHOLD As Integer = 10
    Private _Timer As New DispatcherTimer
    Private _TimeoutCount As Integer = -1
    ''' <summary>
    ''' Counts down once per tick from 5 and sets how long an abort waits after the sale was sent.
    ''' </summary>
    Private _CancelCount As Integer
    Private _PINFirst As Boolean
    ''' <summary>
    ''' Cleared once an abort is scheduled and by each display change, so a second cancel press does
    ''' nothing until display id 2 or 4 allows abort again.
    ''' </summary>
    Private _AbortEnabled As Boolean

    Public Sub New()
        MyBase.New(ControlState.CreditSending)

    End Sub

    Public Overrides Sub EnterState(stateobj As Object)
        AddHandler CAT.DisplayIdChanged, AddressOf CAT_DisplayIdChanged
        AddHandler CAT.CancelCompleted, AddressOf CAT_Aborted
        AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked

        _PINFirst = True
        _AbortEnabled = False

        AddHandler CAT.SalesCompleted, AddressOf CAT_SalesResult
        AddHandler CAT.ExecutionError, AddressOf CAT_Error

        ' Only the four listed terminal names enable abort from the start; the comparison is
        ' case-sensitive, which is why three Panasonic spellings are listed.
        Select Case My.Settings.CAT
            Case "NEC"
                _AbortEnabled = True
                WinCon.NotifyAction("Progress")
            Case "J-Mups"
                _AbortEnabled = True
            Case "Panasonic", "panasonic", "PANASONIC"
                _AbortEnabled = True
            Case "DEMO"
                _AbortEnabled = True
        End Select

        Dim room As RoomInfo = DataManager.GetInstance.SummaryRoomInfo
        Dim pay As TransactionData = DataManager.GetInstance.TransactionData

        CAT.CurrentPaymentMethod = pay.PaymentMethod

        ' The device gets the net amount and the tax total; for example, a bill of 1100 with 100
        ' inside tax and 0 outside tax sends 1000 and 100.
        CAT.SendSales(room.BilledAmount - (room.OutsideTax + room.InsideTax), room.OutsideTax + room.InsideTax)

        _CancelCount = 5


        _Timer = New DispatcherTimer()
        _Timer.Interval = New TimeSpan(0, 0, 1)
        _Timer.Start()

        AddHandler _Timer.Tick, AddressOf _TimerTick

    End Sub

    Public Overrides Sub LeaveState()
        RemoveHandler CAT.DisplayIdChanged, AddressOf CAT_DisplayIdChanged
        RemoveHandler CAT.CancelCompleted, AddressOf CAT_Aborted
        RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked

        RemoveHandler CAT.SalesCompleted, AddressOf CAT_SalesResult
        RemoveHandler CAT.ExecutionError, AddressOf CAT_Error

        RemoveHandler _Timer.Tick, AddressOf _TimerTick
        _Timer.Stop()
    End Sub

    Private Sub CAT_SalesResult(sender As Object, e As CatDevice.SalesResultEventArgs)
        ' A cancel reported in the result goes to cancelling with 3, alongside the 1 and 2 used by
        ' the PIN state.
        If e.CancelRequested Then
            TransitState(ControlState.CreditCancelling, &H3)
            Exit Sub
        End If

        Dim trans As TransactionData = Dataman.TransactionData
        trans.PaymentMethod = CAT.CurrentPaymentMethod

        ' The final payment method comes from the returned credit transaction and is copied back
        ' to the device so that both agree.
        trans.CreditTran = CAT.GetCreditTransaction()
        trans.PaymentMethod = trans.CreditTran.Method


        CAT.CurrentPaymentMethod = trans.CreditTran.Method

        TransitState(ControlState.CreditCompleting)
    End Sub

    Private Sub CAT_Error(ByVal sender As Object, ByVal e As CatDevice.ErrorEventArgs)
        ' A PIN retry returns to PIN entry with 1 as its state object; otherwise non-fatal errors
        ' eject the card and fatal ones pass the code and detailed info to Error.
        If e.PinRetryRequied Then
            TransitState(ControlState.CreditInputPIN, 1)
        ElseIf Not e.IsFatal Then
            TransitState(ControlState.CreditEjectForError, e.Code)
        Else
            TransitState(ControlState.Error, {e.Code, e.DetailedInfo})
        End If
    End Sub

    Private Sub CAT_DisplayIdChanged(sender As Object, e As CatDevice.DisplayIdEevntArgs)
        ' Any new display stops a running timeout and blocks abort; only ids 2 and 4 allow abort
        ' again, and id 10 starts the timeout.
        StopTimeOut()
        _AbortEnabled = False
        Select Case e.DisplayId
            Case 1 : WinCon.NotifyAction("Initialize")
            Case 2 : _AbortEnabled = True : WinCon.NotifyAction("InsertCard")
            Case 4 : _AbortEnabled = True : WinCon.NotifyAction("InsertCard")
            Case 3, 5, 9
            Case 6
                If _PINFirst Then _PINFirst = False
                WinCon.NotifyAction("InputPIN")
            Case 7 : WinCon.NotifyAction("Progress")
            Case 8 : WinCon.NotifyAction("Continuous")
            Case 10 : WinCon.NotifyAction("ToMS") : StartTimeOut()
            Case 11 : WinCon.NotifyAction("BadCard")
            Case 995, 996, 997, 998 ' Do Nothing

            Case 999 : WinCon.NotifyAction("Error3")
        End Select
    End Sub

    Private Sub CAT_Aborted(sender As Object, e As CatDevice.CancelEventArgs)
        TransitState(ControlState.CreditEjecting, e)
    End Sub

    Private Sub WinCon_ButtonClicked(sender As Object, e As WindowController.ButtonClickedEventArgs)
        If e.WindowName <> "CreditcardWindow" Then Return

        If e.ButtonName = "PaymentCancel" Then
            DataManager.GetInstance.TopBack = True

            If _AbortEnabled Then
                _AbortEnabled = False
                ' Example: a press two ticks after the sale gives 3 * 1000 = 3000; from the fifth
                ' tick on the count is zero or negative, so 100 is used.
                Util.ExeTimer(Math.Max(100, _CancelCount * 1000), Sub() CAT.AbortSales())
            End If
        ElseIf e.ButtonName = "Back" Then
            DataManager.GetInstance.TopBack = False

            If _AbortEnabled Then
                _AbortEnabled = False
                Util.ExeTimer(Math.Max(100, _CancelCount * 1000), Sub() CAT.AbortSales())
            End If
        ElseIf e.ButtonName = "Test" Then
            If My.Settings.CAT = "DEMO" Then
                Test()
            End If
        End If
    End Sub

    Private Sub Test()
        CAT.Test(Dataman.TransactionData.BilledAmount)
        CAT_SalesResult(Me, New CatDevice.SalesResultEventArgs())
    End Sub

    Private Sub StartTimeout()
        _TimeoutCount = 0
    End Sub

    Private Sub StopTimeout()
        _TimeoutCount = -1
    End Sub

    Private Function CheckTimeout() As Boolean
        ' With a threshold of 10 and a one-second timer, the tenth tick after StartTimeout returns
        ' True once and resets the count to -1; the tick handler then acts as if display id 2 had
        ' arrived.
        If _TimeoutCount >= 0 Then
            _TimeoutCount += 1
            If _TimeoutCount >= TIMEOUT_THRESHOLD Then
                _TimeoutCount = -1
                Return True
            End If
        End If
        Return False
    End Function

    Private Sub _TimerTick(sender As Object, e As EventArgs)
        If CheckTimeout() Then
            StopTimeout()
            CAT_DisplayIdChanged(Me, New CatDevice.DisplayIdEevntArgs() With {.DisplayId = 2})
        End If

        _CancelCount -= 1
    End Sub
End Class
