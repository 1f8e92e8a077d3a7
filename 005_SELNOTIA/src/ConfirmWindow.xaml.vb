''' <summary>
''' ConfirmWindow.xaml에 대한 상호 작용 논리
''' </summary>
Public Class ConfirmWindow
    Public Sub New()


        InitializeComponent()

        ' 이 지점 아래에 초기화 코드를 추가하십시오.
    End Sub

    ''' <summary>
    ''' Blocks until the user answers; ButtonA returns True and ButtonB returns False. Closing the
    ''' window any other way also returns False.
    ''' </summary>
    Public Shared Function ShowConfirm(ByVal message As String, ByVal truebutton As String, ByVal falsebutton As String) As Boolean
        Logger.WriteTrace("SELNOTIA", "ShowConfirmWindow {0}", {message})

        Dim popup = New ConfirmWindow
        popup.Message.Content = message
        popup.ButtonA.Content = truebutton
        popup.ButtonB.Content = falsebutton
        Return popup.ShowDialog().Value

    End Function

    Private Sub ButtonA_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonA.Click
        Logger.WriteTrace("SELNOTIA", "ConfirmWindowResult=True")

        ' Setting DialogResult is what ShowDialog hands back to ShowConfirm.
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub ButtonB_Click(sender As Object, e As RoutedEventArgs) Handles ButtonB.Click
        Logger.WriteTrace("SELNOTIA", "ConfirmWindowResult=False")

        Me.DialogResult = False
        Me.Close()
    End Sub
End Class
