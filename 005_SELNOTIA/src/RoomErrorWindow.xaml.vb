' Yes/no modal error screen whose title and message are chosen from an error code given to the
' constructor. A Close press on the modal is reported to the window controller as "Back".
Imports System.ServiceModel.Channels
Imports System.Windows
Imports System.Windows.Threading

Public Class RoomErrorWindow
    Private _WinCon As WindowController

    Public Sub New(wincon As WindowController)
        ' Passing Nothing as the code matches no case and falls through to the generic retry
        ' message.
        Me.New(wincon, Nothing)
    End Sub

    Public Sub New(wincon As WindowController, code As String)

        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        _WinCon = wincon
        Modal.ModalType = ModalControl.ModalTypes.YesNo
        Modal.TitleText = "エラーが発生しました"

        ' Each known code overrides the default title or the message. NOPAY keeps the default
        ' title and leaves MessageText as it was, and unknown codes get a retry prompt.
        If code = "00001" Then
            Modal.TitleText = "部屋情報が見つかりません" & vbCrLf & "恐れ入りますが、" & vbCrLf & "フロントにご確認ください"
            Modal.MessageText = ""
        ElseIf code = "00011" Then
            Modal.MessageText = "未返却の貸出品がございます。" & vbCrLf & "フロントへご返却をお願いいたします"
        ElseIf code = "00012" OrElse code = "00013" Then
            Modal.MessageText = "恐れ入りますが、" & vbCrLf & "フロントにてご精算ください"
        ElseIf code = "NOPAY" Then
        ElseIf code = "ZEROPAYMENT" OrElse code = "00031" OrElse code = "00032" Then
            Modal.TitleText = "恐れ入りますが、" & vbCrLf & "フロントにてご精算ください"
            Modal.MessageText = ""
        Else
            Modal.MessageText = "恐れ入りますが、" & vbCrLf & "もう一度やり直してください"
        End If
        Modal.UpdateModalType()
    End Sub

    Private Sub ModalButton_Click(sender As Object, e As ModalControl.ModalButtonEventArgs)
        If e.ButtonType = "Close" Then
            _WinCon.NotifyClick(Me, "Back")
        End If
    End Sub

    Private Sub RoomErrorWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' The handler is attached here and removed in Closed, so each load is paired with one
        ' removal.
        AddHandler Modal.ModalButtonClick, AddressOf ModalButton_Click
    End Sub

    Private Sub RoomErrorWindow_Closed(sender As Object, e As EventArgs) Handles MyBase.Closed
        RemoveHandler Modal.ModalButtonClick, AddressOf ModalButton_Click
    End Sub
End Class
