' Waits for a credit card to be presented. It shows the card window, checks the bill against the
' credit upper limit and enables the card reader, then reacts to device and button events. A card
' being set moves on to inquiry, errors eject the card or go to Error, and Cancel switches to
' cash.
Imports System.Windows.Threading
Imports SELNOTIA.PMHost

Public Class CreditWaitingState
    Inherits StateBase

    Public Sub New()
        MyBase.New(ControlState.CreditInsertCard)
    End Sub

    Public Overrides Sub EnterState(stateobj As Object)
        AddHandler CAT.CardEnabled, AddressOf CAT_CardEnabled
        AddHandler CAT.CardSet, AddressOf CAT_CardSet
        AddHandler CAT.ExecutionError, AddressOf CAT_Error
        AddHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked

        WinCon.ShowWindow(GetType(CreditcardWindow))
        ' Processes pending window messages so that the card window is drawn before the device is
        ' called.
        System.Windows.Forms.Application.DoEvents()

        Dim Room As RoomInfo = DataManager.GetInstance().SummaryRoomInfo

        ' A limit of 0 means no limit; with a limit of 50000, a bill of 60000 ejects with
        ' CreditUpperLimit instead of enabling the card.
        If My.Settings.CreditUpperLimit = 0 OrElse Room.BilledAmount <= My.Settings.CreditUpperLimit Then
            CAT.EnableCard()
        Else
            TransitState(ControlState.CreditEjectForError, "CreditUpperLimit")
        End If
    End Sub

    Public Overrides Sub LeaveState()
        RemoveHandler CAT.CardEnabled, AddressOf CAT_CardEnabled
        RemoveHandler CAT.CardSet, AddressOf CAT_CardSet
        RemoveHandler CAT.ExecutionError, AddressOf CAT_Error
        RemoveHandler WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
    End Sub

    Private Sub CAT_CardEnabled(ByVal sender As Object, ByVal e As EventArgs)
        ' Select Case True takes the first matching case; only the on-screen prompt differs, and
        ' the same sound plays for every payment method.
        Select Case True
            Case {PaymentMethod.CreditCard, PaymentMethod.UnionPay, PaymentMethod.ContactlessEmv, PaymentMethod.MultiIF}.Contains(Dataman.TransactionData.PaymentMethod)
                WinCon.NotifyAction("InsertCard")
                Call Util.PlayMedia(Util.WavPath & "credit_operatecat.wav")
            Case Dataman.TransactionData.PaymentMethod = PaymentMethod.DebitCard
                WinCon.NotifyAction("InsertCardDebit")
                Call Util.PlayMedia(Util.WavPath & "credit_operatecat.wav")
            Case Else
                WinCon.NotifyAction("WaitHoldUp")
                Call Util.PlayMedia(Util.WavPath & "credit_operatecat.wav")
        End Select
    End Sub

    Private Sub CAT_CardSet(ByVal sender As Object, ByVal e As EventArgs)
        TransitState(ControlState.CreditInquiring)
    End Sub

    Private Sub CAT_Error(ByVal sender As Object, ByVal e As CatDevice.ErrorEventArgs)
        If e.IsFatal Then
            TransitState(ControlState.Error, e.Code)
        Else
            ' Non-fatal errors eject without passing an error code, unlike the other credit
            ' states.
            TransitState(ControlState.CreditEjectForError)
        End If
    End Sub

    Private Sub WinCon_ButtonClicked(ByVal sender As Object, ByVal e As WindowController.ButtonClickedEventArgs)
        If e.ButtonName = "Cancel" Then
            TransitState(ControlState.SwitchingToCash)
        End If

        ' Button A moves to inquiry without waiting for the card-set event.
        If e.ButtonName = "A" Then
            TransitState(ControlState.CreditInquiring)
        End If
    End Sub
End Class
