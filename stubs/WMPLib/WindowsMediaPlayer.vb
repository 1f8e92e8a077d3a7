' 代替: Windows Media Player の COM ライブラリ WMPLib の WindowsMediaPlayer (Util.PlayMedia が使う)。
' 音は出さない。URL を覚え、controls.play() でそのファイルを「再生」してすぐ終わったことにする
' (ファイルがなければ再生できずに止まったまま)。
Public Class WindowsMediaPlayer

    Private ReadOnly _Controls As New WMPControls(Me)

    Public Property URL As String = ""

    Private _PlayState As WMPPlayState = WMPPlayState.wmppsUndefined

    ' 再生状態が変わったとき
    Public Event StatusChange()

    Public Property playState As WMPPlayState
        Get
            Return _PlayState
        End Get
        Friend Set(ByVal value As WMPPlayState)
            _PlayState = value
            RaiseEvent StatusChange()
        End Set
    End Property

    Public ReadOnly Property controls As WMPControls
        Get
            Return _Controls
        End Get
    End Property

End Class

Public Class WMPControls

    Private ReadOnly _Player As WindowsMediaPlayer

    Friend Sub New(ByVal player As WindowsMediaPlayer)
        _Player = player
    End Sub

    ''' <summary>
    ''' The state is set inside this call, so StatusChange fires before play() returns. The real
    ''' player reaches the ended state later and passes through playing on the way.
    ''' </summary>
    Public Sub play()
        If IO.File.Exists(_Player.URL.Replace("\"c, IO.Path.DirectorySeparatorChar)) Then
            _Player.playState = WMPPlayState.wmppsMediaEnded
        Else
            _Player.playState = WMPPlayState.wmppsStopped
        End If
    End Sub

End Class

Public Enum WMPPlayState
    wmppsUndefined = 0
    wmppsStopped = 1
    wmppsMediaEnded = 8
End Enum
