' Opens a test window for the receipt printer, hosting its control only when one is returned. It
' switches the thread and the localisation dictionary to en-US. Buttons print a test page, typed
' text or a bitmap named by file, and print errors arrive as PrintError events.
Imports System.Threading
Imports System.Windows

Public Class PrinterTestWindow

  Private WithEvents _P As ReceiptPrinter

  Sub New()

    ' この呼び出しは、デザイナで必要です。
    InitializeComponent()

    ' InitializeComponent() 呼び出しの後で初期化を追加します。
    _P = DeviceManager.GetPrinter

    Dim c = _P.GetControl
    If c IsNot Nothing Then
      Host.Child = c
    End If

    Dim culture As New System.Globalization.CultureInfo("en-US")
    Thread.CurrentThread.CurrentCulture = culture
    Thread.CurrentThread.CurrentUICulture = culture

    WPFLocalizeExtension.Engine.LocalizeDictionary.Instance.SetCurrentThreadCulture = True
    WPFLocalizeExtension.Engine.LocalizeDictionary.Instance.Culture = culture
  End Sub

  Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
    ' Only the test print is guarded; a failure is logged with its stack trace and shown in full.
    Try
      _P.PrintTest()
    Catch ex As Exception
      Logger.Write("DEBUG", ex.StackTrace)
      MessageBox.Show(ex.ToString)
    End Try
  End Sub

  Private Sub _P_PrintError(sender As Object, e As ReceiptPrinter.PrintErrorEventArgs) Handles _P.PrintError
    MessageBox.Show(String.Format("PrintError({0},{1})", e.ErrorCode, ErrorCodeManager.GetErrorMessage(e.ErrorCode)))
  End Sub

  Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
    _P.PrintText(TextBox.Text)
  End Sub

  Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
    _P.PrintBitmap(FilenameBox.Text)
  End Sub
End Class
