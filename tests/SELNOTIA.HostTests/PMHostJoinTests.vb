Imports SELNOTIA.PMHost

''' <summary>
''' キオスクから PMHost への各ジョブ。DataManager の作業スレッドは画面 (WindowController, WPF) を参照していて
''' Mono では動かないため、DataManager が組み立てる引数のまま PMHostServiceClient (設定ファイルのエンドポイント) を呼ぶ。
''' </summary>
<Collection("PMHost")>
Public Class PMHostJoinTests
    Private ReadOnly Host As RunningHost

    Public Sub New(ByVal host As RunningHost)
        Me.Host = host
    End Sub

    ' DataManager.GetTerminalInfo と同じ形 (端末番号は設定の既定値 1、釣銭機なしの状態)
    Private Shared Function Session() As PMHostServiceClient
        Dim c As New PMHostServiceClient()
        c.RequestSession(New TerminalInfo With {.TerminalID = 1, .MoneyUnitCounts = "", .MoneyUnitStatus = "", .PrinterStatus = "", .OnError = False})
        Return c
    End Function

    ' 精算: 問い合わせ (RequestCheckout2)、クレジットでの支払確定 (CommitCheckout)、領収書 (RequestIssueRyoshusho)
    <Fact>
    Public Sub CheckoutInquiryPaymentAndReceipt()
        Dim c = Session()
        Dim ri As RoomInfo = c.RequestCheckout2("201", True, False, "", 0, "", 0, "", 0, "")
        Assert.Equal(0, ri.ResultCode)
        Assert.Equal("201", ri.RoomNumber)
        Assert.True(ri.BilledAmount > 0)

        ' タッチ決済はクレジットとして送る (DataManager の置き換え)
        Dim method As PaymentMethod = PaymentMethod.ContactlessEmv
        If method = PaymentMethod.ContactlessEmv Then method = PaymentMethod.CreditCard
        Dim cpinfo As New CreditPaymentInfo With {.ChargeAmount = ri.BilledAmount, .SlipNo = "00123", .TransactionDate = Date.Now}
        Dim pd1 As New PaymentDetails With {.PaymentMethod = method, .ReceivedAmount = cpinfo.ChargeAmount}
        Dim r As PaymentResult = c.CommitCheckout(method, cpinfo, New PaymentDetails() {pd1})
        Assert.Equal(0, r.ResultCode)
        Assert.Contains("PaymentMethod=2", Host.BackOfficeLog.ToString())
        ' PMHost はクレジット (PaymentMethods.Credit) として受けた
        Assert.Contains("CommitCheckout(1, Credit)", String.Concat(Directory.GetFiles(Path.Combine(Host.Root, "app"), "PMHOST_*.log").Select(AddressOf File.ReadAllText)))

        Dim ry As RyoshushoInfo = c.RequestIssueRyoshusho(r.SlipNo)
        Assert.Equal(0, ry.ResultCode)
    End Sub

    ' 日計: 締めの送信 (SendDailyClosingInfo) と担当者マスタの取得 (GetMaster("TANTO"))
    <Fact>
    Public Sub DailyClosingAndClerkMaster()
        Dim c As New PMHostServiceClient()
        Dim dci As New DailyClosingInfo With {.TotalDepositAmount = 0, .TotalWithdrawAmount = 0, .TotalSales = 0, .ExpectedCashAmount = 0, .ActualCashAmount = 0, .CollectCounts = "0,0,0,0,0,0,0,0,0,0", .ClerkID = 1}
        c.RequestSession(New TerminalInfo With {.TerminalID = 2})
        Assert.Equal(0, c.SendDailyClosingInfo(dci).ResultCode)

        Dim ft As FileTransfer = c.GetMaster("TANTO", False)
        Assert.Equal(0, ft.ResultCode)
        Assert.Equal(File.ReadAllBytes(Path.Combine(Host.Work, "TANTO.LST")), ft.Content)
    End Sub

    ' 端末状態の通知 (UpdateTerminalStatus) と店舗情報 (GetStoreInfo)
    <Fact>
    Public Sub TerminalStatusAndStoreInfo()
        Dim c = Session()
        c.UpdateTerminalStatus(New TerminalInfo With {.TerminalID = 1, .MoneyUnitCounts = "1:0", .MoneyUnitStatus = "", .PrinterStatus = "PAPERNEAR", .OnError = True})
        Dim si As StoreInfo = c.GetStoreInfo()
        Assert.Equal(0, si.ResultCode)
        Assert.True(si.VacantRooms > 0)
    End Sub
End Class
