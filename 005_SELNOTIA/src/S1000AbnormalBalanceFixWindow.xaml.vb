' A cash-discrepancy fix window for a GloryMoneyUnit, which clears the difference through a
' two-stage Seisa operation on the device. Seisa_1 is visible at first. Seisa_2 is shown when the
' operation starts, and Seisa_3 when the device raises SeisaStep1Completed. SeisaCompleted, or a
' confirmed cancel, goes to EndFix, which checks the device flags and the sales report, shows the
' result and closes. Any device error offers a reset and then closes.
Imports System.Windows

Partial Public Class S1000AbnormalBalanceFixWindow

    ''' <summary>
    ''' The DirectCast in the constructor throws InvalidCastException if the device manager returns
    ''' another money unit type; the Seisa events are used from this type.
    ''' </summary>
    Private _MoneyUnit As GloryMoneyUnit

    Private _CashDifference, _CashExpected As Integer

    '手入力フラグ(手入力による返金の際は払出後の違算チェックせずに終了する)
    Private _AllowDeposit As Boolean


    Sub New()

        ' この呼び出しは、デザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        _MoneyUnit = DirectCast(DeviceManager.GetMoneyUnit, GloryMoneyUnit)

        Dim SRdata = DataManager.GetInstance.GetSalesReport

        _CashDifference = SRdata.DifferenceCash
        _CashExpected = SRdata.ExpectedCash

        UpdateBinding(_MoneyUnit.GetDepositAmount)

    End Sub


    Private Sub CashDifferenceFixWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Seisa_1.Visibility = Visibility.Visible
        Seisa_2.Visibility = Visibility.Hidden
        Seisa_3.Visibility = Visibility.Hidden

        ' Added on Loaded and removed in Closed with the same targets, so completion or error
        ' events cannot reach a closed window.
        AddHandler _MoneyUnit.OnError, AddressOf _MoneyUnit_OnError
        AddHandler _MoneyUnit.SeisaStep1Completed, AddressOf SeisaStep1Completed
        AddHandler _MoneyUnit.SeisaCompleted, AddressOf SeisaCompleted

    End Sub

    Private Sub CashDifferenceFixWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed

        RemoveHandler _MoneyUnit.OnError, AddressOf _MoneyUnit_OnError
        RemoveHandler _MoneyUnit.SeisaStep1Completed, AddressOf SeisaStep1Completed
        RemoveHandler _MoneyUnit.SeisaCompleted, AddressOf SeisaCompleted

    End Sub

    ' 戻るボタン処理
    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs)

        Close()

    End Sub

    ' 違算終了処理
    Private Sub EndFix()

        ' Counts as unresolved if either flag is True or the reported difference is not 0; the
        ' window closes either way.
        If _MoneyUnit.AbnormalBalanceCoin = True OrElse _MoneyUnit.AbnormalBalanceBill = True OrElse
           DataManager.GetInstance.GetSalesReport.DifferenceCash <> 0 Then

            MessageWindow.ShowMessage("違算は解消されませんでした。もう一度やりなおしてください。")

        Else

            MessageWindow.ShowMessage("違算は解消されました。")

        End If

        Close()

    End Sub

    ' 画面表示を更新する
    Private Sub UpdateBinding(ByVal counts As Integer)
        Me.DataContext = New With {
            .Counts = counts,
            .CashDiffarence = _CashDifference,
            .CashDiffarenceABS = Math.Abs(_CashDifference),
            .CashExpected = _CashExpected}
    End Sub

    ' エラーの場合
    Private Sub _MoneyUnit_OnError(ByVal sender As Object, ByVal e As MoneyUnit.ErrorEventArgs)

        ' No panel check here: an error at any step asks about a reset and closes the window.
        If ConfirmWindow.ShowConfirm(
           "操作はエラーになりました。",
           "リセット", "閉じる") Then

            Call DeviceManager.ResetDevices()

        End If

        Close()

    End Sub

#Region "全返金"

    Private Sub SeisaButton_Click(sender As Object, e As RoutedEventArgs) Handles SeisaButton.Click

        Seisa_2.Visibility = Visibility.Visible

        ' Seisa_2 is set visible first; the Seisa call is handed to Util.ExeTimer with 500.
        Util.ExeTimer(500, Sub() _MoneyUnit.Seisa())

    End Sub

    Private Sub SeisaStep1Completed(ByVal sender As Object, ByVal e As EventArgs)

        Seisa_3.Visibility = Visibility.Visible

    End Sub

    Private Sub SeisaCompleted(ByVal sender As Object, ByVal e As EventArgs)

        EndFix()

    End Sub


    ''' <summary>
    ''' Both cancel buttons share this handler; Yes ends through EndFix and No leaves the operation
    ''' running.
    ''' </summary>
    Private Sub SeisaCancelButton_Click(sender As Object, e As RoutedEventArgs) Handles SeisaCancelButton.Click, SeisaCancelButton2.Click
        If ConfirmWindow.ShowConfirm("処理を中断しますか？", "はい", "いいえ") Then

            EndFix()

        End If
    End Sub

#End Region

End Class
