' Non-modal notice window that plays a coin animation and closes itself when the money unit raises
' CloseCoinCover or OnError, or when the user presses Back. It subscribes to the money unit on
' Loaded, unsubscribes on Closed and releases the animation image at that point.
Imports System.IO
Imports System.Windows
Imports System.Windows.Forms.Integration
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Threading

Public Class NotifyCoinCloseWindow
    Private _GloryMoneyUnit As GloryMoneyUnit
    Private _CoinPictureBox As Global.System.Windows.Forms.PictureBox

    Public Shared Sub ShowNotifyCoinCloseWindow()
        Dim dialog As NotifyCoinCloseWindow = New NotifyCoinCloseWindow()

        dialog.Show()
    End Sub

    Private Sub WindowsFormsHost_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim host As WindowsFormsHost = CType(sender, WindowsFormsHost)
        Dim pb As Global.System.Windows.Forms.PictureBox = CType(host.Child, Global.System.Windows.Forms.PictureBox)
        ' Image.FromFile keeps the file open until the image is disposed, which is why the Closed
        ' handler disposes it.
        pb.Image = System.Drawing.Image.FromFile(Util.AppPath & "res\s1000_coin_open.gif")
        _CoinPictureBox = pb
    End Sub

    Private Sub NotifyCoinOpenWindow_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        _GloryMoneyUnit = DeviceManager.GetMoneyUnit()
        AddHandler _GloryMoneyUnit.CloseCoinCover, AddressOf _MoneyUnit_CloseCoinCover
        AddHandler _GloryMoneyUnit.OnError, AddressOf _MoneyUnit_OnError
    End Sub
    ''' <summary>
    ''' Handlers are removed first because the money unit comes from DeviceManager and may outlive
    ''' this window. Without this, it would keep a reference to the window and call Close on a
    ''' window already closed.
    ''' </summary>
    Private Sub NotifyCoinOpenWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        RemoveHandler _GloryMoneyUnit.CloseCoinCover, AddressOf _MoneyUnit_CloseCoinCover
        RemoveHandler _GloryMoneyUnit.OnError, AddressOf _MoneyUnit_OnError
        If _CoinPictureBox IsNot Nothing AndAlso _CoinPictureBox.Image IsNot Nothing Then
            Dim img As System.Drawing.Image = _CoinPictureBox.Image
            ' The picture box is detached before Dispose so it never paints an image that has
            ' already been disposed.
            _CoinPictureBox.Image = Nothing
            img.Dispose()
        End If
    End Sub
    Private Sub _MoneyUnit_CloseCoinCover(sender As Object, e As EventArgs)
        Me.Close()
    End Sub
    Private Sub _MoneyUnit_OnError(sender As Object, e As MoneyUnit.ErrorEventArgs)
        Me.Close()
    End Sub
    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs) Handles BackButton.Click
        Me.Close()
    End Sub
End Class
