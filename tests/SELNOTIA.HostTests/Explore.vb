<Collection("PMHost")>
Public Class Explore
    Private ReadOnly H As PMHostRun
    Public Sub New(h As PMHostRun)
        Me.H = h
    End Sub
    <Fact>
    Public Sub Dm()
        Dim log As New Text.StringBuilder
        Try
            Dim dm = SELNOTIA.DataManager.GetInstance()
            AddHandler dm.RoomInfoUpdated, Sub(s, e) log.AppendLine("RoomInfoUpdated")
            AddHandler dm.CommunicationError, Sub(s, e) log.AppendLine("CommErr " & e.ErrorCode)
            dm.Init()
            Threading.Thread.Sleep(3000)
            dm.CardCode = "201"
            dm.UpdateCardInfo()
            Threading.Thread.Sleep(5000)
            log.AppendLine(If(dm.SummaryRoomInfo Is Nothing, "no room", "room " & dm.SummaryRoomInfo.RoomNumber & " " & dm.SummaryRoomInfo.BilledAmount))
        Catch ex As Exception
            log.AppendLine(ex.ToString())
        End Try
        log.AppendLine(H.BackOfficeLog.ToString())
        For Each f In Directory.GetFiles(".", "*.log", SearchOption.AllDirectories)
            log.AppendLine(f)
        Next
        File.WriteAllText("/tmp/selcore/explore.txt", log.ToString())
    End Sub
End Class
