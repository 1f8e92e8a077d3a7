Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' MainWindow と同じ起動 (AlreLorHost) で Server と AlreLorService を開く。
''' 設定 WorkPath / StanbyPort はテストが書く。
''' </summary>
Public Class AlreLorFixture
    Implements IDisposable

    Public Const Port As Integer = 18401
    Public ReadOnly WorkPath As String = Path.Combine(Path.GetTempPath(), "alrelor-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly Host As New AlreLorHost
    Private ReadOnly Client As New HttpClient

    Public Sub New()
        Directory.CreateDirectory(WorkPath)
        AlreLor.My.MySettings.Default("WorkPath") = WorkPath
        AlreLor.My.MySettings.Default("StanbyPort") = Port.ToString
        Host.Start()
    End Sub

    ''' <summary>JSON を POST して (HTTP ステータス, 応答本文) を返す</summary>
    Public Function Send(ByVal route As String, ByVal json As String) As Tuple(Of Integer, String)
        Dim res = Client.PostAsync("http://127.0.0.1:" & Port & "/" & route, New StringContent(json, Encoding.UTF8)).Result
        Return Tuple.Create(CInt(res.StatusCode), res.Content.ReadAsStringAsync().Result.TrimStart(ChrW(&HFEFF)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Stop()
        Client.Dispose()
        Directory.Delete(WorkPath, True)
    End Sub
End Class

Public Class ServerTests
    Implements IClassFixture(Of AlreLorFixture)

    Private ReadOnly F As AlreLorFixture

    Public Sub New(ByVal f As AlreLorFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub UnknownRouteAnswersEmpty()
        Dim r = F.Send("checkout", "{""terminalID"":1}")
        Assert.Equal(200, r.Item1)
        Assert.Equal("", r.Item2)
    End Sub

    <Fact>
    Public Sub NoBackOfficeAnswerIs500()
        Dim r = F.Send("validateCoupon", "{""terminalID"":9,""couponQR"":""C10"",""memberCode"":""""}")
        Assert.Equal(500, r.Item1)
        Assert.Equal(3, CInt(JObject.Parse(r.Item2)("errorCode")))
    End Sub

End Class
