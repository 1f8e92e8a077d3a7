' Lets the operator pick a payment method on the credit terminal and ask it to reprint the
' previous slip. Loading builds one radio button per supported method and subscribes to the
' terminal's events, and OK maps the checked caption back to a method before calling RePrint. The
' event that arrives prints or shows a message, then Close detaches the handlers and hides the
' control.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class GCATCOMMReprintControl

    Private _CAT As CatDevice

    Private Sub GCATCOMMReprintControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me._CAT = DeviceManager.GetCreditTerminal()

        Dim margin As New Thickness(70, 20, 0, 0)

        ' One transform group is shared by all buttons, drawing each at 1.5 times size without
        ' changing its layout size.
        Dim transformGroup = New TransformGroup
        transformGroup.Children.Add(New ScaleTransform(1.5, 1.5))

        For Each method In _CAT.GetSupportedPaymentMethods
            If Not method = PaymentMethod.MultiIF Then
                Dim rbtn As New RadioButton
                rbtn.Content = PaymentMethodUtil.GetName(method)
                rbtn.FontSize = 18
                rbtn.Margin = margin

                ' Pre-selects the terminal's current method, and the recent-method label is filled
                ' only when the terminal reports it can supply one.
                If method = _CAT.CurrentPaymentMethod Then
                    rbtn.IsChecked = True
                    If Me._CAT.CanGetRecentPaymentMethod Then
                        RecentLabel.Content = PaymentMethodUtil.GetName(method)
                    End If
                End If

                rbtn.RenderTransform = transformGroup
                PaymentWrapPanel.Children.Add(rbtn)
            End If
        Next

        AddHandler _CAT.SalesCompleted, AddressOf CAT_SalesResult
        AddHandler _CAT.CancelCompleted, AddressOf CAT_Cancel
        AddHandler _CAT.ExecutionError, AddressOf CAT_Error

    End Sub

    Private Sub OKButton_Click(sender As Object, e As RoutedEventArgs) Handles OKButton.Click
        LoadingGrid.Visibility = Visibility.Visible

        For Each child In PaymentWrapPanel.Children
            If TypeOf child Is RadioButton Then
                If CType(child, RadioButton).IsChecked Then
                    For Each method In _CAT.GetSupportedPaymentMethods
                        ' Matching is by display name, so if two methods share a name, the last
                        ' one in the list wins.
                        If CStr(CType(child, RadioButton).Content) = PaymentMethodUtil.GetName(method) Then
                            _CAT.CurrentPaymentMethod = method
                        End If
                    Next
                End If
            End If
        Next

        _CAT.RePrint()

    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        Close()
    End Sub

    Private Sub CAT_SalesResult(ByVal sender As Object, ByVal e As CatDevice.SalesResultEventArgs)
        Dim receipt As CreditTransactionData = _CAT.GetCreditTransaction()
        ' A missing transaction means there is no printable data: either the last slip is absent
        ' or the last operation was a balance inquiry.
        If receipt IsNot Nothing Then
            If PaymentMethodUtil.IsContactlessEmoneyPayment(receipt.Method) Then
                DeviceManager.GetPrinter().PrintEmoneyReprint(receipt)
            Else
                DeviceManager.GetPrinter().PrintCreditReceipt(receipt)
            End If
        Else
            MessageWindow.ShowMessage("印字データがありません" & vbCrLf & "直前伝票データがないか" & vbCrLf & "直前操作が残高照会でした")
        End If
        Close()
    End Sub

    Private Sub CAT_Cancel(ByVal sender As Object, ByVal e As CatDevice.CancelEventArgs)
        Close()
        MessageWindow.ShowMessage("キャンセルしました")
    End Sub

    Private Sub CAT_Error(ByVal sender As Object, ByVal e As CatDevice.ErrorEventArgs)
        Close()

        ' Code W0P00001 is reported as no previous slip data, and every other code gets a generic
        ' abort message.
        If e.Code = "W0P00001" Then
            MessageWindow.ShowMessage("直前伝票データがありませんでした")
        Else
            MessageWindow.ShowMessage("エラーが発生したため中止しました")
        End If
    End Sub

    ''' <summary>
    ''' Detaching the handlers here keeps a later load from stacking a second set, which would run
    ''' each handler twice per event.
    ''' </summary>
    Private Sub Close()
        RemoveHandler _CAT.SalesCompleted, AddressOf CAT_SalesResult
        RemoveHandler _CAT.CancelCompleted, AddressOf CAT_Cancel
        RemoveHandler _CAT.ExecutionError, AddressOf CAT_Error
        LoadingGrid.Visibility = Visibility.Hidden
        Me.Visibility = Visibility.Collapsed
    End Sub

End Class
