' Error screen whose only action, the back button, is reported to the shared window controller as
' "Back".
Imports System.Windows

Public Class CheckinRoomErrorWindow
    Private _WinCon As WindowController

    Public Sub New(wincon As WindowController)

        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        _WinCon = wincon
    End Sub

    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs) Handles BackButton.Click
        _WinCon.NotifyClick(Me, "Back")
    End Sub
End Class
