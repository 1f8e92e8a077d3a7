Imports System.Windows
Imports System.Windows.Media.Imaging

Public Class ErrorGuidanceWindow

    Private Shared _code As String
    Private Shared _folder As String

    ''' <summary>
    ''' Relative base folder for guidance files. Loaded appends the folder name once, which gives
    ''' ".\guidance\&lt;folder&gt;\".
    ''' </summary>
    Private _Path As String = ".\guidance\"

    Private _GuidanceDic As Dictionary(Of Integer, String)
    Private _ImageDic As Dictionary(Of Integer, BitmapImage)
    ''' <summary>
    ''' Page numbers start at 1 and match the keys of both dictionaries.
    ''' </summary>
    Private _Page As Integer
    Private _MaxPage As Integer
    Private _Finish As Boolean

    Public Shared Property code As String
        Get
            Return _code
        End Get
        Set(value As String)
            _code = value
        End Set
    End Property

    Public Shared Property folder As String
        Get
            Return _folder
        End Get
        Set(value As String)
            _folder = value
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
        _Page = 1
        _Finish = False
        Guidance1.Visibility = Visibility.Hidden
        Guidance2.Visibility = Visibility.Hidden


    End Sub

    Private Sub ErrorGuidanceWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Must run before GetGuidance, which builds the text file and image paths from this value.
        _Path &= folder & "\"
        Header.Content = code & "：" & ErrorCodeManager.GetErrorMessage(code)
        GetGuidance()
        ChangePage(0)
    End Sub

    Private Sub GetGuidance()
        ' Fills local dictionaries and assigns them to the fields only at the end, so a failed
        ' read still leaves valid dictionaries.
        Dim _GuidanceDic As New Dictionary(Of Integer, String)
        Dim _ImageDic As New Dictionary(Of Integer, BitmapImage)
        Dim counter As Integer = 1
        ' An absolute form of the same folder, needed because BitmapImage is given a Uri, while
        ' File.Exists uses the relative _Path.
        Dim path As String = System.IO.Directory.GetCurrentDirectory & "/guidance/" & folder & "/"
        Try
            Using sr As New System.IO.StreamReader(_Path + folder & ".txt")
                Dim str As String = sr.ReadLine()
                ' Reading stops at the first empty line or at the end of the file, since a Nothing
                ' result compares equal to "". Each line becomes one page.
                While str <> ""
                    ' Each comma becomes a line break on the page, with at most 10 pieces. For
                    ' example, "Open cover,Pull paper" shows as two lines, and anything after a
                    ' ninth comma stays in the last piece.
                    Dim split As String() = str.Split(New Char() {","c}, 10)
                    Dim flag As Boolean = True
                    For Each s As String In split
                        If flag Then
                            _GuidanceDic(counter) = s
                        Else
                            _GuidanceDic(counter) &= vbCrLf & s
                        End If
                        flag = False
                    Next
                    ' An optional image for line N is the file "N.png" in the same folder; pages
                    ' with an image use the Guidance2 layout.
                    If System.IO.File.Exists(_Path + counter.ToString + ".png") Then
                        _ImageDic(counter) = New BitmapImage(New Uri(path & counter.ToString & ".png"))
                    End If
                    counter += 1
                    str = sr.ReadLine()
                End While
            End Using

        Catch ex As Exception
            Logger.WriteTrace("ERROR", "Guidance load failed: {0}", ex.ToString())
        End Try
        ' If the file was missing, empty or failed to read, one page with the error message is
        ' shown, so _MaxPage is always at least 1.
        If _GuidanceDic.Count = 0 Then _GuidanceDic(1) = ErrorCodeManager.GetErrorMessage(code)

        Me._GuidanceDic = _GuidanceDic
        Me._ImageDic = _ImageDic
        Me._MaxPage = Me._GuidanceDic.Count
    End Sub

    ''' <summary>
    ''' Moves by n pages. It is called with 0 on load to show page 1. The back button is hidden on
    ''' page 1, and on the last page the next button turns into a close button, which keeps _Page
    ''' between 1 and _MaxPage.
    ''' </summary>
    Private Sub ChangePage(n As Integer)
        _Page += n
        PageLabel.Content = _Page.ToString & " / " & _MaxPage.ToString
        If _ImageDic.ContainsKey(_Page) Then
            GuidanceImage.Source = _ImageDic(_Page)
            GuidanceText2.Text = _GuidanceDic(_Page)
            Guidance2.Visibility = Visibility.Visible
            Guidance1.Visibility = Visibility.Hidden
        Else
            GuidanceText1.Text = _GuidanceDic(_Page)
            Guidance1.Visibility = Visibility.Visible
            Guidance2.Visibility = Visibility.Hidden
        End If
        If _Page = 1 Then
            BackButton.Visibility = Visibility.Hidden
        Else
            BackButton.Visibility = Visibility.Visible
        End If
        If _Page = _MaxPage Then
            _Finish = True
            NextButton.Content = "閉じる"
        Else
            _Finish = False
            NextButton.Content = "次へ"
        End If
    End Sub

    Private Sub NextButton_Click(sender As Object, e As RoutedEventArgs) Handles NextButton.Click
        If _Finish Then
            Close()
        Else
            ChangePage(1)
        End If
    End Sub

    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs) Handles BackButton.Click
        ChangePage(-1)
    End Sub
End Class
