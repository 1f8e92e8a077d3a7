' Shows one day's money log in a list bound to the window's DataContext, with buttons to move a
' day back or forward. The shown day starts at _Date's time of day and runs into the next calendar
' day. Each load clears the list, then reads the next day's file before the day's own file. Both
' files are read from last line to first, so the newest entries come first.
Imports System.Collections.ObjectModel
Imports System.globalization
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls

Public Class MoneyLogWindow
    Private _Lines As New ObservableCollection(Of TextLogEntry)
    ''' <summary>
    ''' The date from DataManager.GetDateChange when the window loads; Next Day stops here.
    ''' </summary>
    Private _Current As Date
    Private _Date As Date

    Public Sub New()

        InitializeComponent()

    End Sub

    Private Sub MoneyLogWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        _Current = DataManager.GetDateChange()
        _Date = _Current
        Me.DataContext = _Lines
        LoadLogFile()
    End Sub

    Private Sub LoadLogFile()
        _Lines.Clear()

        NextDayButton.IsEnabled = _Date < _Current
        ' Going back is allowed only while _Date is later than two days after the date one month
        ' ago.
        PrevDayButton.IsEnabled = _Date > Date.Today.AddMonths(-1).AddDays(2)

        ' File names hold only the day of the month, so the same name comes back each month.
        Dim PrevDayLogfile As String = Path.Combine(Logger.GetLogDir(), "MNY_" + _Date.AddDays(1).ToString("dd") + ".log")
        Dim CurrentLogFile As String = Path.Combine(Logger.GetLogDir(), "MNY_" + _Date.ToString("dd") + ".log")

        If _Date = _Current Then
            DateLabel.Content = ""
        Else
            DateLabel.Content = _Date.ToString("yyyy/MM/dd")
        End If
        ' Takes the next day's entries from midnight up to one second before _Date's time of day.
        ' A datemod of 1 adds 24 hours, so 01:30 shows as 25:30.
        ReadLogLines(PrevDayLogfile, _Date.AddDays(1).Date, _Date.AddDays(1).AddSeconds(-1), 1)
        ReadLogLines(CurrentLogFile, _Date, _Date.Date.Add(New TimeSpan(23, 59, 59)), 0)

    End Sub

    Private Sub ReadLogLines(filename As String, rangefrom As Date, rangeto As Date, datemod As Integer)
        If File.Exists(filename) Then
            Try
                Dim AllLines As String() = File.ReadAllLines(filename, Encoding.Default)
                ' Skips a file whose first line is not dated rangefrom's date, such as the same
                ' day number from an earlier month.
                If AllLines.Length <> 0 AndAlso AllLines(0).StartsWith(rangefrom.ToString("[yyyy-MM-dd")) Then
                    For j As Integer = AllLines.Length - 1 To 0 Step -1
                        ' A limit of 3 keeps any commas inside the message.
                        Dim tokens As String() = AllLines(j).Split(New Char() {","c}, 3)
                        Dim Timestamp As Date = DateTime.ParseExact(tokens(0).Substring(1, 19), "yyyy-MM-dd HH:mm:ss", Nothing)
                        If Timestamp >= rangefrom AndAlso Timestamp <= rangeto Then
                            Dim entry As New TextLogEntry
                            entry.Timestamp = String.Format("{0:D2}:{1:D2}:{2:D2}", Timestamp.Hour + (datemod * 24), Timestamp.Minute, Timestamp.Second)
                            entry.Message = tokens(2)
                            _Lines.Add(entry)
                        End If
                    Next
                End If
            Catch ex As Exception
                Logger.WriteTrace("DEBUG", ex.ToString)
            End Try
        End If
    End Sub

    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs) Handles BackButton.Click
        Me.Close()
    End Sub

    Private Sub NextDayButton_Click(sender As Object, e As RoutedEventArgs) Handles NextDayButton.Click
        _Date = _Date.AddDays(1)
        LoadLogFile()
    End Sub

    Private Sub PrevDayButton_Click(sender As Object, e As RoutedEventArgs) Handles PrevDayButton.Click
        _Date = _Date.AddDays(-1)
        LoadLogFile()
    End Sub

    Private Sub DepositHistoryButton_Click(sender As Object, e As RoutedEventArgs) Handles DepositHistoryButton.Click
        Dim history As New DepositHistoryWindow
        history.ShowDialog()
    End Sub
End Class

Public Class TextLogEntry
    Public Property Timestamp As String
    Public Property Message As String
End Class
