' Sends gate entry and exit commands to a gate controller over HTTP without making callers wait.
' PostEntry and PostExit only enqueue a GateJob into a shared queue under LockObject and make sure
' the background worker thread is running. WorkerProc wakes every 100 ms, takes the run of
' same-type jobs at the head of the queue, and hands them as one batch to RequestEntry or
' RequestExit. Those build a JSON body, post it through GetResponse, and retry up to three times
' while no reply arrives, logging each outcome.
Imports System.Net
Imports System.Runtime.Serialization
Imports System.Text
Imports System.IO

Public Class GateClient

    ''' <summary>
    ''' Request paths that GetResponse appends to the gate host address.
    ''' </summary>
    Private Const API_ENTRY As String = "/gate/api/permitEntry"
    Private Const API_EXIT As String = "/gate/api/permitExit"
    Private Const API_STATUS As String = "/gate/api/getStatus"
    Private Const API_CLEAR As String = "/gate/api/clearAllStatus"

    Private Const ERROR_INVALID_PARAMETER As Integer = 10001
    Private Const ERROR_MISSING_PARAMETER As Integer = 10002

    ''' <summary>
    ''' Lamp codes are copied unchanged into the "lamp" field of each uid entry.
    ''' </summary>
    Public Const LIGHT_NONE As String = "00"
    Public Const LIGHT_GREEN As String = "11"
    Public Const LIGHT_BLUE As String = "12"
    Public Const LIGHT_YELLOW As String = "13"
    Public Const LIGHT_PURPLE As String = "14"
    Public Const LIGHT_AQUA As String = "15"
    Public Const LIGHT_WHITE As String = "16"

    ''' <summary>
    ''' Sound codes are copied unchanged into the "sound" field of each uid entry.
    ''' </summary>
    Public Const SOUND_NONE As String = "01"
    Public Const SOUND_RANDOM1 As String = "02"
    Public Const SOUND_RANDOM2 As String = "03"
    Public Const SOUND_RANDOM3 As String = "04"
    Public Const SOUND_CARD1 As String = "60"
    Public Const SOUND_CARD2 As String = "61"
    Public Const SOUND_CARD3 As String = "62"
    Public Const SOUND_CARD4 As String = "63"
    Public Const SOUND_CARD5 As String = "64"
    Public Const SOUND_CARD6 As String = "65"
    Public Const SOUND_CARD7 As String = "66"
    Public Const SOUND_CARD8 As String = "67"
    Public Const SOUND_CARD9 As String = "68"
    Public Const SOUND_CARD10 As String = "69"

    Const LOGNAME As String = "GATECLI"
    Private Const JOB_ENTRY As Integer = 1
    Private Const JOB_EXIT As Integer = 2

    ''' <summary>
    ''' One queued request: Type picks the endpoint its batch goes to, CardID, Light and Sound go
    ''' into the request body, and Number appears only in log lines.
    ''' </summary>
    Private Class GateJob
        Public Type As Integer
        Public CardID As String
        Public Number As String
        Public Light As String
        Public Sound As String
    End Class

    ''' <summary>
    ''' Shared between posting callers and the worker thread, so every access to it is made under
    ''' LockObject.
    ''' </summary>
    Private Shared JobQueue As New Queue(Of GateJob)
    Private Shared ReadOnly LockObject As New Object
    ''' <summary>
    ''' Recreated by EnsureWorkerStarted whenever it is missing or has ended.
    ''' </summary>
    Private Shared Worker As Threading.Thread

    Private Const MAX_RETRY As Integer = 3
    ''' <summary>
    ''' Wait in milliseconds before each attempt, indexed by the retry counter: the first attempt
    ''' goes out at once, the second after 1 s and the third after 5 s, so the table needs at least
    ''' MAX_RETRY entries.
    ''' </summary>
    Private Shared ReadOnly WaitTable() As Integer = {0, 1000, 5000}

    ''' <summary>
    ''' Returns as soon as the job is queued; the request is sent later on the worker thread. The
    ''' worker check runs inside the lock so two concurrent callers cannot start two threads.
    ''' </summary>
    Public Shared Sub PostEntry(cardid As String, number As String, lightcolor As String, soundtype As String)
        SyncLock LockObject
            EnsureWorkerStarted()

            JobQueue.Enqueue(New GateJob() With {.Type = JOB_ENTRY, _
                                                 .CardID = cardid, _
                                                 .Number = number, _
                                                 .Light = lightcolor, _
                                                 .Sound = soundtype})

        End SyncLock
    End Sub

    Public Shared Sub PostExit(cardid As String, number As String)
        SyncLock LockObject
            EnsureWorkerStarted()

            ' Exit requests always use the blue lamp and the first card sound.
            JobQueue.Enqueue(New GateJob() With {.Type = JOB_EXIT, _
                                                 .CardID = cardid, _
                                                 .Number = number, _
                                                 .Light = LIGHT_BLUE, _
                                                 .Sound = SOUND_CARD1})
        End SyncLock
    End Sub

    Private Shared Sub EnsureWorkerStarted()
        ' A background thread does not keep the process alive at shutdown.
        If Worker Is Nothing OrElse Worker.IsAlive = False Then
            Worker = New Threading.Thread(AddressOf WorkerProc)
            Worker.IsBackground = True
            Worker.Start()
        End If
    End Sub

    ''' <summary>
    ''' Runs for the life of the process, polling the queue every 100 ms.
    ''' </summary>
    Private Shared Sub WorkerProc()
        While True
            Dim jobs As New List(Of GateJob)
            Dim jobtype As Integer = -1

            SyncLock LockObject
                ' Takes only the unbroken run of jobs sharing the head job's type, so order is
                ' kept: a queue of entry, entry, exit, entry goes out as three batches of two, one
                ' and one.
                While JobQueue.Count > 0
                    Dim qitem As GateJob = JobQueue.Peek

                    If jobtype >= 0 Then
                        If qitem.Type <> jobtype Then
                            Exit While
                        End If
                    End If

                    jobtype = qitem.Type
                    jobs.Add(JobQueue.Dequeue)
                End While
            End SyncLock

            ' The network call happens outside the lock, so callers can keep posting while a batch
            ' waits up to 6 s through its retries.
            If jobs.Count > 0 Then
                If jobtype = JOB_EXIT Then
                    RequestExit(jobs.ToArray)
                ElseIf jobtype = JOB_ENTRY Then
                    RequestEntry(jobs.ToArray)
                End If

                jobs.Clear()
            End If

            Threading.Thread.Sleep(100)
        End While
    End Sub

    ''' <summary>
    ''' Shape of the gate's JSON reply; resultCode "0" is read as success, and status is not read
    ''' here.
    ''' </summary>
    <DataContract()> _
    Private Class ApiResult
        <DataMember()> Public resultCode As String
        <DataMember()> Public errorCode As String
        <DataMember()> Public status As String
    End Class

    ''' <summary>
    ''' Sends every entry job in one body, for two jobs e.g.
    ''' {"count":"2","uidlist":[{"uid":"A","lamp":"11","sound":"60"},{"uid":"B",...}]}, with count
    ''' written as a string.
    ''' </summary>
    Private Shared Sub RequestEntry(entryjobs As GateJob())
        Dim request As New StringBuilder
        request.Append("{""count"":""")
        request.Append(entryjobs.Count.ToString)
        request.Append(""",""uidlist"":[")

        For n As Integer = 0 To entryjobs.Length - 1
            Dim entryjob As GateJob = entryjobs(n)
            If n > 0 Then request.Append(",")
            request.AppendFormat("{{""uid"":""{0}"",""lamp"":""{1}"",""sound"":""{2}""}}", _
                                 entryjob.CardID, _
                                 entryjob.Light, _
                                 entryjob.Sound)
        Next

        request.Append("]}")

        Dim success As Boolean = False
        For retry As Integer = 0 To MAX_RETRY - 1
            Threading.Thread.Sleep(WaitTable(retry))

            Dim result As String = GetResponse(API_ENTRY, request.ToString)
            ' GetResponse returns Nothing on failure, and in VB Nothing = "" is True, so this
            ' branch covers both an empty body and a failed call.
            If result = "" Then
                result = "NETERROR"
            Else
                ' Any non-empty reply ends the retries, even an error code or a body that cannot
                ' be parsed; only a missing reply leads to another attempt.
                success = True
                Try
                    Dim js As New Json.DataContractJsonSerializer(GetType(ApiResult))
                    Dim data As New MemoryStream(Encoding.UTF8.GetBytes(result))
                    Dim reply As ApiResult = DirectCast(js.ReadObject(data), ApiResult)

                    If reply.resultCode = "0" Then
                        result = "OK"
                    Else
                        result = String.Format("ERROR({0}, {1})", reply.resultCode, reply.errorCode)
                    End If
                Catch ex As Exception
                    Logger.WriteTrace(LOGNAME, ex.ToString)
                    result = "PARSEERROR"
                End Try
            End If

            ' Logs Number/CardID pairs, e.g. "RequestEntry(5/AB12, 6/CD34)(retry)=OK".
            Logger.WriteTrace(LOGNAME, "RequestEntry({0}){1}={2}", _
                              String.Join(", ", (From job As GateJob In entryjobs Select (job.Number & "/" & job.CardID)).ToArray), _
                              If(retry = 0, "", "(retry)"), result)

            If success Then
                Exit For
            End If
        Next

        ' After three attempts without a reply, the batch is dropped, not put back in the queue.
        If success = False Then
            Logger.WriteTrace(LOGNAME, "Retry limit reached. giving up.")
        End If
    End Sub

    ''' <summary>
    ''' Same body and retry rules as RequestEntry, sent to the exit path; on a parse failure it also
    ''' logs the raw reply.
    ''' </summary>
    Private Shared Sub RequestExit(exitjobs As GateJob())
        Dim request As New StringBuilder
        request.Append("{""count"":""")
        request.Append(exitjobs.Count.ToString)
        request.Append(""",""uidlist"":[")

        For n As Integer = 0 To exitjobs.Length - 1
            Dim exitjob As GateJob = exitjobs(n)
            If n > 0 Then request.Append(",")
            request.AppendFormat("{{""uid"":""{0}"",""lamp"":""{1}"",""sound"":""{2}""}}", _
                                 exitjob.CardID, _
                                 exitjob.Light, _
                                 exitjob.Sound)
        Next
        request.Append("]}")

        Dim success As Boolean = False
        For retry As Integer = 0 To MAX_RETRY - 1
            Threading.Thread.Sleep(WaitTable(retry))
            Dim result As String = GetResponse(API_EXIT, request.ToString)
            If result = "" Then
                result = "NETERROR"
            Else
                success = True
                Try
                    Dim js As New Json.DataContractJsonSerializer(GetType(ApiResult))
                    Dim data As New MemoryStream(Encoding.UTF8.GetBytes(result))
                    Dim reply As ApiResult = DirectCast(js.ReadObject(data), ApiResult)

                    If reply.resultCode = "0" Then
                        result = "OK"
                    Else
                        result = String.Format("ERROR({0}, {1})", reply.resultCode, reply.errorCode)
                    End If
                Catch ex As Exception
                    Logger.WriteTrace(LOGNAME, ex.ToString)
                    Logger.WriteTrace(LOGNAME, "data = {0}", result)
                    result = "PARSEERROR"
                End Try
            End If

            Logger.WriteTrace(LOGNAME, "RequestExit({0}){1}={2}", _
                              String.Join(", ", (From job As GateJob In exitjobs Select (job.Number & "/" & job.CardID)).ToArray), _
                              If(retry = 0, "", "(retry)"), result)

            If success Then
                Exit For
            End If
        Next

        If success = False Then
            Logger.WriteTrace(LOGNAME, "Retry limit reached. giving up.")
        End If
    End Sub

    Private Shared Function GetResponse(path As String, data As String) As String
        Dim req As New WebClient
        Dim builder As New UriBuilder("http", My.Settings.GateHostAddress, 30009, path)

        req.Headers("Content-Type") = "application/javascript"

        Try
            Dim senddata() As Byte = Encoding.UTF8.GetBytes(data)
            Dim resp() As Byte = req.UploadData(builder.ToString, senddata)
            Return Encoding.UTF8.GetString(resp)
        Catch ex As WebException
            Logger.WriteTrace(LOGNAME, "UploadData Failed: " & ex.Message)
            Return Nothing
        Catch ex As Exception
            Logger.WriteTrace(LOGNAME, "Exception caught on UploadData: " & ex.ToString)
            Return Nothing
        End Try
    End Function


End Class
