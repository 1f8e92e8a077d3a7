Imports System.IO
Imports System.Data.SQLite
Imports System.Globalization
Imports System.ServiceModel
Imports System.Threading
Imports SELNOTIA.PMHost

''' <summary>
''' Holds the kiosk's shared session state and is the one place through which screens reach the host
''' service and the local SQLite store. Public request methods usually only set an AutoResetEvent,
''' or run a local substitute when the system type is standalone. One background worker thread polls
''' those events in a fixed order, calls the host client, stores each reply in a public property and
''' then raises an event so listeners read that property; it also refreshes terminal status, store
''' info, master files and the business date on timers. Database methods run on the caller's thread
''' against one shared connection and record transactions, card, receipt, deposit, closing and
''' carry-over data for the sales report. The business-day window used by the reports comes from a
''' configured daily change time or, in 24-hour mode, from the reset time kept in reset.log.
''' </summary>
Public Class DataManager


    ''' <summary>
    ''' Created when the class is first used, so the constructor, and with it the worker thread and
    ''' the database setup, runs once per process; GetInstance only returns this object.
    ''' </summary>
    Private Shared Instance As New DataManager

    Public Shared Function GetInstance() As DataManager
        Return Instance
    End Function
    ''' <summary>
    ''' These events are raised on the worker thread or inside the standalone callbacks, so handlers
    ''' run on that thread and not on the thread that made the request; handlers read the matching
    ''' property, such as LatestRoomInfo, PaymentResult, RoomList or CheckinResult.
    ''' </summary>
    Public Event RoomInfoUpdated(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event PaymentAccepted(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event CheckoutCancelled(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event IssuedRyoshusho(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event CommunicationError(ByVal sender As Object, ByVal e As CommunicationErrorEventArgs)
    Public Event RoomListUpdated(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event MemberCheckResult(ByVal sender As Object, ByVal e As MemberCheckResultEventArgs)
    Public Event CheckinStarted(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event CheckinCompleted(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event CheckinAborted(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event StoreInfoReceived(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event MasterCheckFinished(ByVal sender As Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' ErrorCode holds the host ResultCode for a rejected request, the version-check result, the
    ''' fixed value 100 for an exception caught in the worker, or 4 from the standalone parsing
    ''' path; this class never fills Result.
    ''' </summary>
    Public Class CommunicationErrorEventArgs
        Inherits System.EventArgs
        Public Result As Object
        Public ErrorCode As Integer
    End Class

    ''' <summary>
    ''' IsValid is true only when the host marks the member valid and also returns ResultCode 0;
    ''' Result holds that ResultCode, so a handler can tell a rejected member from a failed lookup.
    ''' </summary>
    Public Class MemberCheckResultEventArgs
        Inherits System.EventArgs
        Public IsValid As Boolean
        Public Result As Integer
    End Class


#Region "変数定義"
    ''' <summary>
    ''' Cleared at the start of every VersionCheck and set only when it succeeds; while it is false
    ''' the worker builds a fresh client and reruns the check before a checkout, room-list, member
    ''' or check-in request.
    ''' </summary>
    Public Property VersionChecked As Boolean
    ''' <summary>
    ''' The worker reads these inputs when it sends RequestCheckout2, so callers set them before
    ''' calling UpdateCardInfo; in standalone mode CardCode is parsed locally by ParseNONPLU
    ''' instead.
    ''' </summary>
    Public Property CardCode As String
    Public Property MemberCode As String
    Public Property CouponData As String
    Public Property IsMember As Boolean
    Public Property ProcType As Integer
    Public Property CouponID As String
    Public Property UsePoint As Boolean
    Public Property UsePointInput As Integer
    Public Property DiscountCode As Integer
    Public Property RoomTypeCode As Integer
    Public Property ReportError As Boolean
    Public Property ReportSuspend As Boolean
    Public Property CashAvailable As Boolean
    ''' <summary>
    ''' The rooms in the current checkout. The worker sends IsFirst as True when this list is empty,
    ''' replaces it with a one-element list on success, and ClearProgressData empties it again.
    ''' </summary>
    Public Property RoomInfoList As New List(Of RoomInfo)
    ''' <summary>
    ''' LatestRoomInfo is the last room reply and SummaryRoomInfo the combined figures; after a
    ''' single-room checkout both point at the same object, while MergeRoomInfo rebuilds the summary
    ''' across several rooms.
    ''' </summary>
    Public Property LatestRoomInfo As RoomInfo
    Public Property SummaryRoomInfo As RoomInfo
    Public Property PaymentResult As New PaymentResult
    Public Property RyoshushoInfo As RyoshushoInfo
    Public Property TransactionData As TransactionData
    Public Property RoomList As RoomStat()
    Public Property CheckinResult As CheckinResult
    Public Property CheckinInfo As CheckinInfo
    Public Property SelectedCourse As RoomCourse
    Public Property MemberInfo As PMHost.MemberInfo
    Public Property StoreInfo As PMHost.StoreInfo
    Public Property DisableCheckIn As Boolean = False
    Public Property TopBack As Boolean = False
    Public Property WebAppState As ControlState
    Public Property WebAppCommunicationError As Boolean = False
    ''' <summary>
    ''' Handed from SendDailyClosing to the worker. The event is a flag, not a queue, so if
    ''' SendDailyClosing is called twice before the worker wakes, only the latest info is sent.
    ''' </summary>
    Private _DailyClosingInfo As PMHost.DailyClosingInfo
    Private _Worker As Threading.Thread
    ''' <summary>
    ''' Each request method sets one of these events and the worker consumes it with WaitOne, which
    ''' resets it. Setting an event that is already set changes nothing, so repeated calls made
    ''' before the worker runs collapse into one request.
    ''' </summary>
    Private _Init As New Threading.AutoResetEvent(False)
    Private _DoCardRequest As New Threading.AutoResetEvent(False)
    Private _DoRoomRequest As New Threading.AutoResetEvent(False)
    Private _DoPaymentRequest As New Threading.AutoResetEvent(False)
    Private _DoFinishRequest As New Threading.AutoResetEvent(False)
    Private _Cancel As New Threading.AutoResetEvent(False)
    Private _DoRoomListRequest As New Threading.AutoResetEvent(False)
    Private _DoRequestCheckinRequest As New Threading.AutoResetEvent(False)
    Private _DoCommitCheckinRequest As New Threading.AutoResetEvent(False)
    Private _DoAbortCheckinRequest As New Threading.AutoResetEvent(False)
    Private _DoVerifyMember As New Threading.AutoResetEvent(False)
    Private _DoCheckUpdate As New Threading.AutoResetEvent(False)
    Private _DoSendDailyClosing As New Threading.AutoResetEvent(False)
    Private _DoCheckClerk As New Threading.AutoResetEvent(False)
    Private _DoGetBusinessDate As New Threading.AutoResetEvent(False)
    Private _DoIssueRyoshusho As New Threading.AutoResetEvent(False)
    ''' <summary>
    ''' Timestamps for the worker's timed jobs: terminal status every 3 minutes and store info every
    ''' minute. Both start at the default date, so each job fires on the first pass after a client
    ''' exists; UpdateNow and AbortCheckin reset them to force an early run.
    ''' </summary>
    Private _LastChecked As DateTime
    Private _LastSinfoChecked As DateTime
    ''' <summary>
    ''' Newest master timestamp seen in store info. Because it starts at the default date, the first
    ''' store info received always schedules a master download.
    ''' </summary>
    Private _LastMasterUpdated As DateTime
    ''' <summary>
    ''' Start of the business day in 24-hour mode, read from reset.log or set by ResetSales;
    ''' GetCurrentDate falls back to the daily change time while it is unset.
    ''' </summary>
    Private _BusinessDayFrom As DateTime
    Private _StandAlone As Boolean
    Private _TestMode As Boolean

    ''' <summary>
    ''' One connection shared by the instance and the shared query methods; every database method
    ''' runs on its caller's thread through this single open connection.
    ''' </summary>
    Private Shared _SQL As System.Data.SQLite.SQLiteConnection
    ''' <summary>
    ''' Filled by the worker from GetBusinessDate; GetBusinessTime measures elapsed time from it,
    ''' and it is cleared before each host call.
    ''' </summary>
    Private _BusinessDate As DateTime
    Private _Logdir As String = ".\"
    Public Property RoomLocked As Boolean
    ''' <summary>
    ''' The worker is a background thread, so it does not keep the process alive on exit. In
    ''' standalone mode the thread is created but never started, so methods that only set an event,
    ''' such as UpdateRoomList, BeginCheckin or VerifyMember, have no effect there. The database is
    ''' opened and migrated before the log directory is chosen and test mode is read from settings.
    ''' </summary>
    Public Sub New()
        _Worker = New System.Threading.Thread(AddressOf WorkerProc)
        _Worker.IsBackground = True
        If Not SystemType.IsSTANDALONE Then
            _Worker.Start()
        Else
            _StandAlone = True
        End If

        InitDatabase()

        CheckLogDir() '2019.02.11 Logファイル出力先を変更
        _TestMode = My.Settings.EnableTestMode
    End Sub
#End Region

#Region "クライアント操作処理"
    ''' <summary>
    ''' Restores the 24-hour business-day start before opening the session. The first line of
    ''' reset.log, which is the newest entry because ResetSales prepends, is read from the log
    ''' directory and then from the working directory. Only when neither file exists and the store
    ''' is open 24 hours is a new day started now. Read and parse errors are swallowed, and Init is
    ''' signalled in every case.
    ''' </summary>
    Public Sub Initialize()
        Try
            Dim tmpFile As String = Path.Combine(_Logdir, "reset.log")
            If File.Exists(tmpFile) Then
                ' Code page 932 is the same encoding ResetSales uses to write the file.
                Using reader = New StreamReader(tmpFile, System.Text.Encoding.GetEncoding(932))
                    _BusinessDayFrom = DateTime.Parse(reader.ReadLine())
                End Using
                Exit Try
            End If

            tmpFile = Path.Combine(".\", "reset.log")
            If File.Exists(tmpFile) Then
                Using reader = New StreamReader(tmpFile, System.Text.Encoding.GetEncoding(932))
                    _BusinessDayFrom = DateTime.Parse(reader.ReadLine())
                End Using
                Exit Try
            End If

            If My.Settings.Open24Hrs Then
                ResetSales()
            End If
        Catch ex As Exception

        End Try
        Init()
    End Sub
    ''' <summary>
    ''' Signals the worker to create the host client if needed, open a session with the current
    ''' terminal info and set the local clock from the host's current time.
    ''' </summary>
    Public Sub Init()
        _Init.Set()
    End Sub
    ''' <summary>
    ''' Starts a checkout lookup for CardCode. Standalone mode parses the code locally; otherwise
    ''' the worker calls RequestCheckout2 and answers with RoomInfoUpdated or CommunicationError.
    ''' </summary>
    Public Sub UpdateCardInfo()
        If SystemType.IsSTANDALONE Then
            SAPrepare()
        Else
            _DoCardRequest.Set()
        End If
    End Sub
    ''' <summary>
    ''' Commits the payment described by TransactionData. The worker answers with PaymentAccepted or
    ''' CommunicationError, and standalone mode completes locally with a new slip number.
    ''' </summary>
    Public Sub Payment()
        If SystemType.IsSTANDALONE Then
            SAComplete()
        Else
            _DoPaymentRequest.Set()
        End If
    End Sub
    ''' <summary>
    ''' A card request still waiting is withdrawn before the cancel is signalled. If the worker has
    ''' already taken the card request, its own check of _Cancel makes CancelCheckout go to the host
    ''' before the checkout request is retried.
    ''' </summary>
    Public Sub Cancel()
        If SystemType.IsSTANDALONE Then
            SACancel()
        Else
            _DoCardRequest.Reset()
            _Cancel.Set()
        End If
    End Sub
    Public Sub UpdateRoomList()
        _DoRoomListRequest.Set()
    End Sub
    Public Sub BeginCheckin()
        _DoRequestCheckinRequest.Set()
    End Sub
    Public Sub FinishCheckin()
        _DoCommitCheckinRequest.Set()
    End Sub

    Public Sub AbortCheckin()
        _DoAbortCheckinRequest.Set()
    End Sub
    Public Sub VerifyMember()
        _DoVerifyMember.Set()
    End Sub
    ''' <summary>
    ''' Builds the status snapshot sent with every RequestSession and UpdateTerminalStatus: the
    ''' terminal id, cash unit counts and status, the printer paper state and one combined error
    ''' flag.
    ''' </summary>
    Public Function GetTerminalInfo() As TerminalInfo
        Logger.WriteTrace("DEBUG", "GetTerminalInfo")
        Dim t As New TerminalInfo
        t.TerminalID = My.Settings.TerminalID
        Dim u As MoneyUnit = DeviceManager.GetMoneyUnit()
        t.MoneyUnitCounts = u.GetCounts()
        t.MoneyUnitStatus = u.GetMoneyStatus()
        Dim p As ReceiptPrinter = DeviceManager.GetPrinter
        ' Paper end takes precedence over paper near end, and an empty string means neither is
        ' reported.
        If p.PaperEnd Then
            t.PrinterStatus = "PAPEREND"
        ElseIf p.PaperNearEnd Then
            t.PrinterStatus = "PAPERNEAR"
        Else
            t.PrinterStatus = ""
        End If
        t.OnError = ReportError Or ReportSuspend
        Return t
    End Function

    ''' <summary>
    ''' Stores the info for the worker, which sends it with SendDailyClosingInfo without inspecting
    ''' any reply; DailyClosing calls this after writing its local record.
    ''' </summary>
    Public Sub SendDailyClosing(ByVal info As PMHost.DailyClosingInfo)
        _DailyClosingInfo = info
        _DoSendDailyClosing.Set()
    End Sub

    ''' <summary>
    ''' Setting the timestamp back to the default date makes the next worker pass push terminal
    ''' status at once instead of after the 3-minute interval, provided a client already exists.
    ''' </summary>
    Public Sub UpdateNow()
        _LastChecked = Nothing
    End Sub
    ''' <summary>
    ''' The worker then asks the host for the business date, which GetBusinessTime uses.
    ''' </summary>
    Public Sub BusinessDateUpdate()
        _DoGetBusinessDate.Set()
    End Sub

    Public Sub IssueRyoshusho()
        _DoIssueRyoshusho.Set()
    End Sub
#End Region

#Region "内部処理"
    ''' <summary>
    ''' Endless polling loop that owns the host client. Each pass checks every request event in a
    ''' fixed order with short timeouts: 100 ms for Init, 10 ms for the card, payment, receipt and
    ''' cancel steps, and 0 for the rest. One pass can therefore serve several requests before
    ''' running the timed status and store-info jobs. Continue While in test mode or after a failed
    ''' version check ends the pass early, and events not yet checked stay set for the next pass.
    ''' Exceptions from steps without their own Try reach the outer Catch, are logged, and the loop
    ''' continues.
    ''' </summary>
    Private Sub WorkerProc()
        Dim c As PMHostServiceClient = Nothing
        While True
            Try
                If _Init.WaitOne(100) Then
                    ' A faulted WCF channel cannot be reused, so a new client is built; the same
                    ' check is repeated before most host calls below.
                    If c Is Nothing OrElse c.State = ServiceModel.CommunicationState.Faulted Then
                        c = New PMHostServiceClient()
                    End If
                    c.RequestSession(GetTerminalInfo)

                    Dim nowTime As DateTime = Date.Now
                    ' The host's current time is passed to Util.SetTime to set the local clock.
                    Util.SetTime(c.GetCurrentTime)

                End If

                ' In test mode a random room from TestGenerateRoomInfo is announced instead of
                ' calling the host.
                If _DoCardRequest.WaitOne(10) Then
                    If _TestMode Then
                        TestGenerateRoomInfo()
                        RaiseEvent RoomInfoUpdated(Me, EventArgs.Empty)
                        Continue While
                    End If
                    ' A cancel that arrived together with this card request takes priority. Both
                    ' events are set again, so this pass's cancel step sends CancelCheckout and
                    ' the card request is served on the following pass.
                    If _Cancel.WaitOne(0, False) Then
                        Logger.WriteTrace("DATAMAN", "Cancel requested. Processing it first.")
                        _DoCardRequest.Set()
                        _Cancel.Set()
                    Else
                        Try
                            ' With a fresh client, the version check reruns whenever it has not
                            ' yet passed or the channel is unusable; a non-zero result has already
                            ' raised CommunicationError inside VersionCheck, so the pass just
                            ' ends.
                            If Not VersionChecked OrElse c Is Nothing OrElse c.State = ServiceModel.CommunicationState.Faulted Then
                                c = New PMHostServiceClient()
                                If VersionCheck(c) <> 0 Then
                                    Continue While
                                End If
                            End If

                            c.RequestSession(GetTerminalInfo)

                            ' IsFirst is sent as "room list is empty", together with the UI
                            ' language. On ResultCode 0 the reply replaces the whole room list, so
                            ' this path always keeps exactly one room, and TransactionController
                            ' is updated before listeners are told.
                            Logger.WriteTrace("DATAMAN", "RequestCheckout2(Card={0}, IsFirst={1}, UsePoint={2}, UsePointInput={3}, DiscountCode={4}, CouponData={5}, MemberCode={6}, ProcType={7}, CouponID={8})", CardCode, Me.RoomInfoList.Count = 0, UsePoint, UsePointInput, DiscountCode, CouponData, MemberCode, ProcType, CouponID)
                            '2018.12.17 Java変更に伴いUserLanguage追加
                            Dim result As RoomInfo = c.RequestCheckout2(CardCode, Me.RoomInfoList.Count = 0, UsePoint, WindowController.GetUILanguage, DiscountCode, CouponData, UsePointInput, MemberCode, ProcType, CouponID)
                            Logger.WriteTrace("DATAMAN", " Result=({0},{1})", result.ResultCode, result.ResultMessage)
                            If result.ResultCode = 0 Then
                                Logger.WriteTrace("DATAMAN", " Data={{ room={0}, guests#={1}, amount={2} }}", result.RoomNumber, result.NumberOfGuestType1 + result.NumberOfGuestType2 + result.NumberOfGuestType3 + result.NumberOfGuestType4, result.BilledAmount)
                                Me.RoomInfoList = New List(Of RoomInfo) From {result}
                                Me.SummaryRoomInfo = result
                                Me.LatestRoomInfo = result
                                TransactionController.GetInstance().Update()
                                RaiseEvent RoomInfoUpdated(Me, EventArgs.Empty)
                            Else
                                RaiseEvent CommunicationError(Me, New CommunicationErrorEventArgs() With {.ErrorCode = result.ResultCode})
                            End If
                        Catch ex As Exception
                            ' Any exception, including a failed call or a reply that is Nothing,
                            ' is reported with the fixed code 100 and logged.
                            RaiseEvent CommunicationError(Me, New CommunicationErrorEventArgs() With {.ErrorCode = 100})
                            Logger.LogWorkerError(ex.Message, ex)
                        End Try
                    End If
                End If

                If _DoPaymentRequest.WaitOne(10, False) Then
                    If _TestMode Then
                        RaiseEvent PaymentAccepted(Me, EventArgs.Empty)
                        Continue While
                    End If
                    Try
                        ' Each contactless EMV method is sent to the host as the matching credit
                        ' card method (online, offline or void); other methods pass unchanged.
                        Dim Method As PaymentMethod = TransactionData.PaymentMethod
                        If Method = PaymentMethod.ContactlessEmv Then
                            Method = PaymentMethod.CreditCard
                        End If
                        If Method = PaymentMethod.ContactlessEmvOffline Then
                            Method = PaymentMethod.CreditCardOffline
                        End If
                        If Method = PaymentMethod.ContactlessEmvVoid Then
                            Method = PaymentMethod.CreditCardVoid
                        End If
                        Dim cpinfo As CreditPaymentInfo = Nothing
                        Dim pd1 As New PaymentDetails
                        pd1.PaymentMethod = Method
                        ' The received amount depends on the payment: inserted cash and change for
                        ' cash, the billed amount for an offline card sale, and otherwise the
                        ' charge amount reported by the card transaction. That last case is the
                        ' only one that also sends CreditPaymentInfo.
                        If Method = PaymentMethod.Cash Then
                            pd1.ReceivedAmount = TransactionData.InsertedCash
                            pd1.ChangedAmount = TransactionData.ChangedCash
                        ElseIf TransactionData.CreditOffline Then
                            pd1.ReceivedAmount = TransactionData.BilledAmount
                        Else
                            cpinfo = TransactionData.CreditTran.GetPaymentInfo
                            pd1.ReceivedAmount = cpinfo.ChargeAmount
                        End If
                        Logger.WriteTrace("DATAMAN", "CommitCheckout method[{0}]", Method)
                        Dim r As PaymentResult = c.CommitCheckout(Method, cpinfo, New PaymentDetails() {pd1})
                        Logger.WriteTrace("DATAMAN", " Result=({0},{1})", r.ResultCode, r.ResultMessage)
                        ' On success the transaction is completed and RoomLocked cleared before
                        ' PaymentAccepted is raised. On rejection PaymentResult is set to Nothing,
                        ' so the previous result is not left behind.
                        If r.ResultCode = 0 Then
                            Me.PaymentResult = r
                            TransactionController.GetInstance().Complete()
                            RoomLocked = False
                            RaiseEvent PaymentAccepted(Me, EventArgs.Empty)
                        Else
                            Me.PaymentResult = Nothing
                            RaiseEvent CommunicationError(Me, New CommunicationErrorEventArgs() With {.ErrorCode = r.ResultCode})
                        End If
                    Catch ex As Exception
                        RaiseEvent CommunicationError(Me, New CommunicationErrorEventArgs() With {.ErrorCode = 100})
                        Logger.LogWorkerError(ex.Message, ex)
                    End Try
                End If

                If _DoIssueRyoshusho.WaitOne(10, False) Then
                    If _TestMode Then
                        RaiseEvent IssuedRyoshusho(Me, EventArgs.Empty)
                        Continue While
                    End If
                    Try
                        ' The host is asked for the ryoshusho data of the current transaction's
                        ' slip number, and the reply is kept in RyoshushoInfo for IssuedRyoshusho
                        ' listeners.
                        Dim sn As Integer = TransactionData.SlipNo
                        Logger.WriteTrace("DATAMAN", "RequestIssueRyoshusho")
                        Dim r As RyoshushoInfo = c.RequestIssueRyoshusho(sn)
                        Logger.WriteTrace("DATAMAN", " Result=({0},{1})", r.ResultCode, r.ResultMessage)
                        If r.ResultCode = 0 Then
                            Me.RyoshushoInfo = r
                            RaiseEvent IssuedRyoshusho(Me, EventArgs.Empty)
                        Else
                            RaiseEvent CommunicationError(Me, New CommunicationErrorEventArgs() With {.ErrorCode = r.ResultCode})
                        End If
                    Catch ex As Exception
                        RaiseEvent CommunicationError(Me, New CommunicationErrorEventArgs() With {.ErrorCode = 100})
                        Logger.LogWorkerError(ex.Message, ex)
                    End Try
                End If

                ' Cancel runs after the checkout, payment and receipt steps within a pass. In test
                ' mode the local progress data is cleared; the host path only sends CancelCheckout
                ' and does not call ClearProgressData.
                If _Cancel.WaitOne(10, False) Then
                    If _TestMode Then
                        Me.ClearProgressData()
                        RaiseEvent CheckoutCancelled(Me, EventArgs.Empty)
                        Continue While
                    End If
                    Try
                        Logger.WriteTrace("DATAMAN", "CancelCheckout")
                        Dim r As ServiceResult = c.CancelCheckout()
                        Logger.WriteTrace("DATAMAN", " Result=({0},{1})", r.ResultCode, r.ResultMessage)
                        If r.ResultCode = 0 Then
                            RaiseEvent CheckoutCancelled(Me, EventArgs.Empty)
                        Else
                            RaiseEvent CommunicationError(Me, New CommunicationErrorEventArgs() With {.ErrorCode = r.ResultCode})
                        End If
                    Catch ex As Exception
                        RaiseEvent CommunicationError(Me, New CommunicationErrorEventArgs() With {.ErrorCode = 100})
                        Logger.LogWorkerError(ex.Message, ex)
                    End Try
                End If

                ' Here the version check runs outside the Try, and the session is reopened before
                ' GetRoomList; RoomList is replaced with the whole new array.
                If _DoRoomListRequest.WaitOne(0, False) Then
                    If _TestMode Then
                        RaiseEvent RoomListUpdated(Me, EventArgs.Empty)
                        Continue While
                    End If

                    If Not VersionChecked OrElse c Is Nothing OrElse c.State = ServiceModel.CommunicationState.Faulted Then
                        c = New PMHostServiceClient()
                        If VersionCheck(c) <> 0 Then
                            Continue While
                        End If
                    End If

                    Try
                        c.RequestSession(GetTerminalInfo)
                        Logger.WriteTrace("DATAMAN", "GetRoomList")
                        Me.RoomList = c.GetRoomList
                        Logger.WriteTrace("DATAMAN", " Terminated")
                        RaiseEvent RoomListUpdated(Me, EventArgs.Empty)
                    Catch ex As Exception
                        RaiseEvent CommunicationError(Me, New CommunicationErrorEventArgs() With {.ErrorCode = 100})
                        Logger.LogWorkerError(ex.Message, ex)
                    End Try
                End If

                ' RequestSession is sent only when a new client had to be created. MemberInfo is
                ' cleared before the call, so if it throws, CommunicationError listeners find no
                ' member from an earlier lookup; the member code comes from CheckinInfo, not from
                ' MemberCode.
                If _DoVerifyMember.WaitOne(0, False) Then
                    If _TestMode Then
                        RaiseEvent MemberCheckResult(Me, New MemberCheckResultEventArgs() With {.IsValid = True})
                        Continue While
                    End If
                    If Not VersionChecked OrElse c Is Nothing OrElse c.State = ServiceModel.CommunicationState.Faulted Then
                        c = New PMHostServiceClient()
                        If VersionCheck(c) <> 0 Then
                            Continue While
                        End If
                        c.RequestSession(GetTerminalInfo)
                    End If

                    Try
                        MemberInfo = Nothing
                        Logger.WriteTrace("DATAMAN", "VerifyMember({0})", CheckinInfo.MemberCode)
                        Dim info As PMHost.MemberInfo = c.VerifyMember(CheckinInfo.MemberCode)
                        Logger.WriteTrace("DATAMAN", " Result=({0},{1})", info.ResultCode, info.ResultMessage)
                        MemberInfo = info
                        RaiseEvent MemberCheckResult(Me, New MemberCheckResultEventArgs() With {.IsValid = info.IsValid AndAlso info.ResultCode = 0, .Result = info.ResultCode})
                    Catch ex As Exception
                        RaiseEvent CommunicationError(Me, New CommunicationErrorEventArgs() With {.ErrorCode = 100})
                        Logger.LogWorkerError(ex.Message, ex)
                    End Try
                End If

                ' The room number in CheckinInfo is text and is parsed to an integer for the host,
                ' so a non-numeric value throws inside the Try and is reported as code 100.
                ' RequestSession sits outside the Try, so its exceptions go to the loop's outer
                ' handler, which only logs them.
                If _DoRequestCheckinRequest.WaitOne(0, False) Then
                    If _TestMode Then
                        RaiseEvent CheckinStarted(Me, EventArgs.Empty)
                        Continue While
                    End If
                    If Not VersionChecked OrElse c Is Nothing OrElse c.State = ServiceModel.CommunicationState.Faulted Then
                        c = New PMHostServiceClient()
                        If VersionCheck(c) <> 0 Then
                            Continue While
                        End If
                    End If

                    c.RequestSession(GetTerminalInfo)
                    Try
                        Logger.WriteTrace("DATAMAN", "RequestCheckin({0})", CheckinInfo.RoomNumber)
                        Dim r As ServiceResult = c.RequestCheckin(Integer.Parse(CheckinInfo.RoomNumber))
                        Logger.WriteTrace("DATAMAN", " Result=({0},{1})", r.ResultCode, r.ResultMessage)
                        If r.ResultCode = 0 Then
                            RaiseEvent CheckinStarted(Me, EventArgs.Empty)
                        Else
                            RaiseEvent CommunicationError(Me, New CommunicationErrorEventArgs() With {.ErrorCode = r.ResultCode})
                        End If
                    Catch ex As Exception
                        RaiseEvent CommunicationError(Me, New CommunicationErrorEventArgs() With {.ErrorCode = 100})
                        Logger.LogWorkerError(ex.Message, ex)
                    End Try
                End If

                ' CommitCheckinC sends the whole CheckinInfo, and the reply stays in CheckinResult
                ' even when it is rejected.
                If _DoCommitCheckinRequest.WaitOne(0, False) Then
                    If _TestMode Then
                        RaiseEvent CheckinCompleted(Me, EventArgs.Empty)
                        Continue While
                    End If
                    Try
                        Logger.WriteTrace("DATAMAN", "CommitCheckinC({0})", CheckinInfo.RoomNumber)
                        Me.CheckinResult = c.CommitCheckinC(CheckinInfo)
                        Logger.WriteTrace("DATAMAN", " Result=({0},{1})", CheckinResult.ResultCode, CheckinResult.ResultMessage)
                        If CheckinResult.ResultCode = 0 Then
                            RaiseEvent CheckinCompleted(Me, EventArgs.Empty)
                        Else
                            RaiseEvent CommunicationError(Me, New CommunicationErrorEventArgs() With {.ErrorCode = CheckinResult.ResultCode})
                        End If
                        ' Now plus (−1 min + 2 s) is 58 seconds ago, so the one-minute store-info
                        ' refresh fires about 2 seconds later instead of up to a minute later.
                        _LastSinfoChecked = Date.Now.Add(New TimeSpan(0, -1, 2))
                    Catch ex As Exception
                        RaiseEvent CommunicationError(Me, New CommunicationErrorEventArgs() With {.ErrorCode = 100})
                        Logger.LogWorkerError(ex.Message, ex)
                    End Try
                End If

                ' This step has no test-mode branch and uses the existing client without a
                ' faulted-state check. Clearing _LastSinfoChecked forces a store-info refresh on
                ' the same pass.
                If _DoAbortCheckinRequest.WaitOne(0, False) Then
                    Try
                        Logger.WriteTrace("DATAMAN", "AbortCheckin")
                        c.AbortCheckin()
                        Logger.WriteTrace("DATAMAN", " Aborted")
                        RaiseEvent CheckinAborted(Me, EventArgs.Empty)
                        _LastSinfoChecked = Nothing
                    Catch ex As Exception
                        RaiseEvent CommunicationError(Me, New CommunicationErrorEventArgs() With {.ErrorCode = 100})
                        Logger.LogWorkerError(ex.Message, ex)
                    End Try
                End If

                ' Set by CheckMasterUpdate, which the store-info step below calls when the master
                ' timestamp advances, so the download happens on a later pass.
                If _DoCheckUpdate.WaitOne(0, False) Then
                    If c Is Nothing OrElse c.State = ServiceModel.CommunicationState.Faulted Then
                        c = New PMHostServiceClient()
                    End If
                    MasterUpdateSub(c)
                End If

                If _DoCheckClerk.WaitOne(0, False) Then
                    If c Is Nothing OrElse c.State = ServiceModel.CommunicationState.Faulted Then
                        c = New PMHostServiceClient()
                    End If
                    ClerkUpdateSub(c)
                End If

                ' The daily closing is sent once per signal; an exception goes to the outer
                ' handler and is only logged.
                If _DoSendDailyClosing.WaitOne(0, False) Then
                    If c Is Nothing OrElse c.State = ServiceModel.CommunicationState.Faulted Then
                        c = New PMHostServiceClient()
                    End If
                    Logger.WriteTrace("DATAMAN", "SendDailyClosing")
                    c.SendDailyClosingInfo(_DailyClosingInfo)
                End If

                ' Every 3 minutes, once a client exists, the terminal snapshot is pushed. The
                ' timestamp is updated before the call, so a failing call is retried only after
                ' the next interval.
                If c IsNot Nothing AndAlso Date.Now.Subtract(_LastChecked).TotalMinutes >= 3 Then
                    If c.State = ServiceModel.CommunicationState.Faulted Then
                        c = New PMHostServiceClient()
                    End If
                    _LastChecked = Date.Now
                    c.UpdateTerminalStatus(GetTerminalInfo)
                End If

                ' Every minute the worker fetches store info and raises StoreInfoReceived;
                ' failures are only logged and raise no CommunicationError.
                If c IsNot Nothing AndAlso Date.Now.Subtract(_LastSinfoChecked).TotalMinutes >= 1 Then
                    If c.State = ServiceModel.CommunicationState.Faulted Then
                        c = New PMHostServiceClient()
                    End If
                    _LastSinfoChecked = Date.Now
                    Try
                        Me.StoreInfo = c.GetStoreInfo
                        RaiseEvent StoreInfoReceived(Me, EventArgs.Empty)
                        ' A newer master timestamp than any seen before is recorded first and then
                        ' schedules the master download.
                        If Me.StoreInfo.MasterLastUpdated > _LastMasterUpdated Then
                            _LastMasterUpdated = Me.StoreInfo.MasterLastUpdated
                            CheckMasterUpdate()
                        End If
                    Catch ex As Exception
                        Logger.LogWorkerError(ex.Message, ex)
                    End Try
                End If

                If _DoGetBusinessDate.WaitOne(0, False) Then
                    If c Is Nothing OrElse c.State = ServiceModel.CommunicationState.Faulted Then
                        c = New PMHostServiceClient()
                        c.RequestSession(GetTerminalInfo)
                    End If
                    Try
                        ' The business date is cleared before the call, so it stays unset while
                        ' the request is in flight.
                        _BusinessDate = Nothing
                        Dim r As Date = c.GetBusinessDate()
                        Logger.WriteTrace("DATAMAN", "GetBusinessDate({0})", r)
                        _BusinessDate = r
                    Catch ex As Exception
                        ' On failure the business date becomes today's midnight, so
                        ' GetBusinessTime then counts from midnight.
                        _BusinessDate = Date.Now.Date
                        RaiseEvent CommunicationError(Me, New CommunicationErrorEventArgs() With {.ErrorCode = 100})
                        Logger.LogWorkerError(ex.Message, ex)
                    End Try
                End If

            Catch ex As Exception
                Logger.LogWorkerError(ex.Message, ex)
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Resets per-guest state between customers. SummaryRoomInfo becomes an empty RoomInfo rather
    ''' than Nothing, while LatestRoomInfo, MemberInfo and TransactionData become Nothing.
    ''' </summary>
    Public Sub ClearProgressData()
        Logger.WriteTrace("DATAMAN", "Clear Data")
        Me.LatestRoomInfo = Nothing
        Me.RoomInfoList = New List(Of RoomInfo)
        Me.SummaryRoomInfo = New RoomInfo
        Me.MemberInfo = Nothing
        Me.TransactionData = Nothing
    End Sub

    ''' <summary>
    ''' Adds or replaces one room reply in RoomInfoList by room number, nets returned items against
    ''' sales of the same item, and then rebuilds SummaryRoomInfo over all rooms. Header fields come
    ''' from the first room in the list, which cannot be empty here because ri has just been put
    ''' into it.
    ''' </summary>
    Private Sub MergeRoomInfo(ri As RoomInfo)
        Me.LatestRoomInfo = ri
        Dim replaced As Boolean = False
        For i As Integer = 0 To Me.RoomInfoList.Count - 1
            If Me.RoomInfoList(i).RoomNumber = ri.RoomNumber Then
                Me.RoomInfoList(i) = ri
                replaced = True
                Exit For
            End If
        Next
        If Not replaced Then
            Me.RoomInfoList.Add(ri)
        End If

        Dim removeids As New List(Of Integer)
        ' An item with a negative Amount is a return. It is matched with a positive line of the
        ' same name and unit price, and the smaller quantity is moved between the two lines.
        ' Example: a sale of 3 at Price 300 and a return of −1 at Price −100 (both unit 100) give
        ' newamount = min(1, 3) = 1, so the sale becomes 2 at 200 and the return 0 at 0; the
        ' return's index is recorded and the inner loop stops.
        For i As Integer = 0 To ri.Items.Length - 1
            If ri.Items(i).Amount < 0 Then
                For j As Integer = 0 To ri.Items.Length - 1
                    If ri.Items(j).Name = ri.Items(i).Name AndAlso ri.Items(j).Amount > 0 AndAlso
                        ri.Items(j).Price / ri.Items(j).Amount = ri.Items(i).Price / ri.Items(i).Amount Then
                        '同じ項目で、返品のデータがあった場合
                        Dim newprice = ri.Items(i).Price / ri.Items(i).Amount
                        Dim newamount = Math.Min(-ri.Items(i).Amount, ri.Items(j).Amount)
                        ri.Items(j).Amount -= newamount
                        ri.Items(i).Amount += newamount
                        ri.Items(j).Price -= CInt(newprice * newamount)
                        ri.Items(i).Price += CInt(newprice * newamount)
                        If ri.Items(j).Amount = 0 Then
                            removeids.Add(j)
                        End If
                        If ri.Items(i).Amount = 0 Then
                            removeids.Add(i)
                            Exit For    'inner loop
                        End If
                    End If
                Next
            End If
        Next
        ' Lines whose quantity reached zero are dropped by index; an index recorded twice does no
        ' harm because Where only asks whether it appears.
        If removeids.Count > 0 Then
            ri.Items = ri.Items.Where(Function(o, i) removeids.IndexOf(i) < 0).ToArray
        End If

        Dim rix As New RoomInfo
        rix.CheckIn = Me.RoomInfoList(0).CheckIn
        rix.CheckOut = Me.RoomInfoList(0).CheckOut
        rix.TimeStayed = Me.RoomInfoList(0).TimeStayed
        rix.RoomNumber = Me.RoomInfoList(0).RoomNumber
        rix.RoomName = Me.RoomInfoList(0).RoomName
        rix.MemberCode = Me.RoomInfoList(0).MemberCode
        rix.GuestName = Me.RoomInfoList(0).GuestName
        rix.PointUse = 0
        rix.PointGain = 0
        rix.PointAvailable = Me.RoomInfoList(0).PointAvailable
        rix.PointUsable = Me.RoomInfoList(0).PointUsable
        rix.CanUsePoint = Me.RoomInfoList(0).CanUsePoint
        rix.EarlyCheckout = Me.RoomInfoList(0).EarlyCheckout
        ' First throws when no room has a non-zero MemberType, and the empty Catch then keeps the
        ' first room's member fields. Otherwise the member code, name and point figures come from
        ' the first member room.
        Try
            Dim member As RoomInfo = Me.RoomInfoList.First(Function(o) o.MemberType <> 0)
            rix.MemberCode = member.MemberCode
            rix.GuestName = member.GuestName
            rix.PointAvailable = member.PointAvailable
            rix.PointUsable = member.PointUsable
            rix.CanUsePoint = member.CanUsePoint
        Catch ex As Exception
        End Try
        rix.EnabledReducedTax = Me.RoomInfoList(0).EnabledReducedTax
        rix.NormalTaxRate = Me.RoomInfoList(0).NormalTaxRate
        rix.ReducedTaxRate = Me.RoomInfoList(0).ReducedTaxRate

        ' Guest counts, taxes and amounts are summed over every room, and all item lines are
        ' concatenated in room order.
        Dim l As New List(Of OrderItem)
        For Each r As RoomInfo In Me.RoomInfoList
            rix.NumberOfGuestType1 += r.NumberOfGuestType1
            rix.NumberOfGuestType2 += r.NumberOfGuestType2
            rix.NumberOfGuestType3 += r.NumberOfGuestType3
            rix.NumberOfGuestType4 += r.NumberOfGuestType4
            rix.InsideTax += r.InsideTax
            rix.OutsideTax += r.OutsideTax
            rix.TotalDiscount += r.TotalDiscount
            rix.TotalFoodCharge += r.TotalFoodCharge
            rix.TotalOtherCharge += r.TotalOtherCharge
            rix.TotalRoomCharge += r.TotalRoomCharge
            rix.TotalAmount += r.TotalAmount
            rix.BilledAmount += r.BilledAmount
            rix.DepositAmount += r.DepositAmount
            rix.NormalTaxTargetAmount += r.NormalTaxTargetAmount
            rix.NormalInsideTax += r.NormalInsideTax
            rix.NormalOutsideTax += r.NormalOutsideTax
            rix.ReducedTaxTargetAmount += r.ReducedTaxTargetAmount
            rix.ReducedInsideTax += r.ReducedInsideTax
            rix.ReducedOutsideTax += r.ReducedOutsideTax
            For Each item As OrderItem In r.Items
                l.Add(item)
            Next
            ' Points are summed only for rooms whose MemberCode equals the chosen one, and
            ' PointBalance is recomputed each time. Example: 1000 available, gains of 50 and 30
            ' and a use of 200 give 1000 + 80 − 200 = 880.
            If r.MemberCode = rix.MemberCode Then
                rix.PointGain += r.PointGain
                rix.PointUse += r.PointUse
                rix.PointBalance = rix.PointAvailable + rix.PointGain - rix.PointUse
            End If
        Next
        rix.Items = l.ToArray
        Me.SummaryRoomInfo = rix

    End Sub

#End Region

#Region "Database"
    ''' <summary>
    ''' Creates the database file and tables when they are missing and adds three credit columns
    ''' through AddColumn, which skips any column that already exists. It then purges old rows: most
    ''' tables keep one year (transactions judged by startdate) and receipts three months. Last,
    ''' emoney rows whose transaction row no longer exists are deleted, which is why that delete
    ''' follows the transactions purge.
    ''' </summary>
    Private Sub InitDatabase()
        If Not IO.File.Exists(".\selnotia.db") Then
            SQLiteConnection.CreateFile(".\selnotia.db")
        End If
        _SQL = New SQLiteConnection("Data Source=.\selnotia.db")
        _SQL.Open()
        ' id is an INTEGER PRIMARY KEY, so SQLite assigns it as the rowid that BeginTransaction
        ' reads back.
        Dim cmd As New SQLiteCommand("CREATE TABLE IF NOT EXISTS transactions (id INTEGER PRIMARY KEY,startdate DATETIME,enddate DATETIME,roomno INT,slipno INT,totalamount INT,billedamount INT,receivedamount INT,changedamount INT,changeshortage INT,paymenttype INT,status INT)", _SQL)
        cmd.ExecuteNonQuery()

        cmd = New SQLiteCommand("CREATE TABLE IF NOT EXISTS logs (id  INT,date  DATETIME,text TEXT)", _SQL)
        cmd.ExecuteNonQuery()

        cmd = New SQLiteCommand("CREATE TABLE IF NOT EXISTS credit (seqno INT,date DATETIME,termno INT,type VARCHAR(4),slipno INT,chargeamount INT,companyname VARCHAR(10),membercode VARCHAR(19),authno INT,kid VARCHAR(3))", _SQL)
        cmd.ExecuteNonQuery()
        AddColumn("credit", "tranid", "INT", "0")  '2018.12.17 トランザクションID追加
        AddColumn("credit", "trannumber", "VARCHAR(20)", "''")  '取引番号 (GetCreditTransactions が読む)
        AddColumn("credit", "accountnumber", "VARCHAR(20)", "''")  '占有桁数 (同上)

        cmd = New SQLiteCommand("CREATE TABLE IF NOT EXISTS report (numsales  INT,totalsales INT,cashsales INT,creditsales INT,input INT,output INT)", _SQL)
        cmd.ExecuteNonQuery()

        cmd = New SQLiteCommand("CREATE TABLE IF NOT EXISTS deposits (type INT,amount INT,counts TEXT,date DATETIME)", _SQL)
        cmd.ExecuteNonQuery()

        cmd = New SQLiteCommand("CREATE TABLE IF NOT EXISTS closing (date DATETIME PRIMARY KEY,sales INT,deposit INT,withdraw INT,expected INT,actual INT,counts TEXT)", _SQL)
        cmd.ExecuteNonQuery()

        cmd = New SQLiteCommand("CREATE TABLE IF NOT EXISTS carryover (date DATETIME PRIMARY KEY,amount INT)", _SQL)
        cmd.ExecuteNonQuery()

        'Emoney用印字TABLE追加
        cmd = New SQLiteCommand("CREATE TABLE IF NOT EXISTS emoney (tranid INT,printjson TEXT)", _SQL)
        cmd.ExecuteNonQuery()

        'レシートTABLE追加 2018.12.17
        cmd = New SQLiteCommand("CREATE TABLE IF NOT EXISTS receipt (tranid INT,data TEXT,date DATETIME)", _SQL)
        cmd.ExecuteNonQuery()

        ' Each purge compares against a cutoff computed from the current clock at startup, so the
        ' purge runs once per process start.
        cmd = New SQLiteCommand("DELETE FROM carryover WHERE date < @date", _SQL)
        cmd.Parameters.Add(New SQLiteParameter("@date", Date.Now.AddYears(-1)))
        cmd.ExecuteNonQuery()

        cmd = New SQLiteCommand("DELETE FROM closing WHERE date < @date", _SQL)
        cmd.Parameters.Add(New SQLiteParameter("@date", Date.Now.AddYears(-1)))
        cmd.ExecuteNonQuery()

        cmd = New SQLiteCommand("DELETE FROM credit WHERE date < @date", _SQL)
        cmd.Parameters.Add(New SQLiteParameter("@date", Date.Now.AddYears(-1)))
        cmd.ExecuteNonQuery()

        cmd = New SQLiteCommand("DELETE FROM deposits WHERE date < @date", _SQL)
        cmd.Parameters.Add(New SQLiteParameter("@date", Date.Now.AddYears(-1)))
        cmd.ExecuteNonQuery()

        cmd = New SQLiteCommand("DELETE FROM logs WHERE date < @date", _SQL)
        cmd.Parameters.Add(New SQLiteParameter("@date", Date.Now.AddYears(-1)))
        cmd.ExecuteNonQuery()

        cmd = New SQLiteCommand("DELETE FROM transactions WHERE startdate < @date", _SQL)
        cmd.Parameters.Add(New SQLiteParameter("@date", Date.Now.AddYears(-1)))
        cmd.ExecuteNonQuery()

        cmd = New SQLiteCommand("DELETE FROM receipt WHERE date < @date", _SQL)
        cmd.Parameters.Add(New SQLiteParameter("@date", Date.Now.AddMonths(-3)))
        cmd.ExecuteNonQuery()

        '紐付かないEMONEYレコードがあったら削除
        cmd = New SQLiteCommand("DELETE FROM emoney WHERE NOT EXISTS (SELECT * FROM transactions t WHERE emoney.tranid = t.id)", _SQL)
        cmd.ExecuteNonQuery()
    End Sub
    Private Sub CloseDatabase()
        _SQL.Close()
    End Sub

    ''' <summary>
    ''' Opens a new TransactionData and a matching row that holds only startdate, then reads back on
    ''' the same connection the id SQLite assigned; SaveTransaction later fills in the rest of that
    ''' row by this ID.
    ''' </summary>
    Public Sub BeginTransaction()
        TransactionData = New TransactionData
        TransactionData.StartTime = DateTime.Now
        Dim cmd = New SQLiteCommand("INSERT INTO transactions (startdate) VALUES (@date)", _SQL)
        cmd.Parameters.Add(New SQLiteParameter("@date", TransactionData.StartTime))
        cmd.ExecuteNonQuery()
        Dim cmd2 = New SQLiteCommand("SELECT last_insert_rowid()", _SQL)
        TransactionData.ID = CInt(cmd2.ExecuteScalar())
    End Sub

    ''' <summary>
    ''' Overwrites every result column of the row created by BeginTransaction, so calling it again
    ''' simply replaces the values. enddate takes Timestamp, receivedamount takes InsertedCash
    ''' whatever the method, and status takes Result, which GetSalesReport filters on 1.
    ''' </summary>
    Public Sub SaveTransaction()
        Dim cmd = New SQLiteCommand("UPDATE transactions SET enddate=@date, slipno=@slip, roomno=@room, totalamount=@total, billedamount=@billed, receivedamount=@received, changedamount=@changed, changeshortage=@changeshort, paymenttype=@paymenttype, status=@status WHERE id=@id", _SQL)
        cmd.Parameters.Add(New SQLiteParameter("@id", TransactionData.ID))
        cmd.Parameters.Add(New SQLiteParameter("@date", TransactionData.Timestamp))
        cmd.Parameters.Add(New SQLiteParameter("@slip", TransactionData.SlipNo))
        cmd.Parameters.Add(New SQLiteParameter("@room", TransactionData.RoomNo))
        cmd.Parameters.Add(New SQLiteParameter("@total", TransactionData.TotalAmount))
        cmd.Parameters.Add(New SQLiteParameter("@billed", TransactionData.BilledAmount))
        cmd.Parameters.Add(New SQLiteParameter("@received", TransactionData.InsertedCash))
        cmd.Parameters.Add(New SQLiteParameter("@changed", TransactionData.ChangedCash))
        cmd.Parameters.Add(New SQLiteParameter("@changeshort", TransactionData.ChangeShortage))
        cmd.Parameters.Add(New SQLiteParameter("@paymenttype", TransactionData.PaymentMethod))
        cmd.Parameters.Add(New SQLiteParameter("@status", TransactionData.Result))
        cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Each card result is tied to the local transaction through tranid = td.ID, which
    ''' GetRecentCreditTransactions later uses together with the terminal number; errors here are
    ''' swallowed without logging.
    ''' </summary>
    Public Sub SaveCreditTransaction(ByVal ctran As CreditTransactionData, ByVal td As TransactionData)
        Try
            'クレジットTBL（SQLITE）
            Dim cmd As New SQLiteCommand("INSERT INTO credit (seqno, date, termno, type, slipno, chargeamount, companyname, membercode, authno, kid, tranid, trannumber, accountnumber)VALUES (@seqno, @date, @termno, @type, @slipno, @chargeamount, @companyname, @membercode, @authno, @kid, @tranid, @trannumber, @accountnumber)", _SQL)
            cmd.Parameters.Add(New SQLiteParameter("@seqno", ctran.SequenceNo))
            cmd.Parameters.Add(New SQLiteParameter("@date", ctran.TrnDate))
            cmd.Parameters.Add(New SQLiteParameter("@termno", ctran.TerminalNo))
            cmd.Parameters.Add(New SQLiteParameter("@type", ctran.TransactionType))
            cmd.Parameters.Add(New SQLiteParameter("@slipno", ctran.SlipNo))
            cmd.Parameters.Add(New SQLiteParameter("@chargeamount", ctran.ChargeAmount))
            cmd.Parameters.Add(New SQLiteParameter("@companyname", ctran.CompanyName))
            cmd.Parameters.Add(New SQLiteParameter("@membercode", ctran.MemberCode))
            cmd.Parameters.Add(New SQLiteParameter("@authno", ctran.AuthNo))
            cmd.Parameters.Add(New SQLiteParameter("@kid", ctran.KID))
            cmd.Parameters.Add(New SQLiteParameter("@tranid", td.ID))
            cmd.Parameters.Add(New SQLiteParameter("@trannumber", ctran.TransactionNo))
            cmd.Parameters.Add(New SQLiteParameter("@accountnumber", ctran.AccountNumber))
            cmd.ExecuteNonQuery()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Stores the print data of an emoney payment under the transaction id; InitDatabase deletes
    ''' such rows once their transaction row is gone.
    ''' </summary>
    Public Sub SaveEmoneyTransaction(ByVal ct As CreditTransactionData, ByVal td As TransactionData)
        Try
            Dim cmd As New SQLiteCommand("INSERT INTO emoney (tranid, printjson) VALUES (@tranid, @printjson)", _SQL)
            cmd.Parameters.Add(New SQLiteParameter("@tranid", td.ID))
            cmd.Parameters.Add(New SQLiteParameter("@printjson", ct.PrintJson))
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Logger.WriteTrace("ERR", "SaveEmoney ERR:{0}", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns at most the newest 1000 transactions in ascending id order: the inner query picks
    ''' the newest by id and the outer one re-sorts them. Status codes 0 to 3 become display labels,
    ''' any other status leaves Status empty, and a null room number gives Nothing.
    ''' </summary>
    Public Function QueryTransactions() As DataManager.ViewData()
        Dim cmd As New SQLiteCommand("SELECT * FROM (SELECT * FROM transactions ORDER BY id DESC limit 1000) ORDER BY id ASC", _SQL)
        Dim d As SQLiteDataReader = cmd.ExecuteReader
        Dim l As New List(Of DataManager.ViewData)
        While d.Read
            Dim v As New DataManager.ViewData
            v.ID = d("id")
            v.Date = CDate(CStr(d("startdate")))
            v.Room = ReadDBStr(d("roomno"))
            If Not IsDBNull(d("billedamount")) Then
                v.Amount = d("billedamount")
            End If
            Select Case ReadDBInt(d("status"))
                Case 0
                    v.Status = "異常終了"
                Case 1
                    v.Status = "完了"
                Case 3
                    v.Status = "エラー"
                Case 2
                    v.Status = "中止"
            End Select
            v.PaymentMethod = PaymentMethodUtil.GetName(CType(ReadDBInt(d("paymenttype")), PaymentMethod))
            l.Add(v)
        End While
        d.Close()

        Return l.ToArray
    End Function


    'レシートデータをDBへ書き込む追加 2018.12.17
    Public Sub SaveReceipt(ByVal tranid As Integer, ByVal data As String, ByVal now As DateTime)

        ' Receipt texts are stored per transaction with the caller's timestamp; GetReceiptData
        ' returns them in that order, and InitDatabase keeps them three months.
        Try
            Dim cmd As New SQLiteCommand("INSERT INTO receipt (tranid, data, date) VALUES (@tranid, @data, @date)", _SQL)
            cmd.Parameters.Add(New SQLiteParameter("@tranid", tranid))
            cmd.Parameters.Add(New SQLiteParameter("@data", data))
            cmd.Parameters.Add(New SQLiteParameter("@date", now))
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Logger.WriteTrace("ERR", "SaveReceipt ERR:{0}", ex)
        End Try
    End Sub


    ''' <summary>
    ''' One row of QueryTransactions prepared for display, with status and payment method already
    ''' turned into text.
    ''' </summary>
    Public Class ViewData

        Public Property ID As Integer
        Public Property [Date] As Date
        Public Property Room As String
        Public Property Amount As Integer
        Public Property Status As String
        Public Property PaymentMethod As String
    End Class

    ''' <summary>
    ''' Totals for the current business day, built by GetSalesReport. TotalInput and TotalOutput are
    ''' cash received and change paid out, the Offline fields come from the offline payment types,
    ''' ExpectedCash is what the cash unit should hold, and DifferenceCash is the counted cash minus
    ''' that.
    ''' </summary>
    Public Class SalesReportData
        Public Property NumOfTrans As Integer
        Public Property TotalSales As Integer
        Public Property TotalInput As Integer
        Public Property TotalOutput As Integer
        Public Property NumOfShortage As Integer
        Public Property TotalShortage As Integer
        Public Property TotalDeposit As Integer
        Public Property TotalWithdraw As Integer
        Public Property TotalCollect As Integer

        Public Property NumOfCreditTrans As Integer
        Public Property TotalCreditSales As Integer
        Public Property NumOfCreditTransOffline As Integer      'cat2レポート用
        Public Property TotalCreditSalesOffline As Integer      'cat2レポート用
        Public Property NumOfJDebitTrans As Integer
        Public Property TotalJDebitSales As Integer
        Public Property NumOfJDebitTransOffline As Integer      'cat2レポート用
        Public Property TotalJDebitSalesOffline As Integer      'cat2レポート用
        Public Property NumOfUnionPayTrans As Integer
        Public Property TotalUnionPaySales As Integer
        Public Property NumOfUnionPayTransOffline As Integer    'cat2レポート用
        Public Property TotalUnionPaySalesOffline As Integer    'cat2レポート用
        Public Property NumOfEmoneyTrans As Integer
        Public Property TotalEmoneySales As Integer
        Public Property NumOfEmoneyTransOffline As Integer      'cat2レポート用
        Public Property TotalEmoneySalesOffline As Integer      'cat2レポート用

        Public Property NumOfCodePayTrans As Integer
        Public Property TotalCodePaySales As Integer
        Public Property NumOfCodePayTransOffline As Integer      'cat2レポート用
        Public Property TotalCodePaySalesOffline As Integer      'cat2レポート用
        Public Property NumOfDeposit As Integer
        Public Property NumOfWithdraw As Integer
        Public Property NumOfCollect As Integer
        Public Property TotalErrorDeposit As Integer
        Public Property NumOfErrorDeposit As Integer
        Public Property CarryOver As Integer
        Public Property ExpectedCash As Integer
        Public Property Cash As Integer
        Public Property DifferenceCash As Integer
    End Class

    ''' <summary>
    ''' Every query covers GetCurrentDate() up to now, that is, the current business day, and the
    ''' transaction queries count only status 1.
    ''' </summary>
    Public Function GetSalesReport() As DataManager.SalesReportData
        Dim ret As New DataManager.SalesReportData

        '売上レポートデータを取得
        Dim cmd As New SQLiteCommand("SELECT COUNT(*) AS trans, SUM(billedamount) AS sales, SUM(receivedamount) AS received, SUM(changedamount) AS changed, SUM(changeshortage) AS shortage FROM transactions WHERE enddate>=@datefrom AND enddate<=@dateto AND paymenttype=@paymenttype AND status=1", _SQL)
        ' Cash totals come from completed cash transactions. SUM over no rows is NULL, which
        ' ReadDBInt turns into 0.
        cmd.Parameters.Add(New SQLiteParameter("@datefrom", GetCurrentDate()))
        cmd.Parameters.Add(New SQLiteParameter("@dateto", Date.Now))
        cmd.Parameters.Add(New SQLiteParameter("@paymenttype", PaymentMethod.Cash))
        Dim d As SQLiteDataReader = cmd.ExecuteReader
        If d.Read Then
            ret.NumOfTrans = ReadDBInt(d("trans"))
            ret.TotalSales = ReadDBInt(d("sales"))
            ret.TotalInput = ReadDBInt(d("received"))
            ret.TotalOutput = ReadDBInt(d("changed"))
            ret.TotalShortage = ReadDBInt(d("shortage"))
        End If
        d.Close()

        cmd = New SQLiteCommand("SELECT COUNT(*) AS numshortage FROM transactions WHERE enddate>=@datefrom AND enddate<=@dateto AND paymenttype=@paymenttype AND status=1 AND changeshortage > 0", _SQL)
        cmd.Parameters.Add(New SQLiteParameter("@datefrom", GetCurrentDate()))
        cmd.Parameters.Add(New SQLiteParameter("@dateto", Date.Now))
        cmd.Parameters.Add(New SQLiteParameter("@paymenttype", PaymentMethod.Cash))
        d = cmd.ExecuteReader
        If d.Read Then
            ret.NumOfShortage = ReadDBInt(d("numshortage"))
        End If
        d.Close()

        ' Sales of each payment type, counting only positive billed amounts. Credit and
        ' contactless EMV share one total, hence +=, while JDebit and UnionPay each have one
        ' group, so plain assignment is enough. The remaining types are bucketed by numeric range
        ' into the online and offline Emoney and CodePay totals, and a type outside every branch
        ' is not counted.
        cmd = New SQLiteCommand("SELECT paymenttype AS type, COUNT(*) AS ctrans, SUM(billedamount) as csales FROM transactions WHERE enddate>=@datefrom AND enddate<=@dateto AND billedamount>0 AND status=1 GROUP BY paymenttype", _SQL)
        cmd.Parameters.Add(New SQLiteParameter("@datefrom", GetCurrentDate()))
        cmd.Parameters.Add(New SQLiteParameter("@dateto", Date.Now))
        d = cmd.ExecuteReader
        Do While d.Read
            Dim paymenttype As Integer = ReadDBInt(d("type"))
            Dim ctrans As Integer = ReadDBInt(d("ctrans"))
            Dim csales As Integer = ReadDBInt(d("csales"))
            If paymenttype = PaymentMethod.CreditCard OrElse paymenttype = PaymentMethod.ContactlessEmv Then
                ret.NumOfCreditTrans += ctrans
                ret.TotalCreditSales += csales
            ElseIf paymenttype = PaymentMethod.CreditCardOffline OrElse paymenttype = PaymentMethod.ContactlessEmvOffline Then            'オフラインレポート用　2020.11.10
                ret.NumOfCreditTransOffline += ctrans
                ret.TotalCreditSalesOffline += csales
            ElseIf paymenttype = PaymentMethod.JDebit Then
                ret.NumOfJDebitTrans = ctrans
                ret.TotalJDebitSales = csales
            ElseIf paymenttype = PaymentMethod.JDebitOffline Then           'オフラインレポート用　2020.11.10
                ret.NumOfJDebitTransOffline = ctrans
                ret.TotalJDebitSalesOffline = csales
            ElseIf paymenttype = PaymentMethod.UnionPay Then
                ret.NumOfUnionPayTrans = ctrans
                ret.TotalUnionPaySales = csales
            ElseIf paymenttype = PaymentMethod.UnionPayOffline Then             'オフラインレポート用　2020.11.10
                ret.NumOfUnionPayTransOffline = ctrans
                ret.TotalUnionPaySalesOffline = csales
            ElseIf paymenttype >= 4 AndAlso paymenttype <= 9 Then
                ret.NumOfEmoneyTrans += ctrans
                ret.TotalEmoneySales += csales
            ElseIf paymenttype >= 14 AndAlso paymenttype <= 19 Then            'オフラインレポート用　2020.11.10
                ret.NumOfEmoneyTransOffline += ctrans
                ret.TotalEmoneySalesOffline += csales
            ElseIf paymenttype >= 30 AndAlso paymenttype <= 59 Then
                ret.NumOfCodePayTrans += ctrans
                ret.TotalCodePaySales += csales
            ElseIf paymenttype >= 60 AndAlso paymenttype <= 89 Then            'オフラインレポート用　2020.11.10
                ret.NumOfCodePayTransOffline += ctrans
                ret.TotalCodePaySalesOffline += csales
            End If
        Loop
        d.Close()

        ' Cash movements of the day grouped by deposit type. Only types 1 to 4 have a case, so the
        ' adjustment and overflow entries (types 5 to 7) do not enter the report.
        Dim depositCmd As New SQLiteCommand("SELECT type, COUNT(*) AS counts, SUM(amount) as summary FROM deposits WHERE date>=@datefrom AND date<=@dateto GROUP BY type", _SQL)
        depositCmd.Parameters.Add(New SQLiteParameter("@datefrom", GetCurrentDate()))
        depositCmd.Parameters.Add(New SQLiteParameter("@dateto", Date.Now))
        Dim depositReader As SQLiteDataReader = depositCmd.ExecuteReader
        While depositReader.Read
            Dim type As Integer = ReadDBInt(depositReader("type"))
            Dim num As Integer = ReadDBInt(depositReader("counts"))
            Dim summary As Integer = ReadDBInt(depositReader("summary"))
            Select Case type
                Case DEPOSITLOG_DEPOSIT
                    ret.TotalDeposit += summary
                    ret.NumOfDeposit += num
                Case DEPOSITLOG_WITHDRAW
                    ret.TotalWithdraw += summary
                    ret.NumOfWithdraw += num
                Case DEPOSITLOG_COLLECT
                    ret.TotalCollect += summary
                    ret.NumOfCollect += num
                Case DEPOSITLOG_ERRORDEPOSIT
                    ret.TotalErrorDeposit += summary
                    ret.NumOfErrorDeposit += num
            End Select
        End While
        depositReader.Close()
        ' For each closing of this business day that stored counts, the counts text is turned into
        ' a MoneyCountData, its GetValue is added to the collected total, and it counts as one
        ' more collection.
        Dim closingCmd As New SQLiteCommand("SELECT counts FROM closing WHERE date>=@datefrom AND date<=@dateto", _SQL)
        closingCmd.Parameters.Add(New SQLiteParameter("@datefrom", GetCurrentDate()))
        closingCmd.Parameters.Add(New SQLiteParameter("@dateto", Date.Now))
        Dim closingReader As SQLiteDataReader = closingCmd.ExecuteReader
        While closingReader.Read
            Dim counts As String = ReadDBStr(closingReader("counts"))
            If Not String.IsNullOrWhiteSpace(counts) Then
                Dim data As New MoneyUnit.MoneyCountData(counts)
                ret.TotalCollect += data.GetValue
                ret.NumOfCollect += 1
            End If
        End While
        closingReader.Close()

        ' Example: deposit 10000, withdraw 2000, cash in 50000, change 8000, collected 30000 and
        ' carry-over 20000 give an expected 10000 − 2000 + 50000 − 8000 − 30000 + 20000 = 40000.
        ret.CarryOver = DataManager.GetInstance.GetCarryover
        ret.ExpectedCash = ret.TotalDeposit - ret.TotalWithdraw + ret.TotalInput - ret.TotalOutput - ret.TotalCollect + ret.CarryOver
        ' The actual cash is valued from the cash unit's current counts, so if it reads 39000 in
        ' the example above, DifferenceCash is −1000.
        ret.Cash = New MoneyUnit.MoneyCountData(DeviceManager.GetMoneyUnit.GetCounts).GetValue
        ret.DifferenceCash = ret.Cash - ret.ExpectedCash

        Return ret
    End Function


    ''' <summary>
    ''' Writes the closing locally, keyed by the current time, and then queues it for the host;
    ''' IsDailyClosingFinished and GetSalesReport read this local row.
    ''' </summary>
    Public Sub DailyClosing(ByVal dci As PMHost.DailyClosingInfo)
        'クライアント側でもデータを残すための修正 2018.09.25
        Dim cmd As New SQLiteCommand("INSERT INTO closing (date, sales, deposit, withdraw, expected, actual, counts)VALUES (@date, @sales, @deposit, @withdraw, @expected, @actual, @counts)", _SQL)
        cmd.Parameters.Add(New SQLiteParameter("@date", DateTime.Now))
        cmd.Parameters.Add(New SQLiteParameter("@sales", dci.TotalSales))
        cmd.Parameters.Add(New SQLiteParameter("@deposit", dci.TotalDepositAmount))
        cmd.Parameters.Add(New SQLiteParameter("@withdraw", dci.TotalWithdrawAmount))
        cmd.Parameters.Add(New SQLiteParameter("@expected", dci.ExpectedCashAmount))
        cmd.Parameters.Add(New SQLiteParameter("@actual", dci.ActualCashAmount))
        cmd.Parameters.Add(New SQLiteParameter("@counts", dci.CollectCounts))
        cmd.ExecuteNonQuery()

        SendDailyClosing(dci)

    End Sub

    ''' <summary>
    ''' Deposit log entries in the range, newest first. The type number becomes a label following
    ''' the DEPOSITLOG_ constants 1 to 7, and an unknown type gives an empty label.
    ''' </summary>
    Public Function GetDepositHistory(datefrom As DateTime, dateto As DateTime) As IList(Of DepositHistoryItem)
        Dim cmd As New SQLiteCommand("SELECT date, type, amount FROM deposits WHERE date>=@from AND date<=@to ORDER BY date DESC", _SQL)
        cmd.Parameters.Add(New SQLiteParameter("@from", datefrom))
        cmd.Parameters.Add(New SQLiteParameter("@to", dateto))
        Dim d As SQLiteDataReader = cmd.ExecuteReader
        Dim l As New List(Of DepositHistoryItem)
        While d.Read
            Dim type As Integer = ReadDBInt(d("type"))
            Dim s As String = ""
            Select Case type
                Case 1
                    s = "入金"
                Case 2
                    s = "出金"
                Case 3
                    s = "回収"
                Case 4
                    s = "エラー入金"
                Case 5
                    s = "入金（違算金調整）"
                Case 6
                    s = "出金（違算金調整）"
                Case 7
                    s = "ｵｰﾊﾞｰﾌﾛｰ"
            End Select
            l.Add(New DepositHistoryItem With {.Date = ReadDBDate(d("date")), .Type = s, .Amount = ReadDBInt(d("amount"))})
        End While
        Return l
    End Function

    Public Class DepositHistoryItem
        Public Property [Date] As DateTime
        Public Property Type As String
        Public Property Amount As Integer
    End Class

    Public Class CreditReportHistoryData
        Public Property [Date] As DateTime
        Public Property Type As String
        Public Property FullPath As String
    End Class

    'CATOP用テーブル
    Public Class CATSalesReportData
        Public ReportType As Integer
        Public PaymentType As PaymentMethod
        Public CollectStart As DateTime
        Public CollectEnd As DateTime
        Public KidTableCount As Integer
        Public CollectDatas As List(Of CATCollectData)
        Public TermNo As String
        Public MerchantName As String
        Public MerchantTel As String
        Public OutputDate As String
        Public SprwID As String
        Public JsonStr As String
    End Class

    Public Class CATCollectData
        Public Kid As Integer
        Public CardCode As String
        Public CardName As String
        Public SalesCount As Integer
        Public SalesTotal As Integer
    End Class

    ''' <summary>
    ''' Lists the files named DailyLog_ in the CatDailyLog folder. Character 9 is the one after
    ''' "DailyLog_", where "1" selects one label and anything else the other, and characters 11 to
    ''' 24 are a yyyyMMddHHmmss stamp. A missing folder or a name that does not parse ends the scan
    ''' in the empty Catch, keeping the files already added.
    ''' </summary>
    Public Function GetCreditReportHistory() As IList(Of CreditReportHistoryData)
        Dim l As List(Of CreditReportHistoryData) = New List(Of CreditReportHistoryData)

        Dim dir = Util.AppPath & "CatDailyLog"
        Try
            For Each f In IO.Directory.GetFiles(dir, "DailyLog_?_*")
                Dim filename = Path.GetFileName(f)
                Dim d As DateTime = DateTime.ParseExact(filename.Substring(11, 14), "yyyyMMddHHmmss", DateTimeFormatInfo.InvariantInfo, DateTimeStyles.None)
                Dim Type As String = If(filename.Substring(9, 1) = "1", "中間計", "締切")
                l.Add(New CreditReportHistoryData With {.Date = d, .Type = Type, .FullPath = f})
            Next
        Catch ex As Exception

        End Try
        ' The comparer returns the seconds between two stamps, whose sign sorts the list oldest
        ' first.
        l.Sort(Function(a, b) CInt((a.Date - b.Date).TotalSeconds))
        Return l
    End Function


    ''' <summary>
    ''' Nothing and DBNull both read as 0, so sums over no rows and unset columns look alike.
    ''' </summary>
    Private Shared Function ReadDBInt(v As Object) As Integer
        If v Is Nothing OrElse TypeOf v Is DBNull Then
            Return 0
        Else
            Return CType(v, Integer)
        End If
    End Function

    ''' <summary>
    ''' 文字列用
    ''' </summary>
    Private Shared Function ReadDBStr(v As Object) As String
        ' Nothing and DBNull read as Nothing; numeric columns such as seqno or roomno are turned
        ' into text by CType.
        If v Is Nothing OrElse TypeOf v Is DBNull Then
            Return Nothing
        Else
            Return CType(v, String)
        End If
    End Function

    ''' <summary>
    ''' 時間用
    ''' </summary>
    Private Shared Function ReadDBDate(v As Object) As Date
        ' Nothing and DBNull give the default Date value instead of an error.
        If v Is Nothing OrElse TypeOf v Is DBNull Then
            Return Nothing
        Else
            Return CType(v, DateTime)
        End If
    End Function

#End Region

#Region "Deposit"
    ''' <summary>
    ''' Type codes in the deposits table: GetSalesReport totals only types 1 to 4, and
    ''' GetDepositHistory labels all seven.
    ''' </summary>
    Public Const DEPOSITLOG_DEPOSIT As Integer = 1, DEPOSITLOG_WITHDRAW As Integer = 2, DEPOSITLOG_COLLECT As Integer = 3, DEPOSITLOG_ERRORDEPOSIT As Integer = 4, DEPOSITLOG_DIFFCOLLECT As Integer = 5, DEPOSITLOG_DIFFWITHDRAW As Integer = 6, DEPOSITLOG_OVERFLOW As Integer = 7

    Public Sub LogDeposit(ByVal amount As Integer)
        LogDepositImpl(DEPOSITLOG_DEPOSIT, amount)
    End Sub
    Public Sub LogWithdraw(ByVal amount As Integer)
        LogDepositImpl(DEPOSITLOG_WITHDRAW, amount)
    End Sub
    Public Sub LogCollect(ByVal amount As Integer)
        LogDepositImpl(DEPOSITLOG_COLLECT, amount)
    End Sub
    Public Sub LogErrorDeposit(ByVal amount As Integer)
        LogDepositImpl(DEPOSITLOG_ERRORDEPOSIT, amount)
    End Sub
    Public Sub LogDifferenceCollect(ByVal amount As Integer)
        LogDepositImpl(DEPOSITLOG_DIFFCOLLECT, amount)
    End Sub
    Public Sub LogDifferenceWithdraw(ByVal amount As Integer)
        LogDepositImpl(DEPOSITLOG_DIFFWITHDRAW, amount)
    End Sub
    Public Sub LogOverflow(ByVal amount As Integer)
        LogDepositImpl(DEPOSITLOG_OVERFLOW, amount)
    End Sub
    ''' <summary>
    ''' Each cash movement is one row stamped with the current time, which places it in the business
    ''' day that GetSalesReport and GetDepositHistory select by date.
    ''' </summary>
    Private Sub LogDepositImpl(ByVal type As Integer, ByVal amount As Integer)
        Dim cmd As New SQLiteCommand("INSERT INTO deposits (type, amount, date) VALUES (@type, @amount, @date)", _SQL)
        cmd.Parameters.Add(New SQLiteParameter("@type", type))
        cmd.Parameters.Add(New SQLiteParameter("@amount", amount))
        cmd.Parameters.Add(New SQLiteParameter("@date", DateTime.Now))
        cmd.ExecuteNonQuery()
    End Sub
#End Region

#Region "Test用"

    ''' <summary>
    ''' Builds a fake room for test mode: a room charge that is a random multiple of 10 up to 500,
    ''' and in about 30% of cases a random deposit that is subtracted from the billed amount and
    ''' listed as a negative item line. The room has one guest and 10000 usable points, and the
    ''' check-in time ends up as now.
    ''' </summary>
    Private Sub TestGenerateRoomInfo()
        Dim r As New RoomInfo
        r.RoomNumber = "1234"
        r.TotalRoomCharge = 10 * CInt(50 * Rnd())
        r.TotalAmount = r.TotalRoomCharge + r.TotalFoodCharge + r.TotalOtherCharge
        r.BilledAmount = r.TotalAmount
        r.Items = New OrderItem() {}
        r.TimeStayed = New TimeSpan(0, CInt(180 * Rnd()), 0)
        r.CheckIn = Date.Now.Subtract(r.TimeStayed)
        r.CheckIn = Date.Now
        r.NumberOfGuestType1 = 1
        r.DepositAmount = If(Rnd() > 0.3, 0, 10 * CInt(50 * Rnd()))
        r.BilledAmount -= r.DepositAmount
        r.PointAvailable = 10000
        r.PointUsable = 10000
        r.CanUsePoint = True
        Dim olist As New System.Collections.Generic.List(Of OrderItem)
        If r.DepositAmount > 0 Then
            olist.Add(New OrderItem() With {.Name = "預かり金", .Price = -r.DepositAmount})
        End If
        r.Items = olist.ToArray
        Dim card As New CardInfo
        card.TotalCharge = r.TotalAmount
        card.RoomNumber = r.RoomNumber
        Me.SummaryRoomInfo = r
        Me.RoomInfoList = New List(Of RoomInfo) From {r}
        Dim pr As New PaymentResult
        pr.SlipNo = 10000000
        pr.ReceiptHeaderMessages = New String() {""}
        TransactionController.GetInstance().Update()

    End Sub
#End Region


    ''' <summary>
    ''' Starts a new 24-hour business day 2 seconds from now and prepends that start to reset.log,
    ''' so the newest start is the first line Initialize reads and older lines stay below it. Read
    ''' and write failures are ignored, and the start stays set in memory.
    ''' </summary>
    Public Sub ResetSales()
        _BusinessDayFrom = Date.Now.AddSeconds(2)
        Dim s As String = String.Format("{0:yyyy/MM/dd HH:mm:ss}", _BusinessDayFrom)
        Dim lines As New List(Of String)
        Dim tmpFilePath As String = Path.Combine(_Logdir, "reset.log")
        Try
            lines.AddRange(File.ReadAllLines(tmpFilePath, System.Text.Encoding.GetEncoding(932)))
        Catch ex As Exception

        End Try
        lines.Insert(0, s)
        Try
            File.WriteAllLines(tmpFilePath, lines.ToArray, System.Text.Encoding.GetEncoding(932))
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Start of the current business day for report queries: the 24-hour reset time when that mode
    ''' is on and a reset time is known, otherwise the last daily change time.
    ''' </summary>
    Public Shared Function GetCurrentDate() As Date
        If Not My.Settings.Open24Hrs OrElse Instance._BusinessDayFrom = Nothing Then
            Return GetDateChange()
        Else
            Return Instance._BusinessDayFrom
        End If
    End Function
    ''' <summary>
    ''' Returns the latest occurrence of the configured change time. With 05:00, a call at 03:00
    ''' returns yesterday 05:00 and a call at 06:00 returns today 05:00.
    ''' </summary>
    Public Shared Function GetDateChange() As Date
        Dim n As Date = Date.Now
        Dim t As TimeSpan = TimeSpan.Parse(My.Settings.DateChangeTime)
        If n.TimeOfDay >= t Then
            Return n.Date.Add(t)
        Else
            Return n.AddDays(-1).Date.Add(t)
        End If
    End Function

    ''' <summary>
    ''' With no closing row the result is False. In 24-hour mode a closing counts if its calendar
    ''' date is today; otherwise it must be later than the start of the current business day, so
    ''' with a 05:00 change time a closing made at 04:00 belongs to the previous day.
    ''' </summary>
    Public Function IsDailyClosingFinished() As Boolean
        Dim cmd As New SQLiteCommand("SELECT MAX(date) FROM closing", _SQL)
        Dim r As Object = cmd.ExecuteScalar()
        If IsDBNull(r) Then
            Return False
        ElseIf My.Settings.Open24Hrs Then
            Return CDate(r).Date = Date.Today
        Else
            Return CDate(r) > GetCurrentDate()
        End If
    End Function

    Public Sub CheckMasterUpdate()
        _DoCheckUpdate.Set()
    End Sub
    ''' <summary>
    ''' The two arrays pair by index, each master name with its local file. A file is rewritten only
    ''' when the host copy is newer than the local write time, and the write time is then set to the
    ''' host's, so the next check finds them equal and skips the file. A missing local file reports
    ''' a very early write time, so it is always fetched.
    ''' </summary>
    Private Sub MasterUpdateSub(ByVal c As PMHostServiceClient)
        Dim masterNames As String() = {"ROOMCORS", "DISCOUNT", "CHECKIN", "CHECKIN_EX", "CIROOMS", "TANTO"}
        Dim masterFiles As String() = {".\MAS\ROOMCOURSE.LST", ".\MAS\DISCOUNT.LST", ".\MAS\CHECKIN.LST", ".\MAS\CHECKIN_EX.LST", ".\MAS\CHECKINROOMS.LST", ".\MAS\TANTO.LST"}
        For i As Integer = 0 To masterNames.Length - 1
            Dim name As String = masterNames(i)
            Dim fullpath As String = masterFiles(i)
            Dim ft As PMHost.FileTransfer = c.GetMaster(name, False)
            If ft.ResultCode = 0 AndAlso
               File.GetLastWriteTime(fullpath) < ft.LastWriteTime Then
                File.WriteAllBytes(fullpath, ft.Content)
                File.SetLastWriteTime(fullpath, ft.LastWriteTime)
            End If

        Next
    End Sub

    Public Sub CheckClerkUpdate()
        _DoCheckClerk.Set()
    End Sub
    ''' <summary>
    ''' Applies the same newer-than check as MasterUpdateSub to the TANTO master alone.
    ''' </summary>
    Private Sub ClerkUpdateSub(ByVal c As PMHostServiceClient)
        Dim chs = c.GetMaster("TANTO", False)
        If chs.ResultCode = 0 AndAlso
           File.GetLastWriteTime(".\MAS\TANTO.LST") < chs.LastWriteTime Then
            File.WriteAllBytes(".\MAS\TANTO.LST", chs.Content)
            File.SetLastWriteTime(".\MAS\TANTO.LST", chs.LastWriteTime)
        End If
    End Sub


#Region "スタンドアロンバージョン"

    ''' <summary>
    ''' Standalone form of the checkout lookup. Inside a callback passed to Util.ExeTimer with 100,
    ''' CardCode is parsed by ParseNONPLU, and a parsed price becomes a one-line RoomInfo for room
    ''' "0". A negative price is refused with code 4 unless NONPLURePayment is on, and a code that
    ''' cannot be parsed also raises code 4.
    ''' </summary>
    Private Sub SAPrepare()

        Util.ExeTimer(100, Sub()

                               Dim Code As Integer, Price As Integer
                               If ParseNONPLU(CardCode, Code, Price) Then
                                   Dim r As New RoomInfo
                                   r.RoomNumber = "0"
                                   r.TotalAmount = Price
                                   r.BilledAmount = Price
                                   r.Items = New OrderItem() {New OrderItem With {.Name = My.Settings.StandAlonePrintingFeeMassage, .Price = Price, .TaxType = 1}}
                                   r.CheckIn = Date.Now
                                   r.CheckOut = Date.Now
                                   r.NumberOfGuestType1 = 1
                                   Dim card As New CardInfo
                                   card.TotalCharge = r.TotalAmount
                                   card.RoomNumber = r.RoomNumber
                                   Me.SummaryRoomInfo = r

                                   Logger.WriteTrace("NonPLU", "InputSuccess:" & CardCode & " Code:" & Code & " Price" & Price)

                                   '返金機能の設定がOFFの場合、非PLU返金エラー
                                   If Price < 0 AndAlso Not My.Settings.NONPLURePayment Then
                                       RaiseEvent CommunicationError(Me, New CommunicationErrorEventArgs() With {.ErrorCode = 4})
                                   Else
                                       TransactionController.GetInstance().Update()
                                       RaiseEvent RoomInfoUpdated(Me, EventArgs.Empty)
                                   End If

                               Else

                                   Logger.WriteTrace("NonPLU", "InputFailure:" & CardCode)

                                   RaiseEvent CommunicationError(Me, New CommunicationErrorEventArgs() With {.ErrorCode = 4})

                               End If
                           End Sub)

    End Sub

    ''' <summary>
    ''' Reads a code and a price from the input in one of three formats chosen by NonPLUParams; on
    ''' failure both outputs are set to 0 and False is returned.
    ''' </summary>
    Private Function ParseNONPLU(input As String, ByRef code As Integer, ByRef price As Integer) As Boolean

        Const DENTALSYS_PARAMS = "DENTALSYS"

        If My.Settings.NonPLUParams = DENTALSYS_PARAMS Then 'WindowsNTパラメータ使用時の特殊処理　

            ' In VB the literal "\n" is two characters, backslash and n, not a line break, so the
            ' input is split on that pair. The part after it must be a positive integer price, and
            ' the part before it is parsed as the code.
            Dim ss = Split(input, "\n")
            If ss.Length > 1 AndAlso ss(1) <> "" AndAlso ss(0) <> "" AndAlso Integer.TryParse(ss(1), price) AndAlso CInt(ss(1)) > 0 Then
                code = Integer.Parse(ss(0))
                Return True
            End If

        ElseIf My.Settings.NonPLUParams = "ISPRICE" Then 'ISPRICEは単に金額のみ取る

            ' The whole input is the price and the code is 0; TryParse accepts negative values,
            ' which SAPrepare treats as a refund.
            code = 0
            Return Integer.TryParse(input, price)

        Else
            ' Otherwise the input is a barcode: the prefix 02 or 2 plus one digit, then the
            ' configured number of code digits, then price digits, then one final digit. Example
            ' with 4 code and 5 price digits: 211234005007 gives code 1234 and price 500. Groups 1
            ' and 2 are the named groups because the prefix group does not capture.
            Dim strcodedigit = My.Settings.NonPLUCodeDigits
            Dim strpricedigit = My.Settings.NonPLUPriceDigits
            Dim r As New Text.RegularExpressions.Regex("^(?:02|2\d)(?<code>\d{" & strcodedigit & "})(?<price>\d{" & strpricedigit & "})\d$")
            Dim m As Text.RegularExpressions.Match = r.Match(input)
            If m.Success Then
                code = Integer.Parse(m.Groups(1).Value)
                price = Integer.Parse(m.Groups(2).Value)
                Return True
            End If
        End If

        code = 0
        price = 0

        Return False

    End Function

    ''' <summary>
    ''' Standalone payment makes no host call: it takes a new slip number and empty receipt message
    ''' arrays, then runs the same Complete and PaymentAccepted sequence as the host path.
    ''' </summary>
    Private Sub SAComplete()
        Dim pr As New PaymentResult
        pr.SlipNo = GetNewSlipNo()
        pr.ReceiptAd1Messages = New String() {}
        pr.ReceiptAd2Messages = New String() {}
        pr.ReceiptAd3Messages = New String() {}
        pr.ReceiptHeaderMessages = New String() {}
        pr.ReceiptFooterMessages = New String() {}
        Me.PaymentResult = pr
        TransactionController.GetInstance().Complete()
        RaiseEvent PaymentAccepted(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Returns the number after the slip on the newest completed transaction; with no such row, or
    ''' a slip that is null or 0, numbering starts at 10000000.
    ''' </summary>
    Private Function GetNewSlipNo() As Integer
        '既存の伝票番号取得
        Dim SlipNo = ReadDBInt(New SQLiteCommand("SELECT slipno FROM transactions WHERE status=1 ORDER BY id DESC limit 1", _SQL).ExecuteScalar)
        If SlipNo = 0 Then
            Return 10000000
        Else
            Return SlipNo + 1
        End If
    End Function

    Private Sub SACancel()
    End Sub
#End Region

#Region "レシート制限時間処理"
    ''' <summary>
    ''' Results in this region are hours and minutes packed as HHMM digits, so Math.Min picks the
    ''' earlier limit; 9959 is returned when SelectBusinessType is off.
    ''' </summary>
    Public Function GetLimitTime() As Integer
        If Not My.Settings.SelectBusinessType Then
            Return 9959
        Else
            Return Math.Min(GetBookingTime(), GetRestrictionTime())    '2020.11.27　制限時間＝短い方
        End If
    End Function

    '予約処理　2018.06.27
    Public Function GetBookingTime() As Integer
        If Not My.Settings.SelectBusinessType Then
            Return 9959
        Else
            ' The room's status is looked up by the check-in room number. For a booked room the
            ' time left is the booking time minus now minus the BookingLeaveMargin setting, read
            ' as HHMM; it is floored at zero and the hours are capped at 99. Example: a booking 3
            ' h 20 min away with margin "0030" leaves 2 h 50 min, returned as 250.
            Dim stat As RoomStat = RoomList.FirstOrDefault(Function(s) s.Number = CInt(CheckinInfo.RoomNumber))
            Dim nowdate = Date.Now
            If stat.Booking Then
                Dim span As New TimeSpan(CInt(My.Settings.BookingLeaveMargin.Substring(0, 2)), CInt(My.Settings.BookingLeaveMargin.Substring(2, 2)), 0)
                Dim t As TimeSpan = stat.BookingTime - Date.Now - span
                If t < TimeSpan.Zero Then t = TimeSpan.Zero
                Return CInt(String.Format("{0:00}{1:00}", Math.Min(99, Math.Floor(t.TotalHours)), t.Minutes))
            Else
                Return 9959
            End If
        End If
    End Function

    ''' <summary>
    ''' With a check-in limit, returns the time left plus one minute, packed as HHMM; t.Hours leaves
    ''' out whole days. Example: a limit 45 minutes away gives 0046, returned as 46.
    ''' </summary>
    Public Function GetRestrictionTime() As Integer
        If CheckinInfo.Limit Then
            Dim t As TimeSpan = CheckinInfo.LimitTime - Date.Now + New TimeSpan(0, 1, 0)
            If t < TimeSpan.Zero Then t = TimeSpan.Zero
            Return CInt(String.Format("{0:00}{1:00}", t.Hours, t.Minutes))
        Else
            Return 9959
        End If
    End Function
    ''' <summary>
    ''' Without a business date it returns the clock time as HHMM and sets each check-in stop time
    ''' equal to its restriction start. Otherwise it returns the time elapsed since the business
    ''' date, adding 2400 per full day, so 1 day 3 h 5 min gives 305 + 2400 = 2705.
    ''' </summary>
    Public Function GetBusinessTime() As Integer
        If _BusinessDate = Nothing Then
            Dim d As DateTime = DateTime.Now
            CheckinConfig.TimeRestrictionCheckinStop1 = CheckinConfig.TimeRestrictionStart1
            CheckinConfig.TimeRestrictionCheckinStop2 = CheckinConfig.TimeRestrictionStart2
            Return CInt(String.Format("{0:00}{1:00}", d.Hour, d.Minute))
        Else
            Dim t As TimeSpan = DateTime.Now - _BusinessDate
            Return CInt(String.Format("{0:00}{1:00}", t.Hours, t.Minutes)) + 2400 * t.Days
        End If
    End Function
#End Region

#Region "バージョンチェック処理"
    ''' <summary>
    ''' The flag is cleared first, so it is true only after a successful check. A non-zero result is
    ''' reported through CommunicationError with that code and returned, so the worker can end its
    ''' pass.
    ''' </summary>
    Private Function VersionCheck(ByVal c As PMHostServiceClient) As Integer
        VersionChecked = False
        Dim r As Integer = Util.VersionCheck(c, False)

        If r = 0 Then
            VersionChecked = True
        Else
            RaiseEvent CommunicationError(Me, New CommunicationErrorEventArgs() With {.ErrorCode = r})
        End If
        Return r

    End Function
#End Region

    ''' <summary>
    ''' Uses .\log\ for reset.log when that folder exists or can be created; otherwise _Logdir keeps
    ''' the working directory.
    ''' </summary>
    Private Sub CheckLogDir()
        Dim tmpDir As String = ".\log\"
        If Not IO.Directory.Exists(tmpDir) Then
            Try
                IO.Directory.CreateDirectory(tmpDir)
            Catch ex As Exception
            End Try
        End If
        If IO.Directory.Exists(tmpDir) Then
            _Logdir = tmpDir
        End If
    End Sub

#Region "繰越処理"
    ''' <summary>
    ''' Carry-over rows are keyed by calendar date at midnight, so this checks whether today's
    ''' amount has been saved.
    ''' </summary>
    Public Function CarryOverExist() As Boolean

        Dim cmd As New SQLiteCommand("SELECT * FROM carryover WHERE date = @date ", _SQL)
        cmd.Parameters.Add(New SQLiteParameter("@date", DateTime.Now.Date))

        Dim d As SQLiteDataReader = cmd.ExecuteReader
        While d.Read
            Return True

        End While
        Return False
    End Function

    ''' <summary>
    ''' Returns today's saved amount; Nothing converts to 0 for an Integer, so a missing row and a
    ''' zero amount give the same result.
    ''' </summary>
    Public Function GetCarryOverToDay() As Integer

        Dim cmd As New SQLiteCommand("SELECT * FROM carryover WHERE date = @date ", _SQL)
        cmd.Parameters.Add(New SQLiteParameter("@date", DateTime.Now.Date))

        Dim d As SQLiteDataReader = cmd.ExecuteReader
        While d.Read
            Return ReadDBInt(d("amount"))

        End While
        Return Nothing
    End Function
    ''' <summary>
    ''' Upsert for today's date: the existing row is updated or a new one inserted, so each day
    ''' keeps one carry-over amount.
    ''' </summary>
    Public Sub SaveCarryover(ByVal amount As Integer)

        Logger.WriteTrace("DATAMAN", "SaveCarryover Amount={0}", amount)

        If CarryOverExist() Then
            Dim cmd As New SQLiteCommand("UPDATE carryover SET amount = @amount WHERE date = @date", _SQL)
            cmd.Parameters.Add(New SQLiteParameter("@date", DateTime.Now.Date))
            cmd.Parameters.Add(New SQLiteParameter("@amount", amount))
            cmd.ExecuteNonQuery()
        Else
            Dim cmd As New SQLiteCommand("INSERT INTO carryover (date, amount)VALUES (@date, @amount)", _SQL)
            cmd.Parameters.Add(New SQLiteParameter("@date", DateTime.Now.Date))
            cmd.Parameters.Add(New SQLiteParameter("@amount", amount))
            cmd.ExecuteNonQuery()
        End If

    End Sub


    ''' <summary>
    ''' Opening cash for the sales report. In 24-hour mode it is the most recently dated amount;
    ''' otherwise it is the amount on the latest date before the current daily change time. In the
    ''' MAX(date) query SQLite takes the bare amount column from the row holding the maximum, and
    ''' with no rows it returns one row of NULLs, which reads as 0.
    ''' </summary>
    Public Function GetCarryover() As Integer
        If My.Settings.Open24Hrs Then
            '24時間営業
            Dim cmd As New SQLiteCommand("SELECT * FROM carryover ORDER BY date DESC LIMIT 1", _SQL)
            Dim d As SQLiteDataReader = cmd.ExecuteReader
            While d.Read
                Dim Amount As Integer = ReadDBInt(d("amount"))
                d.Close()
                Return Amount
            End While
            d.Close()
            Return 0
        Else
            '夜オペ
            Dim cmd As New SQLiteCommand("SELECT MAX(date),amount FROM carryover WHERE date < @date", _SQL)
            cmd.Parameters.Add(New SQLiteParameter("@date", GetDateChange))
            Dim d As SQLiteDataReader = cmd.ExecuteReader
            While d.Read
                Dim Amount As Integer = ReadDBInt(d("amount"))
                d.Close()
                Return Amount
            End While
            d.Close()
            Return 0

        End If
    End Function

#End Region

#Region "レシート論理削除"

#Region "取引履歴"
    ''' <summary>
    ''' Runs SELECT * FROM transactions followed by the caller's clause text. An empty clause
    ''' returns Nothing rather than an empty list, and on an error the exception is logged and the
    ''' rows read so far are returned.
    ''' </summary>
    Public Shared Function GetTransactions(ByVal where As String) As List(Of TransactionData)
        Logger.WriteTrace("SELNOTIA", "GetTransactions Where={0}", where)
        If String.IsNullOrWhiteSpace(where) Then
            Return Nothing
        End If
        Dim l As New List(Of TransactionData)
        Dim cmd As New SQLiteCommand("SELECT * FROM transactions " & where, _SQL)
        Try
            Dim d As SQLiteDataReader = cmd.ExecuteReader
            While d.Read
                Dim v As New TransactionData
                v.ID = ReadDBInt(d("id"))
                v.StartTime = ReadDBDate(d("startdate"))
                v.Timestamp = ReadDBDate(d("enddate"))
                v.SlipNo = ReadDBInt(d("slipno"))
                v.TotalAmount = ReadDBInt(d("totalamount"))
                v.BilledAmount = ReadDBInt(d("billedamount"))
                v.InsertedCash = ReadDBInt(d("receivedamount"))
                v.ChangedCash = ReadDBInt(d("changedamount"))
                v.PaymentMethod = CType(ReadDBInt(d("paymenttype")), PaymentMethod)
                v.Result = CType(ReadDBInt(d("status")), TransactionResult)
                l.Add(v)
            End While
        Catch ex As Exception
            Logger.WriteTrace("SELNOTIA", "GetTransactions Error={0}", ex.ToString)
        End Try

        Return l

    End Function

    ''' <summary>
    ''' Same pattern for the credit table; seqno, termno, slipno and authno are read as text even
    ''' though those columns are declared INT.
    ''' </summary>
    Public Shared Function GetCreditTransactions(ByVal where As String) As List(Of CreditTransactionData)
        Logger.WriteTrace("SELNOTIA", "GetCreditTransactions Where={0}", where)
        If String.IsNullOrWhiteSpace(where) Then
            Return Nothing
        End If
        Dim l As New List(Of CreditTransactionData)
        Dim cmd As New SQLiteCommand("SELECT * FROM credit " & where, _SQL)
        Try
            Dim d As SQLiteDataReader = cmd.ExecuteReader
            While d.Read
                Dim v As New CreditTransactionData
                v.SequenceNo = ReadDBStr(d("seqno"))
                v.TrnDate = ReadDBDate(d("date"))
                v.TerminalNo = ReadDBStr(d("termno"))
                v.TransactionType = ReadDBStr(d("type"))
                v.SlipNo = ReadDBStr(d("slipno"))
                v.ChargeAmount = ReadDBInt(d("chargeamount"))
                v.CompanyName = ReadDBStr(d("companyname"))
                v.MemberCode = ReadDBStr(d("membercode"))
                v.AuthNo = ReadDBStr(d("authno"))
                v.KID = ReadDBStr(d("KID"))
                v.TransactionNo = ReadDBStr(d("trannumber"))
                v.AccountNumber = ReadDBStr(d("accountnumber"))
                l.Add(v)
            End While
        Catch ex As Exception
            Logger.WriteTrace("SELNOTIA", "GetCreditTransactions Error={0}", ex.ToString)
        End Try

        Return l

    End Function

    ''' <summary>
    ''' 前回決済取引情報を取得 再印字用
    ''' </summary>
    Public Shared Function GetRecentCreditTransactions(ByVal p As PaymentMethod, tid As String) As CreditTransactionData
        ' Used for reprinting: finds the newest completed transaction paid by method p, then the
        ' credit row saved under that id for terminal tid, doubling quotes in tid for the SQL
        ' literal. The result is Nothing unless exactly one of each is found.
        Logger.WriteTrace("SELNOTIA", "GetCreditTransactions PaymentMethod={0}", p)

        Dim ct As CreditTransactionData = Nothing

        '前回取引伝票取得
        Dim transactions As List(Of TransactionData) = GetTransactions(String.Format("WHERE status={0} AND paymenttype={1} ORDER BY id DESC LIMIT 1", CInt(TransactionResult.Completed), CInt(p)))
        If (transactions.Count = 1) Then
            Logger.WriteTrace("SELNOTIA", "GetCreditTransactions TargetID={0}", transactions(0).ID)
            Dim creditTransactions As List(Of CreditTransactionData) = GetCreditTransactions(String.Format("WHERE tranid={0} AND termno='{1}'", transactions(0).ID, If(tid, "").Replace("'", "''")))
            If (creditTransactions.Count = 1) Then
                ct = creditTransactions(0)
            End If
        End If

        Return ct

    End Function


#End Region

#Region "レシート印字データ"
    ''' <summary>
    ''' Returns all stored receipt texts for one transaction, oldest first; on an error it is logged
    ''' and the texts read so far are returned.
    ''' </summary>
    Public Shared Function GetReceiptData(ByVal tranid As Integer) As List(Of String)
        Dim R As New List(Of String)
        Dim where As String
        where = String.Format("WHERE tranid={0} ORDER BY date ASC", tranid)

        Dim cmd As New SQLiteCommand("SELECT data, date FROM receipt " & where, _SQL)
        Try
            Dim d As SQLiteDataReader = cmd.ExecuteReader
            While d.Read
                Dim v As String = ""
                v = ReadDBStr(d("data"))
                R.Add(v)
            End While
        Catch ex As Exception
            Logger.WriteTrace("SELNOTIA", "GetTransactions Error={0}", ex.ToString)
        End Try

        Return R

    End Function
#End Region

#End Region


    Private Shared Sub AddColumn(ByVal table As String, ByVal column As String, ByVal type As String, Optional ByVal dflt As String = Nothing)

        Try
            Dim d As SQLiteDataReader = New SQLiteCommand("PRAGMA TABLE_INFO ('" & table & "')", _SQL).ExecuteReader
            While d.Read
                If CStr(d("name")) = column Then
                    Return
                End If
            End While
            Dim SQL As String = "ALTER TABLE " & table & " ADD COLUMN " & column & " " & type
            If dflt IsNot Nothing Then
                SQL &= " DEFAULT " & dflt
            End If
            Call New SQLiteCommand(SQL, _SQL).ExecuteNonQuery()
            Logger.WriteTrace("DATAMAN", "ALTER TABLE Success Table={0},Column={1}", table, column)
        Catch ex As Exception
            Logger.WriteTrace("DATAMAN", "AddColumnError:{0}", ex.ToString)
        End Try

    End Sub


End Class
