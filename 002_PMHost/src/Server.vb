' Runs the TCP listener for terminals and keeps the terminal status file. Start launches a thread
' that binds Config.LocalPort and begins an asynchronous accept. Each accepted socket is handed to
' a new Client, keyed by the last octet of the remote IPv4 address. The accept callback re-arms
' itself until Stop sets the abort event. UpdateTerminalInfo keeps a shared cache of terminal
' status and rewrites machines.csv from it on every update.
Imports System.Net
Imports PMHost.Util
Imports System.Net.Sockets
Imports System.IO
Imports System.Text
Imports System.Threading

Public Class Server

    Private Shared TerminalInfoCache As Dictionary(Of Integer, TerminalInfo) = New Dictionary(Of Integer, TerminalInfo)()

    Public Shared Aborting As Boolean

    Private _Abort As ManualResetEvent = New ManualResetEvent(False)

    Private _Thread As Thread

    Private _Listener As Socket

    Public Sub Start()
        _Thread = New Thread(AddressOf ThreadProc)
        _Thread.Start()
        Logger.Write("PMHost Started")
    End Sub

    Public Sub [Stop]()
        _Abort.Set()

        Server.Aborting = True
        ' Gives the thread one second to finish before aborting it.
        If Not _Thread.Join(1000) Then
            _Thread.Abort()
        End If
        If _Listener IsNot Nothing Then
            _Listener.Close()
        End If
        Logger.Write("PMHost Stopped")
    End Sub

    Private Sub ThreadProc()
        Try
            Dim lsock As Socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            _Listener = lsock
            lsock.Bind(New IPEndPoint(IPAddress.Any, Config.LocalPort))
            lsock.Listen(0)
            lsock.BeginAccept(New AsyncCallback(AddressOf AcceptCallback), lsock)
        Catch exp As ThreadAbortException
        End Try
    End Sub

    Private Sub AcceptCallback(ByVal ar As IAsyncResult)
        Dim lsock As Socket = CType(ar.AsyncState, Socket)
        Try
            Dim csock As Socket = lsock.EndAccept(ar)

            '--- Multi Instance Support ---
            Dim addr As IPEndPoint = CType(csock.RemoteEndPoint, IPEndPoint)
            Dim cid As Integer = CInt(addr.Address.GetAddressBytes()(3))

            ' The Client takes over the socket; no reference is kept here.
            Dim cl As Client = New Client(cid, csock)
        Catch exp As Exception
        End Try

        ' WaitOne(0) tests the abort event without blocking. Once Stop has set it, no further
        ' accept is started.
        If Not _Abort.WaitOne(0, False) Then
            Try
                lsock.BeginAccept(New AsyncCallback(AddressOf AcceptCallback), lsock)
            Catch exp As Exception
            End Try
        End If

    End Sub

    Public Shared Sub UpdateTerminalInfo(ByVal ti As TerminalInfo)

        ' Replaces any earlier entry with the same TerminalID, so the file holds only the latest
        ' status per terminal.
        TerminalInfoCache(ti.TerminalID) = ti

        ' Up to five attempts. Any exception retries at once, and after the fifth failure the
        ' update is dropped silently.
        For counter As Integer = 0 To 4
            Try
                Dim tmppath As String = Path.Combine(Config.WorkPath, "machines.tmp")
                Using sw As StreamWriter = New StreamWriter(tmppath, False, System.Text.Encoding.Default)
                    For Each tinfo As TerminalInfo In TerminalInfoCache.Values
                        ' Two lines per terminal, e.g. terminal 3 gives "3,MNYS,<status>" and
                        ' "3,MNYC,<counts>".
                        sw.WriteLine(String.Format("{0},MNYS,{1}", tinfo.TerminalID, tinfo.MoneyUnitStatus))
                        sw.WriteLine(String.Format("{0},MNYC,{1}", tinfo.TerminalID, tinfo.MoneyUnitCounts))
                    Next
                End Using
                Dim csvpath As String = Path.ChangeExtension(tmppath, ".csv")
                ' File.Move fails if the target exists, so the old csv is deleted before the temp
                ' file is renamed over it.
                If File.Exists(csvpath) Then
                    File.Delete(csvpath)
                End If
                File.Move(tmppath, csvpath)
            Catch exp As Exception
                Continue For
            End Try
            Exit For
        Next
    End Sub

End Class
