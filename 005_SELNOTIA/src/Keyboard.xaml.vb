' Builds a kana string from button presses, raising TextChanged after each change; modifier keys
' rewrite the last character by shifting its code point.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls

Public Class Keyboard
    Const DAKUTEN_CHARS As String = "かきくけこさしすせそたちつてとはひふへほ"
    Const HANDAKUTEN_CHARS As String = "はひふへほ"
    Const SMALL_CHARS As String = "あいうえおつやゆよわ"
    ''' <summary>入力中のテキスト</summary>
    Public Event TextChanged(sender As Object, e As EventArgs)
    Private _Text As String = ""
    Public Property Text() As String
        Get
            Return _Text
        End Get
        Set(value As String)
            ' Nothing becomes an empty string, so the Length checks below never meet null; the
            ' event fires even for an unchanged value.
            _Text = If(value, "")
            RaiseEvent TextChanged(Me, EventArgs.Empty)
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Buttons_Click(sender As Object, e As RoutedEventArgs)
        Dim key As String = DirectCast(e.OriginalSource, Button).Content
        Select Case key
            Case "消"
                If Text.Length > 0 Then Text = Text.Substring(0, Text.Length - 1)
            Case "小"
                If Text.Length > 0 Then
                    ' Small kana sit one code point below their full form, e.g. あ (U+3042) minus 1
                    ' gives ぁ (U+3041).
                    Dim c As Char = Text(Text.Length - 1)
                    If SMALL_CHARS.IndexOf(c) >= 0 Then
                        Text = Text.Substring(0, Text.Length - 1) & ChrW(AscW(c) - 1)
                    End If
                End If
            Case "゛"
                If Text.Length > 0 Then
                    Dim c As Char = Text(Text.Length - 1)
                    If DAKUTEN_CHARS.IndexOf(c) >= 0 Then
                        ' Voiced forms sit one above, e.g. か becomes が; が is not listed, so
                        ' repeating does nothing.
                        Text = Text.Substring(0, Text.Length - 1) & ChrW(AscW(c) + 1)
                    End If
                End If
            Case "゜"
                If Text.Length > 0 Then
                    Dim c As Char = Text(Text.Length - 1)
                    If HANDAKUTEN_CHARS.IndexOf(c) >= 0 Then
                        ' Semi-voiced forms sit two above: は (U+306F) plus 2 gives ぱ (U+3071).
                        Text = Text.Substring(0, Text.Length - 1) & ChrW(AscW(c) + 2)
                    End If
                End If
            ' The full-width space key adds nothing to the text.
            Case "　"
            Case Else
                Text = Text & key
        End Select
    End Sub
End Class
