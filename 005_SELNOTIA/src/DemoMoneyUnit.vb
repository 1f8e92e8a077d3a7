''' <summary>
''' Emulates a cash unit with no hardware behind it, so the deposit flow can run in a demo.
''' AllowDeposit opens a deposit session and zeroes the tracked amounts. Test injects an amount, and
''' TimerUpdate polls GetDepositAmount and raises DepositAmountChanged whenever that amount moves.
''' FinishDeposit, RepayDeposit or DisallowDeposit end the session. Every operation completes
''' synchronously, and withdrawals and inputs change no state.
''' </summary>
Public Class DemoMoneyUnit
  Inherits MoneyUnit

  'Data Input Operation)
  Const DIO_RESET = 75     'Clear Counters
  Const DIO_COLLECT = 28   'Collect to stacker
  Const DIO_HOLDINGMODE As Integer = 51   ' Holding Bill(Coin) Mode
  Const DIO_STOREDCOUNT As Integer = 87   ' Put the numbers of stored bills and coins into the counters

  Const CHAN_DEPOSIT_CHANGE = 1
  Const CHAN_DEPOSIT_NOCHANGE = 2
  Const CHAN_DEPOSIT_REPAY = 3

  ''' <summary>
  ''' True between AllowDeposit and the next Finish, Repay or Disallow call; TimerUpdate reports
  ''' amounts only while it is set.
  ''' </summary>
  Private _OnDeposit As Boolean
  ''' <summary>
  ''' Last amount TimerUpdate reported, so the change event fires once per new amount rather than on
  ''' every tick.
  ''' </summary>
  Private _PrevAmount As Integer

  'Inserts = Escrow = Deposit    Recycle = Float = Exchange
  Private _IsTest As Boolean
  ''' <summary>
  ''' Amount injected by Test and returned by GetDepositAmount; Allow, Finish and Repay reset it to
  ''' 0, while Disallow leaves it.
  ''' </summary>
  Private _TestAmount As Integer

  Public Sub New()
    _Status = ""
  End Sub

  Const LOGNAME As String = "DemoMoneyUnit"

  Private _Status As String

  Public Overrides Sub InitLibrary()
  End Sub

  Public Overrides Sub TerminateLibrary()
  End Sub

  Public Overrides Sub InitMachine()
    ' The blank status written here makes GetStatus report no condition to any handler of the
    ' completion event.
    CheckStatus()
    RaiseInitializeCompleted(Me, EventArgs.Empty)
  End Sub

  Public Overrides Sub AllowDeposit(callback As CallbackDelegate)
    _OnDeposit = True
    _PrevAmount = 0
    _IsTest = False
    _TestAmount = 0
    ' State is reset before the callback, so TimerUpdate stays silent until Test supplies a
    ' nonzero amount.
    If callback IsNot Nothing Then callback()
  End Sub

  Public Overrides Sub DisallowDeposit(callback As CallbackDelegate)
    ' The callback still sees an open session, and the amounts are kept, unlike Finish and Repay.
    If callback IsNot Nothing Then callback()
    _OnDeposit = False
  End Sub

  ''' <summary>
  ''' The change argument is not used; the session ends and every tracked amount returns to 0.
  ''' </summary>
  Public Overrides Sub FinishDeposit(change As Integer, callback As CallbackDelegate)
    CheckStatus()
    If callback IsNot Nothing Then callback()
    _OnDeposit = False
    _PrevAmount = 0
    _IsTest = False
    _TestAmount = 0
  End Sub

  Public Overrides Sub RepayDeposit(callback As CallbackDelegate)
    CheckStatus()
    If callback IsNot Nothing Then callback()
    _OnDeposit = False
    _PrevAmount = 0
    _IsTest = False
    _TestAmount = 0
  End Sub

  Public Overrides Sub Withdrawal(cnt1 As Integer, cnt5 As Integer, cnt10 As Integer, cnt50 As Integer, cnt100 As Integer, cnt500 As Integer, cnt1000 As Integer, cnt2000 As Integer, cnt5000 As Integer, cnt10000 As Integer, callback As CallbackDelegate)
    'Emulate
    If callback IsNot Nothing Then callback()
  End Sub

  Private Sub CheckStatus()
    Dim c As String = (" ").PadRight(100)
    _Status = c
  End Sub

  Friend Overrides Sub Test(amount As Integer)
    _IsTest = True
    _TestAmount = amount
  End Sub

  Public Overrides Sub Collect(cnt1 As Integer, cnt5 As Integer, cnt10 As Integer, cnt50 As Integer, cnt100 As Integer, cnt500 As Integer, cnt1000 As Integer, cnt2000 As Integer, cnt5000 As Integer, cnt10000 As Integer)
    ' Echoes the requested counts back as the completion event, as if every piece had been
    ' collected.
    RaiseCollectCompleted(Me, New MoneyEventArgs(cnt1, cnt5, cnt10, cnt50, cnt100, cnt500, cnt1000, cnt2000, cnt5000, cnt10000))
  End Sub

  Public Overrides Function GetControl() As Control
    Return Nothing
  End Function

  Public Overrides Function GetDepositAmount() As Integer
    Return _TestAmount
  End Function

  Public Overrides Function GetCounts() As String
    Return Nothing
  End Function

  Public Overrides Function GetDepositCounts() As String
    Return Nothing
  End Function

  Public Overrides Sub DepositInput(cnt1 As Integer, cnt5 As Integer, cnt10 As Integer, cnt50 As Integer, cnt100 As Integer, cnt500 As Integer, cnt1000 As Integer, cnt2000 As Integer, cnt5000 As Integer, cnt10000 As Integer)

  End Sub

  Public Overrides Sub WithdrawInput(cnt1 As Integer, cnt5 As Integer, cnt10 As Integer, cnt50 As Integer, cnt100 As Integer, cnt500 As Integer, cnt1000 As Integer, cnt2000 As Integer, cnt5000 As Integer, cnt10000 As Integer)

  End Sub

  Public Overrides Sub TimerUpdate()
    ' Example: after AllowDeposit and Test(500), the first tick sees 500 against 0, logs it,
    ' raises the event and stores 500; later ticks stay silent until Test sets another amount.
    If _OnDeposit Then
      Dim depositAmount As Integer = GetDepositAmount()
      If depositAmount <> _PrevAmount Then
        Logger.WriteTrace(LOGNAME, "DepositAmount={0}", depositAmount)

        'if Escrow In ...
        Dim e As New MoneyEventArgs With {.Amount = depositAmount}
        RaiseDepositAmountChanged(Me, e)

        _PrevAmount = depositAmount
      End If
    End If
  End Sub

  Public Overrides ReadOnly Property CollectMoneyCaps As String
    Get
      Return "1,5,10,50,100,500,1000,2000,5000,10000"
    End Get
  End Property

  Public Overrides ReadOnly Property AcceptMoneyCaps As String
    Get
      Return "1,5,10,50,100,500,1000,2000,5000,10000"
    End Get
  End Property

  Public Overrides ReadOnly Property SupportsReadCounts As Boolean
    Get
      Return True
    End Get
  End Property

  ''' <summary>
  ''' Reads _Status as "1" for full, "2" for not full, or else a ten-entry comma list where "3" and
  ''' "4" mark near-empty and empty for denominations whose warning setting is on. The blank or
  ''' empty values this class stores give an empty result.
  ''' </summary>
  Public Overrides Function GetStatus() As String
    Dim status As String
    If _Status.Contains("1") Then  ' Full
      status = "FULL"
    ElseIf _Status.Contains("2") Then ' NotFull
      status = "NFUL"
    Else
      'warn replace
      Dim s() As String = _Status.Split(","c)
      Dim w() As Integer = {
          My.Settings.MoneyWarnNearEmpty10000Threshold,
          My.Settings.MoneyWarnNearEmpty5000Threshold,
          My.Settings.MoneyWarnNearEmpty2000Threshold,
          My.Settings.MoneyWarnNearEmpty1000Threshold,
          My.Settings.MoneyWarnNearEmpty500Threshold,
          My.Settings.MoneyWarnNearEmpty100Threshold,
          My.Settings.MoneyWarnNearEmpty50Threshold,
          My.Settings.MoneyWarnNearEmpty10Threshold
        }
      If s.Length = 10 Then
        For i As Integer = 0 To 9
          If w(i) Then
            If s(i) = "3" Then
              Return "NEMP"
            ElseIf s(i) = "4" Then
              Return "EMPT"
            End If
          End If
        Next
      End If
      status = ""
    End If
    Return status

  End Function

  Public Overrides ReadOnly Property ChangeExist As Boolean
    Get
      Return False
    End Get
  End Property

End Class
