' Shows operation history in several lists, with reprinting of receipts and credit reports. The
' constructor reads up to seven daily error logs into _Lines, which is bound to ErrList, newest
' day first. The Loaded handler then fills the transaction list and, if the credit terminal
' supports collection, the credit report list, each in reversed query order. The selection
' handlers store the chosen row in _ReceiptData or _CreditReportData, and the print buttons read
' those fields later. Each print button disables itself, then re-enables through Util.ExeTimer
' using the same one-month rule as selection.
Imports System.Linq
Imports System.IO
Imports System.Web.Script.Serialization
Imports System.Text
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class HistoryWindow
    ''' <summary>
    ''' Bound to ErrList in the constructor, so each entry added by ReadLogLines appears in the list
    ''' at once.
    ''' </summary>
    Dim _Lines As New ObservableCollection(Of ErrorLogEntry)
    Dim _CreditReportData As DataManager.CreditReportHistoryData
    Dim _ReceiptData As DataManager.ViewData
    Dim _CatDevice As CatDevice

    Public Sub New()
        InitializeComponent()
        Me.ErrList.DataContext = _Lines
        ' Covers today and the six days before it. Log files are named only by day of month, so
        ' with dayCount = 3 the file is ERRHIST_ followed by the two-digit day three days ago.
        For dayCount As Integer = 0 To 6
            Dim targetdate As Date = Date.Today.AddDays(-dayCount)
            Dim file As String = System.IO.Path.Combine(Logger.GetLogDir(), "ERRHIST_" & targetdate.ToString("dd") & ".log")
            ReadLogLines(file, targetdate)
        Next
        ' Sets the room column header text by system type. Standalone systems hide the column by
        ' giving it zero width instead of removing it.
        If My.Settings.SystemType = "INSYOKU" Then
            Me.HeaderRoom.Header = "テーブル"
        ElseIf My.Settings.SystemType = "SPARESORT" Then
            Me.HeaderRoom.Header = "代表番号"
        Else
            If SystemType.IsSTANDALONE Then
                Me.HeaderRoom.Width = 0
            End If
        End If
        If Not DeviceManager.GetCreditTerminal.IsSupportCollect Then
            Me.CreditTab.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        Me.Close()
    End Sub

    Private Sub HistoryWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The transaction list is reversed here, and the credit list below is reversed the same
        ' way.
        Me.TranList.ItemsSource = DataManager.GetInstance().QueryTransactions().Reverse()
        If Not DeviceManager.GetCreditTerminal.CapRePrint Then
            Me.CreditRePrint.Visibility = Windows.Visibility.Collapsed
        End If
        If DeviceManager.GetCreditTerminal.IsSupportCollect Then
            Me.CreditReportList.ItemsSource = DataManager.GetInstance().GetCreditReportHistory().Reverse()
        End If
    End Sub

    ''' <summary>
    ''' Adds the file's valid entries to _Lines, last line first. Missing, empty or stale files add
    ''' nothing.
    ''' </summary>
    Private Sub ReadLogLines(filename As String, targetDate As Date)

        If System.IO.File.Exists(filename) Then
            Try
                Dim savedLines() As String = File.ReadAllLines(filename, System.Text.Encoding.Default)
                ' A day-of-month file name is reused every month, so a file whose first line does
                ' not start with "[" plus the target date is treated as stale and skipped.
                If savedLines.Length = 0 OrElse Not savedLines(0).StartsWith(targetDate.ToString("[yyyy-MM-dd")) Then
                    Exit Sub
                End If
                For fileLineCount As Integer = savedLines.Length - 1 To 0 Step -1
                    Dim strLine As String = savedLines(fileLineCount)
                    ' Splitting into at most three parts keeps any commas in the message inside
                    ' the message.
                    Dim items() As String = strLine.Split(New Char() {","c}, 3)
                    ' タイムスタンプでない先頭を持つ行は無視してもよいかも
                    Dim LogLine As New ErrorLogEntry
                    Dim thisTime As Date = Nothing
                    ' Drops the first and last characters, the brackets around the time stamp,
                    ' before parsing. The length check keeps Substring from getting a negative
                    ' length. Lines whose first field does not parse are skipped.
                    If items(0).Length >= 2 AndAlso Date.TryParse(items(0).Substring(1, items(0).Length - 2), thisTime) Then
                        LogLine.TimeStamp = thisTime.ToString("yyyy/MM/dd HH:mm:ss")
                        LogLine.ErrorCode = ""
                        If items.Length > 1 Then
                            LogLine.ErrorCode = items(1)
                        End If
                        LogLine.Message = ""
                        If items.Length > 2 Then
                            LogLine.Message = items(2)
                        End If
                        _Lines.Add(LogLine)
                    End If
                Next
            Catch ex As Exception
                ' A read failure is only traced, and entries already added from this file stay in
                ' the list.
                Logger.WriteTrace("ERR", ex.ToString)
            End Try
        End If
    End Sub

    Private Sub CreditReportPrintButton_Click(sender As Object, e As RoutedEventArgs) Handles CreditReportPrintButton.Click
        Me.CreditReportPrintButton.IsEnabled = False
        ' Blocks repeated presses while printing. When the timer fires, the button is enabled
        ' again only if the report has a date no older than one month; a date exactly one month
        ' back still qualifies.
        Util.ExeTimer(3000, Sub()
                                Me.CreditReportPrintButton.IsEnabled = If(Me._CreditReportData.Date <> Nothing, Me._CreditReportData.Date >= Date.Today.AddMonths(-1), False)
                            End Sub)
        DeviceManager.GetCreditTerminal.RePrintCreditReport(Me._CreditReportData.FullPath)
    End Sub

    Private Sub CreditReportList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CreditReportList.SelectionChanged
        Me._CreditReportData = CType(Me.CreditReportList.SelectedItem, DataManager.CreditReportHistoryData)
        Me.CreditReportPrintButton.IsEnabled = If(Me._CreditReportData.Date <> Nothing, Me._CreditReportData.Date >= Date.Today.AddMonths(-1), False)
    End Sub

    Private Sub CreditRePrint_Click(sender As Object, e As RoutedEventArgs) Handles CreditRePrint.Click
        ' Clears the grid first so that repeated clicks leave only one reprint control in it.
        Me.CreditReprintGrid.Children.Clear()
        Me.CreditReprintGrid.Visibility = Windows.Visibility.Visible
        Me.CreditReprintGrid.Children.Add(DeviceManager.GetCreditTerminal.GetReprintControl())
    End Sub

    Private Sub CATRePrint()
        Dim _serializer As New JavaScriptSerializer()
        Dim _jsondata As New Dictionary(Of String, Object)
        Dim save_dir As String = Util.AppPath & "CatDailyLog"

        If Directory.Exists(save_dir) Then

            Dim strFiles() As String = Directory.GetFiles(save_dir)
            Dim di As New Dictionary(Of DateTime, String)
            Dim maxFileName As String
            For Each strFile As String In strFiles
                ' ※LastClosing.jsonか否かのチェック
                If Path.GetFileName(strFile).ToLower <> "lastclosing.json" Then
                    ' 特定ファイル以外の全てのファイルの更新日時をキーとしたリストを作成
                    di(File.GetLastWriteTime(strFile)) = strFile
                End If
            Next
            ' 最も更新日時が新しい作成日時のキーのファイル検索
            maxFileName = Path.GetFileName(di(di.Keys.Max))
            ' ファイルフルパス作成
            maxFileName = save_dir & "\" & maxFileName
            ' 取得したファイルは1つとし、全てのデータは処理しない
            Me._CatDevice = DeviceManager.GetCreditTerminal
            Me._CatDevice.RePrintCreditReport(maxFileName)

        Else
            ' ログペス生成
            Directory.CreateDirectory(save_dir)
        End If

    End Sub

    Private Sub ListView_ManipulationBoundaryFeedBack(sender As Object, e As ManipulationBoundaryFeedbackEventArgs)
        ' Marking the feedback handled stops the window from being dragged when a touch pan
        ' reaches the end of the list.
        e.Handled = True
    End Sub

    Private Sub RePrintButton_Click(sender As Object, e As RoutedEventArgs) Handles RePrintButton.Click
        RePrintButton.IsEnabled = False
        Util.ExeTimer(3000, Sub()
                                Me.RePrintButton.IsEnabled = If(Me._ReceiptData.Date <> Nothing, Me._ReceiptData.Date >= Date.Today.AddMonths(-1), False)
                            End Sub)
        ' Fetches the stored receipt by the selected transaction's ID and sends it to the printer.
        DeviceManager.GetPrinter().PrintReReceipt(DataManager.GetReceiptData(Me._ReceiptData.ID))
    End Sub

    Private Sub TranList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TranList.SelectionChanged
        Me._ReceiptData = CType(TranList.SelectedItem, DataManager.ViewData)
        ' Starts disabled, so any status other than "完了" leaves reprinting unavailable.
        Me.RePrintButton.IsEnabled = False
        If Me._ReceiptData.Status = "完了" Then
            Me.RePrintButton.IsEnabled = If(Me._ReceiptData.Date <> Nothing, Me._ReceiptData.Date >= Date.Today.AddMonths(-1), False)
        End If
    End Sub

End Class
