''' <summary>
''' 制御コードごとの処理を担う状態クラスの基底クラス
''' </summary>
Public MustInherit Class StateBase
    ''' <summary>
    ''' Holds one instance per control state, shared by all states; TransitState only finds states
    ''' added with RegisterState.
    ''' </summary>
    Private Shared StateDic As New Dictionary(Of ControlState, StateBase)

    ''' <summary>
    ''' Devices and managers shared by every state through these static fields.
    ''' </summary>
    Public Shared ICReader As ICReader
    Public Shared Printer As ReceiptPrinter
    Public Shared MoneyUnit As MoneyUnit
    Public Shared CAT As CatDevice
    Public Shared Mobile As CatDevice
    Public Shared Dataman As DataManager
    Public Shared WinCon As WindowController
    Public Shared Tran As TransactionController

    Private _StateCode As ControlState

    Public ReadOnly Property StateCode() As ControlState
        Get
            Return Me._StateCode
        End Get
    End Property


    Protected Sub New(ByVal state As ControlState)
        _StateCode = state
    End Sub

    Public MustOverride Sub EnterState(ByVal stateobj As Object)
    Public MustOverride Sub LeaveState()

    ''' <summary>
    ''' An unregistered target is only logged and the current state stays; otherwise the registered
    ''' instance and stateobj are passed to the TransactionController.
    ''' </summary>
    Public Shared Sub TransitState(ByVal tostate As ControlState, Optional ByVal stateobj As Object = Nothing)
        If StateDic.ContainsKey(tostate) Then
            Dim state As StateBase = StateDic.Item(tostate)
            TransactionController.GetInstance.SetCurrentState(state, stateobj)
        Else
            Logger.Write("", "未登録の状態への遷移:{0}", tostate)
        End If
    End Sub

    Public Shared Sub RegisterState(ByVal state As StateBase)
        Logger.WriteTrace("DEBUG", "State registered: " & state.GetType.Name)
        ' Registering a second state with the same code replaces the first.
        StateDic(state.StateCode) = state
    End Sub

    ''' <summary>
    ''' Does nothing by default; a state such as InquiringError overrides it to act on elapsed time.
    ''' </summary>
    Public Overridable Sub TimerTick(ByVal elapsed As TimeSpan)
    End Sub
End Class
