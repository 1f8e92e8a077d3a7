' Non-modal notice window that shows a coin animation while waiting for the coin cover to open. It
' closes on whichever comes first: a DepositAmountChanged or OnError event from the money unit,
' the Back button, or a once-per-second poll finding IsOpenCoinCaver true. Loaded fetches the
' money unit, wires the timer and events, and starts polling; Closed undoes all of it and releases
' the image.
Imports System.IO
Imports System.Windows
Imports System.Windows.Forms.Integration
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Threading

Public Class NotifyCoinOpenWindow
    Private _MoneyUnit As GloryMoneyUnit
    ''' <summary>
    ''' DispatcherTimer ticks on the window's dispatcher thread, so the tick handler can call Close
    ''' directly.
    ''' </summary>
    Private _Timer As New System.Windows.Threading.DispatcherTimer
    Private _CoinPictureBox As Global.System.Windows.Forms.PictureBox

    Public Shared Sub ShowNotifyCoinOpenWindow()
        Dim dialog As NotifyCoinOpenWindow = New NotifyCoinOpenWindow()

        dialog.Show()
    End Sub

    Private Sub WindowsFormsHost_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim host As WindowsFormsHost = CType(sender, WindowsFormsHost)
        Dim pb As Global.System.Windows.Forms.PictureBox = CType(host.Child, Global.System.Windows.Forms.PictureBox)
        pb.Image = System.Drawing.Image.FromFile(Util.AppPath & "res\s1000_coin_open.gif")
        _CoinPictureBox = pb
    End Sub

    Private Sub NotifyCoinOpenWindow_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        _MoneyUnit = DeviceManager.GetMoneyUnit()

        _Timer.Interval = TimeSpan.FromSeconds(1)
        AddHandler _Timer.Tick, AddressOf _Timer_Tick

        AddHandler _MoneyUnit.DepositAmountChanged, AddressOf _MoneyUnit_DepositAmountChanged
        AddHandler _MoneyUnit.OnError, AddressOf _MoneyUnit_OnError

        ' The timer starts only after _MoneyUnit is assigned, because the tick handler
        ' dereferences it.
        _Timer.Start()
    End Sub
    Private Sub NotifyCoinOpenWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' A running DispatcherTimer is kept alive by the dispatcher and would keep firing Tick
        ' after the window closed, so it is stopped here.
        If _Timer.IsEnabled Then
            _Timer.Stop()
        End If
        RemoveHandler _Timer.Tick, AddressOf _Timer_Tick

        RemoveHandler _MoneyUnit.DepositAmountChanged, AddressOf _MoneyUnit_DepositAmountChanged
        RemoveHandler _MoneyUnit.OnError, AddressOf _MoneyUnit_OnError

        If _CoinPictureBox IsNot Nothing AndAlso _CoinPictureBox.Image IsNot Nothing Then
            Dim img As System.Drawing.Image = _CoinPictureBox.Image
            _CoinPictureBox.Image = Nothing
            img.Dispose()
        End If
    End Sub
    Private Sub _MoneyUnit_DepositAmountChanged(sender As Object, e As MoneyUnit.MoneyEventArgs)
        Me.Close()
    End Sub
    Private Sub _MoneyUnit_OnError(sender As Object, e As MoneyUnit.ErrorEventArgs)
        Me.Close()
    End Sub
    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs) Handles BackButton.Click
        Me.Close()
    End Sub

    Private Sub _Timer_Tick(sender As Object, e As EventArgs)
        ' This state is polled rather than raised as an event; with the 1 second interval, the
        ' window closes up to about one second after the cover opens.
        If _MoneyUnit.IsOpenCoinCaver Then
            _Timer.Stop()
            Me.Close()
        End If
    End Sub
End Class
