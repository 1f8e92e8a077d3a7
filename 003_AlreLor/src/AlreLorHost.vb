Imports System.ServiceModel

''' <summary>
''' MainWindow の起動・終了で開始・停止する HTTP サーバーと WCF サービス
''' (WPF の型を使わないので、画面なしでも同じ起動ができる)
''' </summary>
Public Class AlreLorHost

    Private s As New Server
    Private h As ServiceHost

    Public Sub Start()
        s.Start()
        ' エンドポイントはコードで追加しないので App.config から読む
        h = New ServiceHost(GetType(AlreLorService))
        h.Open()
    End Sub

    Public Sub [Stop]()
        s.Stop()
        h.Close()
    End Sub

End Class
