' Runs the transaction flow as a singleton state machine. The constructor finds every concrete
' StateBase subclass in the running assembly by reflection, then creates and registers each one,
' and keeps six of them for the public Start methods. SetCurrentState leaves the old state and
' enters the new one through the window controller. It also stamps the entry time that a 333 ms
' DispatcherTimer turns into elapsed time for the current state. Begin, Update, Abort and Complete
' edit the payment record held by DataManager and save it after each change.
Imports System.Windows.Threading
Public Class TransactionController
    Private WithEvents Dataman As DataManager
    Private WithEvents MoneyUnit As MoneyUnit
    Private Shared Instance As TransactionController
    ''' <summary>
    ''' Each call replaces the earlier instance. GetInstance returns Nothing until Initialize has
    ''' run.
    ''' </summary>
    Shared Sub Initialize()
        Instance = New TransactionController
    End Sub
    Shared Function GetInstance() As TransactionController
        Return Instance
    End Function
#Disable Warning IDE0052 ' 移除未讀取的私用成員
    Dim _CurrentState As StateBase
#Enable Warning IDE0052 ' 移除未讀取的私用成員
    Public Sub New()
        Try
            MoneyUnit = DeviceManager.GetMoneyUnit
            Dataman = DataManager.GetInstance
            _WinCon = WindowController.GetInstance()

            Dim basetype As Type = GetType(StateBase)
            ' Any non-abstract class deriving from StateBase qualifies, so a new state is picked
            ' up just by defining it. A state whose constructor throws is logged and skipped, and
            ' its field stays Nothing.
            Dim state = From t In System.Reflection.Assembly.GetExecutingAssembly.GetTypes Where t.IsClass AndAlso Not t.IsAbstract AndAlso t.IsSubclassOf(basetype)
            For Each st In state
                Try
                    Dim theState As StateBase = Activator.CreateInstance(st)
#Disable Warning IDE0020 ' 簡化物件起始設定
                    ' The type match is exact, so a subclass of one of these states is registered
                    ' but not kept in a field.
                    If st Is GetType(InquiringState) Then
                        _Inq = theState
                    ElseIf st Is GetType(CheckinTopState) Then
                        _CheckIn = theState
                    ElseIf st Is GetType(JoinRoomTopState) Then
                        _JoinRoom = theState
                    ElseIf st Is GetType(LeaveRoomTopState) Then
                        _LeaveRoom = theState
                    ElseIf st Is GetType(ExchangeStartingState) Then
                        _Exchange = theState
                    ElseIf st Is GetType(InitialState) Then
                        _Init = theState
                    End If
