''' <summary>
''' Ties the AlreLor host to the window's lifetime: Loaded starts the HTTP server and the WCF
''' ServiceHost, Closed stops both, and the shared GetVersion returns one empty VersionInfo
''' instance.
''' </summary>
Class MainWindow

    ''' <summary>
    ''' ホスト名 (端末に返すエラーメッセージに使う)
    ''' </summary>
    Public Const HOST_NAME As String = "AlreLor"

    Private Shared _VersionInfo As New VersionInfo

    Private _Host As New AlreLorHost

    Private Sub MainWindow_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        _Host.Start()
    End Sub

    Private Sub MainWindow_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Closed
        _Host.Stop()
    End Sub

    Public Shared Function GetVersion() As VersionInfo
        Return _VersionInfo
    End Function

End Class
