''' <summary>
''' Starts the barcode scanner as soon as the window is built, then stops and releases it on
''' closing. Each scan is inserted at the top of the list, so the newest scan appears first.
''' </summary>
Public Class ScannerTestWindow

  Private WithEvents _S As BarcodeScanner

  Public Sub New()

    ' この呼び出しは、デザイナで必要です。
    Me.InitializeComponent()

    ' InitializeComponent() 呼び出しの後で初期化を追加します。
    _S = DeviceManager.GetScanner
    _S.Start()

  End Sub

  Private Sub ScannerTestWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
    _S.Stop()
    _S = Nothing
  End Sub

  Private Sub _S_ScanData(sender As Object, e As BarcodeScanner.ScanDataEventArgs) Handles _S.ScanData
    ScanData.Items.Insert(0, e.Data)
  End Sub
End Class
