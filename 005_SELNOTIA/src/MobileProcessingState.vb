''' <summary>
''' Starts or retries a mobile payment sale and waits for the device's result events. A False or
''' Nothing state object starts a new Alipay sale for the summary bill, while True, sent by the
''' error screen's Retry, calls RetrySales. On success the device's transaction details are copied
''' into a credit transaction record, saved, and the state moves to SendPayment; on error the event
''' arguments are handed to MobileErrorState.
''' </summary>
Public Class MobileProcessingState
    Inherits StateBase
    Public Sub New()
        MyBase.New(ControlState.MobileProcessing)
    End Sub

    Public Overrides Sub EnterState(stateobj As Object)
        AddHandler Mobile.SalesCompleted, AddressOf Mobile_SalesResult
        AddHandler Mobile.ExecutionError, AddressOf Mobile_Error
        ' CBool of Nothing is False, so entries from the code input screen start a new sale.
        If Not CBool(stateobj) Then
            Dim ri = Dataman.SummaryRoomInfo
            Dataman.TransactionData.PaymentMethod = PaymentMethod.Alipay
            Mobile.CurrentPaymentMethod = Dataman.TransactionData.PaymentMethod
            ' The bill is split into net amount and total tax; for BilledAmount 1100 with
            ' OutsideTax 0 and InsideTax 100, the device gets 1000 and 100.
            Mobile.SendSales(ri.BilledAmount - (ri.OutsideTax + ri.InsideTax), ri.OutsideTax + ri.InsideTax)
        Else
            Mobile.RetrySales()
        End If
    End Sub

    Public Overrides Sub LeaveState()
        RemoveHandler Mobile.SalesCompleted, AddressOf Mobile_SalesResult
        RemoveHandler Mobile.ExecutionError, AddressOf Mobile_Error
    End Sub

    Private Sub Mobile_Error(sender As Object, e As CatDevice.ErrorEventArgs)
        TransitState(ControlState.MobileError, e)
    End Sub

    Private Sub Mobile_SalesResult(sender As Object, e As CatDevice.SalesResultEventArgs)

        ' The method reported by the device is copied back so the transaction records what the
        ' device used.
        Dataman.TransactionData.PaymentMethod = Mobile.CurrentPaymentMethod

        Dim tr As New CreditTransactionData
        tr.Method = Mobile.CurrentPaymentMethod
        tr.ChargeAmount = Mobile.ChargeAmount
        tr.SequenceNo = Mobile.SequenceNo
        tr.TrnDate = Mobile.TrnDate
        tr.TerminalNo = Mobile.TerminalNo
        tr.TransactionType = Mobile.TransactionType
        tr.SlipNo = Mobile.SlipNo
        tr.ChargeAmount = Mobile.ChargeAmount
        tr.CompanyName = Mobile.CompanyName
        tr.MemberCode = Mobile.MemberCode
        tr.Expiration = Mobile.Expiration
        tr.AuthNo = Mobile.AuthNo
        tr.KID = Mobile.KID
        tr.ProductDiv = Mobile.ProductDiv
        tr.MerchantName = Mobile.MerchantName
        tr.MerchantTelNo = Mobile.MerchantTelNo
        tr.Inform1 = Mobile.Inform1
        tr.Inform2 = Mobile.Inform2
        tr.Inform3 = Mobile.Inform3
        tr.CardSeqNo = Mobile.CardSeqNo
        tr.ATC = Mobile.ATC
        tr.AID = Mobile.AID
        tr.ApplicationLabel = Mobile.ApplicationLabel
        tr.NFCLabel = Mobile.NFCLabel
        tr.ARC = Mobile.ARC
        tr.Receipt = Mobile.Receipt
        tr.Title = Mobile.Title
        tr.FAILURE_INFO = Mobile.FAILURE_INFO
        Dataman.TransactionData.CreditTran = tr
        Dataman.SaveCreditTransaction(tr, Dataman.TransactionData)
        TransitState(ControlState.SendPayment, Nothing)
    End Sub

End Class
