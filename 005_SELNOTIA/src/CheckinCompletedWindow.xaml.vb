Imports System.Windows

Partial Public Class CheckinCompletedWindow

    Private _WinCon As WindowController

    Public Sub New(wincon As WindowController)

        ' この呼び出しは、デザイナで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        _WinCon = wincon
    End Sub

    ''' <summary>
    ''' Passes this window as the sender and "Back" as the action name, so the controller decides
    ''' what follows.
    ''' </summary>
    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs) Handles BackButton.Click
        _WinCon.NotifyClick(Me, "Back")
    End Sub

End Class
