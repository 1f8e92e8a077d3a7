Imports System.ServiceModel

''' <summary>
''' MainWindow の起動・終了で開始・停止する HTTP サーバーと WCF サービス
''' (WPF の型を使わないので、画面なしでも同じ起動ができる)
''' </summary>
Public Class AlreLorHost

    Private _Server As New Server
    Private _ServiceHost As ServiceHost

    Public Sub Start()
        _Server.Start()
        ' エンドポイントはコードで追加しないので App.config から読む
        _ServiceHost = New ServiceHost(GetType(AlreLorService))
        _ServiceHost.Open()
    End Sub

    Public Sub [Stop]()
        _Server.Stop()
        _ServiceHost.Close()
    End Sub

End Class
