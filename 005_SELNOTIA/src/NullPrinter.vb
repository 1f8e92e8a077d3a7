' Receipt printer variant with no device. GetControl returns Nothing, and the string receipt,
' reprint and PrintText calls do nothing. Every other print call passes its arguments unchanged to
' the matching formatting routine of ReceiptPrinter. The constructor sets the paper-width flag
' from the printer settings.
Option Explicit On

Public Class NullPrinter
    Inherits ReceiptPrinter

    Public Overrides Function GetControl() As Control
        Return Nothing
    End Function

    Public Sub New()
        ' Sets _Paper80 unless the settings mention Paper58. If ReceiptPrinterParams is Nothing,
        ' ?. yields Nothing, Nothing <> True is also Nothing, and If treats that as False, so
        ' _Paper80 keeps its prior value. A value such as Width=80 gives False <> True = True,
        ' which sets it.
        If My.Settings.ReceiptPrinterParams?.Contains("Paper58") <> True Then
            _Paper80 = True
        End If
    End Sub

    Public Overrides Sub PrintReceipt(str As String)
    End Sub

    Public Overrides Sub PrintReceipt(ri As PMHost.RoomInfo, td As TransactionData)
        Format(ri, td)
    End Sub

    Public Overrides Sub PrintReReceipt(list As List(Of String))

    End Sub

    Public Overrides Sub PrintRyoshusho(ri As PMHost.RoomInfo, td As TransactionData, ryi As PMHost.RyoshushoInfo)
        FormatRyoshusho(ri, td, ryi)
    End Sub
    Public Overrides Sub PrintEmoneyAndQRInfo(ri As PMHost.RoomInfo, td As TransactionData)
        FormatEmoneyAndQRInfo(ri, td)
    End Sub
    Public Overrides Sub PrintEmoneyReprint(ct As CreditTransactionData)
        FormatEmoneyReprint(ct)
    End Sub
    Public Overrides Sub PrintCreditReceipt(ctd As CreditTransactionData)
        ' When SignRequired is set, the routine runs twice, first with True and then with False;
        ' otherwise only the False pass runs.
        If ctd.SignRequired Then
            FormatCredit(ctd, True)
        End If
        FormatCredit(ctd, False)
    End Sub

    Public Overrides Sub PrintMoneyReport()
        FormatMoneyReport()
    End Sub

    Public Overrides Sub PrintSalesReport(Report As DataManager.SalesReportData)
        FormatSalesReport(Report)
    End Sub

    Public Overrides Sub PrintDepositAndWithdrawReport(deposit As Boolean, fixDifference As Boolean, cnt1 As Integer, cnt5 As Integer, cnt10 As Integer, cnt50 As Integer, cnt100 As Integer, cnt500 As Integer, cnt1000 As Integer, cnt2000 As Integer, cnt5000 As Integer, cnt10000 As Integer)
        FormatDepositReport(deposit, fixDifference, cnt1, cnt5, cnt10, cnt50, cnt100, cnt500, cnt1000, cnt2000, cnt5000, cnt10000)
    End Sub

    Public Overrides Sub PrintCollectReport(cnt1 As Integer, cnt5 As Integer, cnt10 As Integer, cnt50 As Integer, cnt100 As Integer, cnt500 As Integer, cnt1000 As Integer, cnt2000 As Integer, cnt5000 As Integer, cnt10000 As Integer, req1 As Integer, req5 As Integer, req10 As Integer, req50 As Integer, req100 As Integer, req500 As Integer, req1000 As Integer, req2000 As Integer, req5000 As Integer, req10000 As Integer)
        FormatCollectReport(cnt1, cnt5, cnt10, cnt50, cnt100, cnt500, cnt1000, cnt2000, cnt5000, cnt10000, req1, req5, req10, req50, req100, req500, req1000, req2000, req5000, req10000)
    End Sub

    Public Overrides Function PrintText(data As String) As Integer
        ' Always returns 0 without using data.
        Return 0
    End Function
End Class