#Enable Warning IDE0020 ' 簡化物件起始設定
                    StateBase.RegisterState(theState)
                Catch ex As Exception
                    Logger.WriteTrace("DEBUG", ex.ToString)
                End Try
            Next
            ' The timer starts ticking before any state is entered; the Nothing check in the tick
            ' handler covers that gap.
            _Timer = New DispatcherTimer
            _Timer.Interval = New TimeSpan(0, 0, 0, 0, 333)
            _Timer.Start()
        Catch ex As Exception
            Logger.WriteTrace("DEBUG", ex.ToString)
        End Try
    End Sub
    Private _StateEntered As Date
    Private WithEvents _Timer As DispatcherTimer

    Private _WinCon As WindowController
    Private _Inq As StateBase
    Private _CheckIn As StateBase
    Private _JoinRoom As StateBase
    Private _LeaveRoom As StateBase
    Private _Abort As StateBase
    Private _Exchange As StateBase
    Private _Init As StateBase
    ''' <summary>
    ''' 入口，帶入信用卡號
    ''' </summary>
    Public Sub Start(card As String)
        SetCurrentState(_Inq, card)
    End Sub
    Public Sub SetCurrentState(newstate As StateBase, stateobj As Object)
        Try
            ' There is no previous state on the first call, so only EnterState runs. A Nothing
            ' newstate fails at StateCode and is only logged.
            If _CurrentState IsNot Nothing Then
                _WinCon.Invoke(Sub()
                                   _CurrentState.LeaveState()
                               End Sub)
                Logger.WriteTrace("STATE", "{0} -> {1}", _CurrentState.StateCode, newstate.StateCode)
            End If
#Disable Warning IDE0059 ' 不必要的值指派
            '自動刪掉, 以免麻煩, 要拿舊值, 請自行另存
            _CurrentState = newstate
#Enable Warning IDE0059 ' 不必要的值指派
            ' The entry time is reset before EnterState, so the timer's elapsed time counts from
            ' this transition.
            _StateEntered = Date.Now
            _WinCon.Invoke(Sub()
                               newstate.EnterState(stateobj)
                           End Sub)
        Catch ex As Exception
            Logger.WriteTrace("DEBUG", "[1]" & ex.ToString)
        End Try

    End Sub

    Private Sub _Timer_Tick(sender As Object, e As EventArgs) Handles _Timer.Tick
        If _CurrentState IsNot Nothing Then
            _WinCon.Invoke(Sub()
                               Try
                                   ' Passes the time since the last transition, so a state entered
                                   ' 2 s ago receives about 00:00:02. Exceptions from a state's
                                   ' tick are swallowed so later ticks still run.
                                   _CurrentState.TimerTick(Date.Now - _StateEntered)
                               Catch ex As Exception
                               End Try
                           End Sub)
        End If
    End Sub

    ''' <summary>
    ''' (櫃台)定房開始,一顆星
    ''' </summary>
    Public Sub StartCheckin()
        ' The manager is reset before check-in so no data from an earlier flow carries over.
        Dataman.Init()
        SetCurrentState(_CheckIn, Nothing)
    End Sub
    ''' <summary>
    ''' (插卡) 住客加入房間
    ''' </summary>
    Public Sub StartJoinRoom()
        SetCurrentState(_JoinRoom, Nothing)
    End Sub
    ''' <summary>
    ''' 離房/退房
    ''' </summary>
    Public Sub StartLeaveRoom()
        SetCurrentState(_LeaveRoom, Nothing)
    End Sub
    ''' <summary>
    '''  兌幣
    ''' </summary>
    Public Sub StartMoneyExchage()
        SetCurrentState(_Exchange, Nothing)
    End Sub

    ''' <summary>
    ''' 開始付款流程
    ''' </summary>
    Public Sub [Begin]()
        Dataman.BeginTransaction()
        Dataman.SaveTransaction()
    End Sub

    ''' <summary>
    ''' 中止付款流程
    ''' </summary>
    Public Sub Abort()
        ' Aborting without an open record does nothing. Otherwise the record is saved as cancelled
        ' and cleared, so a later Update opens a new one through Begin.
        If Dataman.TransactionData IsNot Nothing Then
            Dataman.TransactionData.Result = TransactionResult.Cancelled
            Dataman.SaveTransaction()
            Dataman.TransactionData = Nothing
        End If
    End Sub
    ''' <summary>
    ''' 更新付款流程
    ''' </summary>
    Public Sub Update()
        If Dataman.TransactionData Is Nothing Then
            [Begin]()
        End If
        ' Throws if the room number is not numeric, and the record is then left unsaved.
        Dataman.TransactionData.RoomNo = CInt(Dataman.SummaryRoomInfo.RoomNumber)
        Dataman.TransactionData.BilledAmount = Dataman.SummaryRoomInfo.BilledAmount
        Dataman.SaveTransaction()
    End Sub
    ''' <summary>
    ''' 完成付款流程
    ''' </summary>
    Public Sub Complete()
        With Dataman.TransactionData

            .SlipNo = Dataman.PaymentResult.SlipNo
            .Timestamp = Dataman.SummaryRoomInfo.CheckOut
            .PaymentResult = Dataman.PaymentResult
            Dim SNList = Dataman.PaymentResult.SlipNoList
            If SNList <> "" Then
                ' Reads comma-separated key=value pairs. Keys are parsed and rewritten as
                ' integers, so "01=5,2=7" gives "1"→5 and "2"→7. A malformed pair, or keys that
                ' repeat after this rewriting, throw.
                .SlipNoPairs = SNList.Split(","c).Select(Function(s) s.Split("="c)).ToDictionary(Function(a) Integer.Parse(a(0)).ToString, Function(a) Integer.Parse(a(1)))
            End If
            Dataman.TransactionData.Result = TransactionResult.Completed
            Dataman.SaveTransaction()
        End With
    End Sub
    Public ReadOnly Property CurrentState As StateBase
        Get
            Return _CurrentState
        End Get
    End Property
    Public Function StateIsInitOrNothing() As Boolean
        ' True before the first transition as well as while the initial state is current.
        Return (Me.CurrentState Is _Init) OrElse Me.CurrentState Is Nothing
    End Function
End Class
