' Shows a reprint screen that lists the credit terminal's payment methods as radio buttons and
' asks the terminal to reprint using the chosen one. Loaded builds the list and subscribes to the
' terminal's sales, cancel and error events. OK copies the checked choice back to the terminal and
' calls RePrint. The event that then arrives prints a receipt for a completed sale, or shows a
' message for cancel or error. Each of these paths, and the Cancel button, ends in Close, which
' unsubscribes and collapses the control.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class J_MupsReprintControl

    ''' <summary>
    ''' Set on Loaded, and used by OK and by every handler after that.
    ''' </summary>
    Private _CAT As CatDevice

    Public Sub New()

        InitializeComponent()

    End Sub

    Private Sub J_MupsReprintControl_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        _CAT = DeviceManager.GetCreditTerminal()

        ' RenderTransform does not affect layout, so the 1.5 scale enlarges buttons only on
        ' screen; the margin is what the WrapPanel reserves between them. One transform group is
        ' shared by all buttons.
        Dim margin As Thickness = New Thickness(70, 20, 0, 0)
        Dim trans As New TransformGroup
        trans.Children.Add(New ScaleTransform(1.5, 1.5))

        For Each item As PaymentMethod In _CAT.GetSupportedPaymentMethods()
            ' MultiIF is never offered as a choice.
            If item = PaymentMethod.MultiIF Then
                ' MultiIFは除外
            Else
                Dim rdo As RadioButton = New RadioButton()
                rdo.Content = PaymentMethodUtil.GetName(item)
                rdo.FontSize = 18
                rdo.Margin = margin

                ' The terminal's current method starts checked. RecentLabel is filled only when
                ' the terminal allows the recent method to be named.
                If item = _CAT.CurrentPaymentMethod Then
                    rdo.IsChecked = True
                    ' 最近の決済方法を名指ししてよい時だけラベル作成する
                    If _CAT.CanGetRecentPaymentMethod Then
                        RecentLabel.Content = PaymentMethodUtil.GetName(item)
                    End If
                End If

                rdo.RenderTransform = trans
                PaymentWrapPanel.Children.Add(rdo)
            End If
        Next

        'ベースイベントハンドラ
        AddHandler _CAT.SalesCompleted, AddressOf CAT_SalesResult
        AddHandler _CAT.CancelCompleted, AddressOf CAT_Cancel
        AddHandler _CAT.ExecutionError, AddressOf CAT_Error

    End Sub

    Private Sub OKButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles OKButton.Click

        ' The overlay stays up until a terminal event handler calls Close.
        LoadingGrid.Visibility = Windows.Visibility.Visible

        For Each item In PaymentWrapPanel.Children
            If TypeOf item Is RadioButton Then
                If CType(item, RadioButton).IsChecked Then
                    For Each payment As PaymentMethod In _CAT.GetSupportedPaymentMethods()
                        ' The match is made by display name, so if two methods shared a name the
                        ' later one in the list would win. If nothing is checked,
                        ' CurrentPaymentMethod stays unchanged.
                        If CStr(CType(item, RadioButton).Content) = PaymentMethodUtil.GetName(payment) Then
                            _CAT.CurrentPaymentMethod = payment
                        End If
                    Next
                End If
            End If
        Next

        ' The outcome arrives through the subscribed events, not from this call.
        _CAT.RePrint()

    End Sub

    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancelButton.Click
        Close()
    End Sub

    ''' <summary>
    ''' 決済完了
    ''' </summary>
    ''' <param name="sender">Sender Object</param>
    ''' <param name="e">Event Arguments</param>
    Private Sub CAT_SalesResult(ByVal sender As Object, ByVal e As CatDevice.SalesResultEventArgs)
        ' Receipt data is read back from the terminal rather than from the event arguments.
        Dim creditData As CreditTransactionData = _CAT.GetCreditTransaction()

        If PaymentMethodUtil.IsContactlessEmoneyPayment(creditData.Method) Then
            'emoney 印刷
            DeviceManager.GetPrinter.PrintEmoneyReprint(creditData)
        Else
            'クレジット印字
            DeviceManager.GetPrinter.PrintCreditReceipt(creditData)
        End If

        Close()
    End Sub

    ''' <summary>
    ''' 決済キャンセル
    ''' </summary>
    ''' <param name="sender">Sender Object</param>
    ''' <param name="e">Event Arguments</param>
    Private Sub CAT_Cancel(ByVal sender As Object, ByVal e As CatDevice.CancelEventArgs)
        ' Close runs first so the overlay is hidden before the message appears.
        Close()
        MessageWindow.ShowMessage("キャンセルしました")
    End Sub

    ''' <summary>
    ''' エラー発生
    ''' </summary>
    Private Sub CAT_Error(ByVal sender As Object, ByVal e As CatDevice.ErrorEventArgs)
        Close()
        MessageWindow.ShowMessage("エラーが発生したため中止しました")
    End Sub

    Private Sub Close()
        ' Removing the handlers keeps later terminal events from reaching this hidden control. The
        ' control is collapsed, not removed from its parent.
        RemoveHandler _CAT.SalesCompleted, AddressOf CAT_SalesResult
        RemoveHandler _CAT.CancelCompleted, AddressOf CAT_Cancel
        RemoveHandler _CAT.ExecutionError, AddressOf CAT_Error

        LoadingGrid.Visibility = Windows.Visibility.Hidden
        Me.Visibility = Windows.Visibility.Collapsed
    End Sub

End Class
