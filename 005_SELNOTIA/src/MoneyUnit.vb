''' <summary>
''' Defines the abstract base for a cash-handling unit. Derived classes implement the device
''' operations (deposit, withdrawal, collection, count and status reads) and report results through
''' the events, which they raise by calling the protected Raise helpers. The base supplies default
''' behaviour for optional features and the stock-level checks. Counts travel as strings of
''' "denomination:count" pairs separated by commas or semicolons. GetEnd, GetNearEnd, GetNearFull
''' and GetFull compare such a string with thresholds from My.Settings, and the Is checks,
''' HasReachedStopLine, GetMoneyStatus and the near-end message build on them. Passing one string to
''' several checks lets them all share a single GetCounts reading.
''' </summary>
Public MustInherit Class MoneyUnit
    Public Event ProximitySensorStatus(ByVal sender As Object, ByVal e As SensorStatusEventArgs)
    Public Event DoorOpenSensorStatus(ByVal sender As Object, ByVal e As SensorStatusEventArgs)
    Public Event RepayLeverStatus(ByVal sender As Object, ByVal e As SensorStatusEventArgs)
    Public Event InitializeCompleted(ByVal sender As Object, ByVal e As EventArgs)
    Public Event DepositAmountChanged(ByVal sender As Object, ByVal e As MoneyEventArgs)
    Public Event OnError(ByVal sender As Object, ByVal e As ErrorEventArgs)
    Public Event ChangeCompleted(ByVal sender As Object, ByVal e As EventArgs)
    Public Event CollectCompleted(ByVal sender As Object, ByVal e As MoneyEventArgs)
    Public Event MoneyRemoved(ByVal sender As Object, ByVal e As EventArgs)
    Public Event KeylockStatus(ByVal sender As Object, ByVal e As KeylockStatusEventArgs)
    Public Event InsertCash(ByVal sender As Object, ByVal e As InsertEventArgs)
    Public Event ResetComplete(ByVal sender As Object, ByVal e As ResetCompleteEventArgs)

    Public Delegate Sub CallbackDelegate()

    ''' <summary>
    ''' RaiseOnError sets this to True. Nothing in this class sets it back to False, so the code
    ''' that performs the reset has to clear it.
    ''' </summary>
    Public ResetRequired As Boolean
    Private _SupportsReadCassetteCounts As Boolean = False
    ''' <summary>
    ''' The interval is 1000 ms, so the timer ticks once a second while it runs. BuzzerOn starts it
    ''' and BuzzerOff stops it, and New attaches Timer_Elapsed to its Elapsed event.
    ''' </summary>
    Private Timer As New System.Timers.Timer(1000)
    ''' <summary>
    ''' This class never assigns these private flags after they are initialised. The matching
    ''' Overridable properties therefore report the initial values unless a derived class overrides
    ''' them.
    ''' </summary>
    Private _HasError As Boolean
    Private _IsResidual As Boolean
    Private _IsInletResidual As Boolean
    Private _IsDepositing As Boolean
    Private _IsCollectingBill As Boolean
    Private _IsCollectingCoin As Boolean
    Private _IsUnitOpenCoin As Boolean
    Private _IsUnitOpenBill As Boolean
    Private _IsDepositMachine As Boolean = False
    Private _CleaningRequired As Boolean = False
    ''' <summary>
    ''' This is the area name returned by CleaningAreaName unless a derived class overrides that
    ''' property.
    ''' </summary>
    Private _CleaningAreaName As String = "金銭ユニット"
    Private _RejectedBillExists As Boolean = False
    Public InitFailure As Boolean = False
    ''' <summary>
    ''' This stays Nothing until other code assigns a CollectAlarmCode, so readers must check for
    ''' Nothing before calling IsAlarm.
    ''' </summary>
    Public CollectAlarm As CollectAlarmCode = Nothing
    Private _CapSeisa As Boolean

    Public MustOverride ReadOnly Property CollectMoneyCaps As String
    Public MustOverride ReadOnly Property AcceptMoneyCaps As String
    Public MustOverride ReadOnly Property SupportsReadCounts As Boolean
    Public MustOverride Function GetControl() As System.Windows.Forms.Control
    Public MustOverride Sub InitLibrary()
    Public MustOverride Sub TerminateLibrary()
    Public MustOverride Sub InitMachine()
    Public MustOverride Sub AllowDeposit(ByVal callback As CallbackDelegate)
    Public MustOverride Sub DisallowDeposit(ByVal callback As CallbackDelegate)
    Public MustOverride Sub FinishDeposit(ByVal change As Integer, ByVal callback As CallbackDelegate)
    Public MustOverride Sub RepayDeposit(ByVal callback As CallbackDelegate)
    Public MustOverride Function GetDepositAmount() As Integer
    Public MustOverride Sub DepositInput(ByVal cnt1 As Integer, ByVal cnt5 As Integer, ByVal cnt10 As Integer, ByVal cnt50 As Integer, ByVal cnt100 As Integer, ByVal cnt500 As Integer, ByVal cnt1000 As Integer, ByVal cnt2000 As Integer, ByVal cnt5000 As Integer, ByVal cnt10000 As Integer)
    Public MustOverride Sub WithdrawInput(ByVal cnt1 As Integer, ByVal cnt5 As Integer, ByVal cnt10 As Integer, ByVal cnt50 As Integer, ByVal cnt100 As Integer, ByVal cnt500 As Integer, ByVal cnt1000 As Integer, ByVal cnt2000 As Integer, ByVal cnt5000 As Integer, ByVal cnt10000 As Integer)
    Public MustOverride Function GetCounts() As String
    Friend MustOverride Sub Test(ByVal amount As Integer)
    Public MustOverride Sub Collect(ByVal cnt1 As Integer, ByVal cnt5 As Integer, ByVal cnt10 As Integer, ByVal cnt50 As Integer, ByVal cnt100 As Integer, ByVal cnt500 As Integer, ByVal cnt1000 As Integer, ByVal cnt2000 As Integer, ByVal cnt5000 As Integer, ByVal cnt10000 As Integer)
    Public MustOverride Function GetStatus() As String
    Public MustOverride ReadOnly Property ChangeExist As Boolean
    Public MustOverride Sub Withdrawal(ByVal cnt1 As Integer, ByVal cnt5 As Integer, ByVal cnt10 As Integer, ByVal cnt50 As Integer, ByVal cnt100 As Integer, ByVal cnt500 As Integer, ByVal cnt1000 As Integer, ByVal cnt2000 As Integer, ByVal cnt5000 As Integer, ByVal cnt10000 As Integer, ByVal callback As CallbackDelegate)
    Public MustOverride Function GetDepositCounts() As String

    ''' <summary>
    ''' By default the money a unit can handle is the same as what it can collect. Derived units can
    ''' override this to report a wider set.
    ''' </summary>
    Public Overridable ReadOnly Property HandleMoneyCaps As String
        Get
            Return CollectMoneyCaps
        End Get
    End Property
    Public Overridable ReadOnly Property SupportsReadCassetteCounts As Boolean
        Get
            Return _SupportsReadCassetteCounts
        End Get
    End Property
    ''' <summary>
    ''' The base unit reports 0 because it keeps no record of withdrawals. Units that track
    ''' withdrawals override this property.
    ''' </summary>
    Public Overridable ReadOnly Property LastWithdrawAmount As Integer
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' The Elapsed handler is attached once here, so each start of the timer reuses the same
    ''' subscription.
    ''' </summary>
    Public Sub New()
        AddHandler Timer.Elapsed, AddressOf Timer_Elapsed
    End Sub

    Private Sub Timer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
    End Sub
    Public Overridable Sub BuzzerOn()
        Timer.Start()
    End Sub
    Public Overridable Sub BuzzerOff()
        Timer.Stop()
    End Sub
    Public Overridable Sub TimerUpdate()
    End Sub

    ''' <summary>
    ''' Visual Basic allows an event to be raised only inside the class that declares it. Derived
    ''' units therefore raise these events through protected helpers like this one.
    ''' </summary>
    Protected Sub RaiseDepositAmountChanged(ByVal sender As Object, ByVal e As MoneyEventArgs)
        RaiseEvent DepositAmountChanged(sender, e)
    End Sub
    Protected Sub RaiseInitializeCompleted(ByVal sender As Object, ByVal e As EventArgs)
        Logger.WriteTrace("DEBUG", "MoneyUnit.RaiseInitializeCompleted")
        RaiseEvent InitializeCompleted(sender, e)
    End Sub
    Protected Sub RaiseProximitySensorStatus(ByVal sender As Object, ByVal e As SensorStatusEventArgs)
        RaiseEvent ProximitySensorStatus(sender, e)
    End Sub
    Protected Sub RaiseRepayLeverStatus(ByVal sender As Object, ByVal e As SensorStatusEventArgs)
        RaiseEvent RepayLeverStatus(sender, e)
    End Sub
    ''' <summary>
    ''' ResetRequired is set before the event is raised, so any OnError handler already sees it as
    ''' True.
    ''' </summary>
    Protected Sub RaiseOnError(ByVal sender As Object, ByVal e As ErrorEventArgs)
        ResetRequired = True
        RaiseEvent OnError(sender, e)
    End Sub
    Protected Sub RaiseChangeCompleted(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent ChangeCompleted(sender, e)
    End Sub
    Protected Sub RaiseCollectCompleted(ByVal sender As Object, ByVal e As MoneyEventArgs)
        RaiseEvent CollectCompleted(sender, e)
    End Sub
    Protected Sub RaiseMoneyRemoved(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent MoneyRemoved(sender, e)
    End Sub

    ''' <summary>
    ''' This adds up the face value of the counts in yen. For example, 3 one-yen coins, 2
    ''' hundred-yen coins and 1 thousand-yen bill give 3 + 200 + 1000 = 1203.
    ''' </summary>
    Public Shared Function CountToValue(ByVal cnt1 As Integer, ByVal cnt5 As Integer, ByVal cnt10 As Integer, ByVal cnt50 As Integer, ByVal cnt100 As Integer, ByVal cnt500 As Integer, ByVal cnt1000 As Integer, ByVal cnt2000 As Integer, ByVal cnt5000 As Integer, ByVal cnt10000 As Integer) As Integer
        Return cnt1 + cnt5 * 5 + cnt10 * 10 + cnt50 * 50 + cnt100 * 100 + cnt500 * 500 + cnt1000 * 1000 + cnt2000 * 2000 + cnt5000 * 5000 + cnt10000 * 10000
    End Function
    ''' <summary>
    ''' This builds a readable list of the non-zero denominations. For example, cnt1=3 and cnt1000=2
    ''' give "1円=3枚, 1000円=2枚". Entries whose text contains "=0枚" are dropped, so all-zero counts
    ''' give an empty string.
    ''' </summary>
    Public Shared Function CountToString(ByVal cnt1 As Integer, ByVal cnt5 As Integer, ByVal cnt10 As Integer, ByVal cnt50 As Integer, ByVal cnt100 As Integer, ByVal cnt500 As Integer, ByVal cnt1000 As Integer, ByVal cnt2000 As Integer, ByVal cnt5000 As Integer, ByVal cnt10000 As Integer) As String
        Dim names As String() = {"1円", "5円", "10円", "50円", "100円", "500円", "1000円", "2000円", "5000円", "10000円"}
        Dim counts As Integer() = {cnt1, cnt5, cnt10, cnt50, cnt100, cnt500, cnt1000, cnt2000, cnt5000, cnt10000}
        Return String.Join(", ", counts.Select(Function(n, i) names(i) & "=" & n.ToString() & "枚").Where(Function(s) Not s.Contains("=0枚")).ToArray())
    End Function

    ''' <summary>
    ''' The result is True when GetEnd flags at least one denomination. When count is Nothing,
    ''' GetEnd reads fresh counts from the unit.
    ''' </summary>
    Public Function IsEnd(Optional ByVal count As String = Nothing) As Boolean
        Return Not String.IsNullOrWhiteSpace(GetEnd(count))
    End Function
    Public Function IsNearEnd(Optional ByVal count As String = Nothing) As Boolean
        Return Not String.IsNullOrWhiteSpace(GetNearEnd(count))
    End Function
    Public Function IsFull(Optional ByVal count As String = Nothing) As Boolean
        Return Not String.IsNullOrWhiteSpace(GetFull(count))
    End Function
    Public Function IsNearFull(Optional ByVal count As String = Nothing) As Boolean
        Return Not String.IsNullOrWhiteSpace(GetNearFull(count))
    End Function
    ''' <summary>
    ''' The counts are read once and passed to both checks, so IsFull and IsEnd judge the same
    ''' snapshot.
    ''' </summary>
    Public Function HasReachedStopLine(Optional ByVal count As String = Nothing) As Boolean
        Dim counts As String = If(count Is Nothing, GetCounts(), count)
        Return IsFull(counts) OrElse IsEnd(counts)
    End Function

    ''' <summary>
    ''' Each denomination gets a numeric status: 0 when nothing is flagged, 1 for near end, 3 for
    ''' near full, 2 for end and 4 for full. The result is the pairs "denomination:status" joined by
    ''' commas.
    ''' </summary>
    Public Function GetMoneyStatus() As String
        Dim counts As String = GetCounts()
        Dim statuses As New Dictionary(Of Integer, Integer) From
            {
                {1, 0},
                {5, 0},
                {10, 0},
                {50, 0},
                {100, 0},
                {500, 0},
                {1000, 0},
                {2000, 0},
                {5000, 0},
                {10000, 0}
            }
        ' The helper CInt-parses each comma-separated denomination and writes the status for it.
        ' An empty list from a Get call leaves every entry unchanged.
        Dim setStatus = Sub(c As String, status As Integer)
                            If Not String.IsNullOrEmpty(c) Then
                                For Each item In c.Split(",")
                                    statuses(CInt(item)) = status
                                Next
                            End If
                        End Sub
        ' The order of these calls matters because a later call overwrites an earlier one. End
        ' replaces near end and full replaces near full. A denomination flagged both end and full
        ' ends up with 4.
        setStatus(GetNearEnd(counts), 1)
        setStatus(GetNearFull(counts), 3)
        setStatus(GetEnd(counts), 2)
        setStatus(GetFull(counts), 4)
        Return String.Join(",", statuses.Select(Function(kv) String.Format("{0}:{1}", kv.Key, kv.Value)))
    End Function

    ''' <summary>
    ''' A denomination is listed when its threshold is positive and its current count is below that
    ''' threshold. A missing denomination counts as 0. For example, MoneyWarnStop10=20 with counts
    ''' "10:15" lists "10". The result is a comma-joined list of denominations, or "" when none are
    ''' flagged.
    ''' </summary>
    Public Function GetEnd(Optional ByVal c As String = Nothing) As String
        Dim counts As String = If(c Is Nothing, GetCounts(), c)
        Dim thresholds As New Dictionary(Of Integer, Integer) From
            {
                {1, My.Settings.MoneyWarnStop1},
                {5, My.Settings.MoneyWarnStop5},
                {10, My.Settings.MoneyWarnStop10},
                {50, My.Settings.MoneyWarnStop50},
                {100, My.Settings.MoneyWarnStop100},
                {500, My.Settings.MoneyWarnStop500},
                {1000, My.Settings.MoneyWarnStop1000},
                {2000, My.Settings.MoneyWarnStop2000},
                {5000, My.Settings.MoneyWarnStop5000},
                {10000, My.Settings.MoneyWarnStop10000}
            }
        Dim current As New Dictionary(Of Integer, Integer)
        Dim result As List(Of String)
        ' Visual Basic compares a Nothing string as equal to "", so both Nothing and empty counts
        ' skip parsing and every denomination counts as 0.
        If counts <> "" Then
            ' Splitting on both separators accepts the "coins;bills" layout. Every item must be
            ' two integers joined by ":". An empty item, such as one produced by a leading ";",
            ' makes Integer.Parse throw a FormatException.
            For Each item In counts.Split(","c, ";"c)
                Dim nums = item.Split(":").Select(Function(s, i) Integer.Parse(s)).ToArray()
                ' If a denomination appears more than once, the last value wins.
                current(nums(0)) = nums(1)
            Next
        End If
        result = New List(Of String)
        For Each key In thresholds.Keys
            ' A threshold of 0 or less turns off the check for that denomination.
            If thresholds(key) > 0 Then
                ' The comparison is strict, so a count equal to the threshold is not flagged.
                If thresholds(key) > If(current.ContainsKey(key), current(key), 0) Then
                    result.Add(key.ToString())
                End If
            End If
        Next
        Return String.Join(",", result.ToArray())
    End Function

    ''' <summary>
    ''' This works the same way as GetEnd but uses the near-empty thresholds. For example,
    ''' MoneyWarnNearEmpty100Threshold=30 with "100:25" lists "100", while "100:30" does not.
    ''' </summary>
    Public Function GetNearEnd(Optional ByVal c As String = Nothing) As String
        Dim counts As String = If(c Is Nothing, GetCounts(), c)
        Dim thresholds As New Dictionary(Of Integer, Integer) From
            {
                {1, My.Settings.MoneyWarnNearEmpty1Threshold},
                {5, My.Settings.MoneyWarnNearEmpty5Threshold},
                {10, My.Settings.MoneyWarnNearEmpty10Threshold},
                {50, My.Settings.MoneyWarnNearEmpty50Threshold},
                {100, My.Settings.MoneyWarnNearEmpty100Threshold},
                {500, My.Settings.MoneyWarnNearEmpty500Threshold},
                {1000, My.Settings.MoneyWarnNearEmpty1000Threshold},
                {2000, My.Settings.MoneyWarnNearEmpty2000Threshold},
                {5000, My.Settings.MoneyWarnNearEmpty5000Threshold},
                {10000, My.Settings.MoneyWarnNearEmpty10000Threshold}
            }
        Dim current As New Dictionary(Of Integer, Integer)
        Dim result As List(Of String)
        If counts <> "" Then
            For Each item In counts.Split(","c, ";"c)
                Dim nums = item.Split(":").Select(Function(s, i) Integer.Parse(s)).ToArray()
                current(nums(0)) = nums(1)
            Next
        End If
        result = New List(Of String)
        For Each key In thresholds.Keys
            If thresholds(key) > 0 Then
                ' A denomination is flagged only when its count is strictly below the near-empty
                ' threshold. A denomination missing from the string counts as 0, so it is flagged
                ' whenever its threshold is positive.
                If thresholds(key) > If(current.ContainsKey(key), current(key), 0) Then
                    result.Add(key.ToString())
                End If
            End If
        Next
        Return String.Join(",", result.ToArray())
    End Function

    ''' <summary>
    ''' This lists the denominations whose count is strictly above their positive near-full
    ''' threshold. For example, a threshold of 80 flags a count of 81 but not 80. A missing
    ''' denomination counts as 0 and is never flagged.
    ''' </summary>
    Public Function GetNearFull(Optional ByVal c As String = Nothing) As String
        Dim counts As String = If(c Is Nothing, GetCounts(), c)
        Dim thresholds As New Dictionary(Of Integer, Integer) From
            {
                {1, My.Settings.MoneyWarnNearFull1Threshold},
                {5, My.Settings.MoneyWarnNearFull5Threshold},
                {10, My.Settings.MoneyWarnNearFull10Threshold},
                {50, My.Settings.MoneyWarnNearFull50Threshold},
                {100, My.Settings.MoneyWarnNearFull100Threshold},
                {500, My.Settings.MoneyWarnNearFull500Threshold},
                {1000, My.Settings.MoneyWarnNearFull1000Threshold},
                {2000, My.Settings.MoneyWarnNearFull2000Threshold},
                {5000, My.Settings.MoneyWarnNearFull5000Threshold},
                {10000, My.Settings.MoneyWarnNearFull10000Threshold}
            }
        Dim current As New Dictionary(Of Integer, Integer)
        Dim result As List(Of String)
        If counts <> "" Then
            For Each item In counts.Split(","c, ";"c)
                Dim nums = item.Split(":").Select(Function(s, i) Integer.Parse(s)).ToArray()
                current(nums(0)) = nums(1)
            Next
        End If
        result = New List(Of String)
        For Each key In thresholds.Keys
            If thresholds(key) > 0 Then
                If thresholds(key) < If(current.ContainsKey(key), current(key), 0) Then
                    result.Add(key.ToString())
                End If
            End If
        Next
        Return String.Join(",", result.ToArray())
    End Function

    ''' <summary>
    ''' This uses the stop-full thresholds with the same strict greater-than test as GetNearFull. A
    ''' full denomination is therefore one whose count exceeds its MoneyWarnStopFull setting.
    ''' </summary>
    Public Function GetFull(Optional ByVal c As String = Nothing) As String
        Dim counts As String = If(c Is Nothing, GetCounts(), c)
        Dim thresholds As New Dictionary(Of Integer, Integer) From
            {
                {1, My.Settings.MoneyWarnStopFull1},
                {5, My.Settings.MoneyWarnStopFull5},
                {10, My.Settings.MoneyWarnStopFull10},
                {50, My.Settings.MoneyWarnStopFull50},
                {100, My.Settings.MoneyWarnStopFull100},
                {500, My.Settings.MoneyWarnStopFull500},
                {1000, My.Settings.MoneyWarnStopFull1000},
                {2000, My.Settings.MoneyWarnStopFull2000},
                {5000, My.Settings.MoneyWarnStopFull5000},
                {10000, My.Settings.MoneyWarnStopFull10000}
            }
        Dim current As New Dictionary(Of Integer, Integer)
        Dim result As List(Of String)
        If counts <> "" Then
            For Each item In counts.Split(","c, ";"c)
                Dim nums = item.Split(":").Select(Function(s, i) Integer.Parse(s)).ToArray()
                current(nums(0)) = nums(1)
            Next
        End If
        result = New List(Of String)
        For Each key In thresholds.Keys
            If thresholds(key) > 0 Then
                If thresholds(key) < If(current.ContainsKey(key), current(key), 0) Then
                    result.Add(key.ToString())
                End If
            End If
        Next
        Return String.Join(",", result.ToArray())
    End Function

    ''' <summary>
    ''' The base class has nothing to refresh. PollStatus calls this method, so a derived unit
    ''' updates its state here.
    ''' </summary>
    Public Overridable Sub UpdateStatus()
    End Sub
    Public Overridable Function CanUseErrorGuidance() As Boolean
        Return False
    End Function
    Public Overridable Sub ShowErrorGuidance()
    End Sub
    Public Overridable Sub HideErrorGuidance()
    End Sub

    ''' <summary>
    ''' While the total number of 1- to 500-yen pieces exceeds maxval, this swaps groups of smaller
    ''' pieces for one piece of a larger denomination of equal value, so the yen total never
    ''' changes. Thousand-yen pieces do not count toward maxval. The 2000, 5000 and 10000
    ''' denominations are not touched. The ByRef counts are written back only after the loop
    ''' finishes.
    ''' </summary>
    Public Sub TrimCounts(ByRef cnt1 As Integer, ByRef cnt5 As Integer, ByRef cnt10 As Integer, ByRef cnt50 As Integer, ByRef cnt100 As Integer, ByRef cnt500 As Integer, ByRef cnt1000 As Integer, ByVal redir5 As Boolean, ByVal redir50 As Boolean, ByVal redir500 As Boolean, ByVal maxval As Integer)
        Dim values As Integer() = {1, 5, 10, 50, 100, 500, 1000}
        Dim counts As Integer() = {cnt1, cnt5, cnt10, cnt50, cnt100, cnt500, cnt1000}
        Dim rate, moveCount As Integer
        Dim src As Integer = 0
        ' The first move is from 1-yen coins into 5-yen coins when redir5 is True, and into 10-yen
        ' coins otherwise.
        Dim dst As Integer = If(redir5, 1, 2)
        ' The loop can also stop with the total still above maxval if no further move is possible.
        While counts(0) + counts(1) + counts(2) + counts(3) + counts(4) + counts(5) > maxval
            Dim over As Integer = counts(0) + counts(1) + counts(2) + counts(3) + counts(4) + counts(5) - maxval
            ' The rate is the number of source pieces that make one target piece, for example 10/1
            ' = 10 or 100/50 = 2. Every pairing this loop reaches divides evenly.
            rate = CInt(values(dst) / values(src))
            ' This moves enough groups to cover the excess, capped by the number of whole groups
            ' the source holds. Example: maxval=100 and cnt1=120 with redir5. The excess is 20 and
            ' the rate is 5, so 4 groups move: 100 ones and 4 fives, total 104. The next pass
            ' moves 1 more group: 95 ones and 5 fives, total 100.
            moveCount = CInt(Math.Min(Math.Ceiling(over / rate), Int(counts(src) / rate)))
            ' Zero moves means the source holds fewer than one group, so the loop advances to the
            ' next source and target pair.
            If moveCount = 0 Then
                Select Case src
                    ' From the 1-, 10- and 100-yen sources the loop steps to the next denomination
                    ' up, and that denomination feeds the one above it.
                    Case 0, 2, 4
                        src += 1
                        dst = src + 1
                    Case Else
                        ' When redir50 is False the 50-yen target is skipped: 10-yen coins go
                        ' straight to 100. When redir500 is False, 100-yen coins go straight to
                        ' 1000.
                        If dst = 2 AndAlso Not redir50 Then
                            src = 2
                            dst = 4
                        ElseIf dst = 4 AndAlso Not redir500 Then
                            src = 4
                            dst = 6
                        Else
                            ' Once the target is the 1000-yen slot at index 6, there is nowhere
                            ' higher to go, so the loop ends.
                            If dst >= 6 Then
                                Exit While
                            End If
                            src = dst
                            dst += 1
                        End If
                End Select
            Else
                ' Each move adds one target piece for every rate source pieces removed, so the
                ' value is preserved. For example, 4 fives gained for 20 ones removed.
                counts(dst) += moveCount
                counts(src) -= moveCount * rate
            End If
        End While
        cnt1 = counts(0)
        cnt5 = counts(1)
        cnt10 = counts(2)
        cnt50 = counts(3)
        cnt100 = counts(4)
        cnt500 = counts(5)
        cnt1000 = counts(6)
    End Sub

    Protected Sub RaiseKeylockStatus(ByVal sender As Object, ByVal e As KeylockStatusEventArgs)
        RaiseEvent KeylockStatus(sender, e)
    End Sub
    ''' <summary>
    ''' The base unit does nothing at daily closing. A derived unit can override this to settle the
    ''' expected total against the actual one.
    ''' </summary>
    Public Overridable Sub DoDailyClosing(ByVal expected As Integer, ByVal actual As Integer)
    End Sub
    ''' <summary>
    ''' Polling just refreshes the status through UpdateStatus. Override one or the other, not both,
    ''' to avoid refreshing twice.
    ''' </summary>
    Public Overridable Sub PollStatus()
        UpdateStatus()
    End Sub
    Public Overridable ReadOnly Property HasError As Boolean
        Get
            Return _HasError
        End Get
    End Property
    Public Overridable ReadOnly Property IsResidual As Boolean
        Get
            Return _IsResidual
        End Get
    End Property
    Public Overridable ReadOnly Property IsInletResidual As Boolean
        Get
            Return _IsInletResidual
        End Get
    End Property
    Public Overridable ReadOnly Property IsDepositing As Boolean
        Get
            Return _IsDepositing
        End Get
    End Property
    Protected Sub RaiseInsertCash(ByVal sender As Object, ByVal e As InsertEventArgs)
        RaiseEvent InsertCash(sender, e)
    End Sub
    Public Overridable ReadOnly Property AbnormalBalanceCoin As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overridable ReadOnly Property AbnormalBalanceBill As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' The base unit dispenses nothing and invokes the callback at once, so a caller waiting on it
    ''' continues straight away. A Nothing callback is allowed.
    ''' </summary>
    Public Overridable Sub DispenseChange(ByVal change As Integer, ByVal callback As CallbackDelegate)
        If callback IsNot Nothing Then
            callback.Invoke()
        End If
    End Sub
    Public Overridable Sub CashDifferenceFix()
    End Sub
    Public Overridable ReadOnly Property IsCollectingBill As Boolean
        Get
            Return _IsCollectingBill
        End Get
    End Property
    Public Overridable ReadOnly Property IsCollectingCoin As Boolean
        Get
            Return _IsCollectingCoin
        End Get
    End Property
    Public Overridable ReadOnly Property IsUnitOpenCoin As Boolean
        Get
            Return _IsUnitOpenCoin
        End Get
    End Property
    Public Overridable ReadOnly Property IsUnitOpenBill As Boolean
        Get
            Return _IsUnitOpenBill
        End Get
    End Property
    Protected Sub ResetCompleted(ByVal sender As Object, ByVal e As ResetCompleteEventArgs)
        RaiseEvent ResetComplete(sender, e)
    End Sub
    Public Overridable ReadOnly Property IsDepositMachine As Boolean
        Get
            Return _IsDepositMachine
        End Get
    End Property
    Public Overridable ReadOnly Property CleaningRequired As Boolean
        Get
            Return _CleaningRequired
        End Get
    End Property
    Public Overridable ReadOnly Property CleaningAreaName As String
        Get
            Return _CleaningAreaName
        End Get
    End Property
    Public Overridable Sub OpenUnit(ByVal mode As OpenModes)
    End Sub
    Public Overridable Function GetCassetteCashCounts() As String
        Return ""
    End Function
    Public Overridable ReadOnly Property RejectedBillExists As Boolean
        Get
            Return _RejectedBillExists
        End Get
    End Property
    Public Overridable Function GetOverflow() As Integer
        Return 0
    End Function
    ''' <summary>
    ''' This asks Collect for 9999 of every denomination, the same figure as each limit returned by
    ''' the base GetCapacityLimit.
    ''' </summary>
    Public Overridable Sub RecoveryCollectAll(Optional ByVal [async] As Boolean = False)
        Collect(9999, 9999, 9999, 9999, 9999, 9999, 9999, 9999, 9999, 9999)
    End Sub
    Public Overridable ReadOnly Property GetMNYLogName As String
        Get
            Return ""
        End Get
    End Property
    Public Overridable ReadOnly Property CapSeisa As Boolean
        Get
            Return _CapSeisa
        End Get
    End Property
    ''' <summary>
    ''' By default, refilling just opens the unit for deposit with no completion callback.
    ''' </summary>
    Public Overridable Sub Hoju()
        AllowDeposit(Nothing)
    End Sub
    Public Overridable ReadOnly Property AsyncRunning As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overridable ReadOnly Property HasElectronicLock As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overridable Sub OpenUnit()
    End Sub
    ''' <summary>
    ''' The base unit reports a limit of 9999 pieces for each denomination. Derived units override
    ''' this to report real capacities.
    ''' </summary>
    Public Overridable Function GetCapacityLimit() As Dictionary(Of Integer, Integer)
        Return New Dictionary(Of Integer, Integer) From
            {
                {1, 9999},
                {5, 9999},
                {10, 9999},
                {50, 9999},
                {100, 9999},
                {500, 9999},
                {1000, 9999},
                {2000, 9999},
                {5000, 9999},
                {10000, 9999}
            }
    End Function

    ''' <summary>
    ''' This returns "" when no denomination is near empty. Otherwise it returns a Japanese message
    ''' asking the operator to exchange money, followed by one row for each near-empty denomination
    ''' showing its current and required count. Every line ends with lineBreak, so the caller
    ''' chooses the separator for its display.
    ''' </summary>
    Public Function GetCollectAfterNearEndMessage(ByVal lineBreak As String) As String
        Dim result As String
        Dim counts As String = GetCounts()
        Dim nearEnd As String = GetNearEnd(counts)
        ' The counts are read once and reused below, so the rows describe the same snapshot that
        ' GetNearEnd judged.
        If String.IsNullOrWhiteSpace(nearEnd) Then
            result = ""
        Else
            Dim current As New Dictionary(Of Integer, Integer)
            For Each item In counts.Split(","c, ";"c)
                ' Unlike GetEnd, this skips empty items instead of failing on them.
                If item <> "" Then
                    Dim nums = item.Split(":").Select(Function(s, i) Integer.Parse(s)).ToArray()
                    current(nums(0)) = nums(1)
                End If
            Next
            Dim thresholds As New Dictionary(Of Integer, Integer) From
                {
                    {1, My.Settings.MoneyWarnNearEmpty1Threshold},
                    {5, My.Settings.MoneyWarnNearEmpty5Threshold},
                    {10, My.Settings.MoneyWarnNearEmpty10Threshold},
                    {50, My.Settings.MoneyWarnNearEmpty50Threshold},
                    {100, My.Settings.MoneyWarnNearEmpty100Threshold},
                    {500, My.Settings.MoneyWarnNearEmpty500Threshold},
                    {1000, My.Settings.MoneyWarnNearEmpty1000Threshold},
                    {2000, My.Settings.MoneyWarnNearEmpty2000Threshold},
                    {5000, My.Settings.MoneyWarnNearEmpty5000Threshold},
                    {10000, My.Settings.MoneyWarnNearEmpty10000Threshold}
                }
            Dim message As String = String.Format("残高が不足している金種があります。{0}両替を実施してください。{1}（両替＝該当金種を「入金」し、{2}別金種にて「出金してください）{3}{4}", lineBreak, lineBreak, lineBreak, lineBreak, lineBreak) & String.Format("         現在枚数  必要枚数{0}", lineBreak)
            ' The rows follow the reverse of the order in which GetNearEnd listed the
            ' denominations.
            For Each key In Enumerable.Reverse(nearEnd.Split(","))
                Dim money As Integer = CInt(key)
                Dim currentCount As Integer = If(current.ContainsKey(money), current(money), 0)
                ' Padding lines up the columns. For example, 100 yen with 5 in stock and a
                ' threshold of 20 gives "   100円      5枚  20枚以上". The amount is padded to 6
                ' characters and the counts to 3.
                message &= String.Format("{0}円    {1}枚 {2}枚以上{3}", money.ToString("#,0").PadLeft(6, " "c), currentCount.ToString().PadLeft(3, " "c), thresholds(money).ToString().PadLeft(3, " "c), lineBreak)
            Next
            result = message
        End If
        Return result
    End Function

    ''' <summary>
    ''' This is an Async Sub, so callers cannot await it. The base version only awaits a zero-length
    ''' delay.
    ''' </summary>
    Public Overridable Async Sub Seisa()
        Await Task.Delay(0)
    End Sub

    ''' <summary>
    ''' This holds one FullAndEmptyStatus value for each of the ten denominations.
    ''' </summary>
    Public Structure CashStatus
        Public C1 As FullAndEmptyStatus
        Public C5 As FullAndEmptyStatus
        Public C10 As FullAndEmptyStatus
        Public C50 As FullAndEmptyStatus
        Public C100 As FullAndEmptyStatus
        Public C500 As FullAndEmptyStatus
        Public C1000 As FullAndEmptyStatus
        Public C2000 As FullAndEmptyStatus
        Public C5000 As FullAndEmptyStatus
        Public C10000 As FullAndEmptyStatus
    End Structure
    Public Enum FullAndEmptyStatus
        Normal = 0
        Empty = 1
        NearEmpty = 2
        NearFull = 3
        Full = 4
        NotAvailable = 5
    End Enum
    ''' <summary>
    ''' These are bit flags. CollectAll is CollectCoins Or CollectBills (1+2=3), and MaintenanceAll
    ''' is MaintenanceCoins Or MaintenanceBills (4+8=12). Test for a mode with And rather than
    ''' equality.
    ''' </summary>
    <Flags()> Public Enum OpenModes
        CollectCoins = 1
        CollectBills = 2
        CollectAll = 3
        MaintenanceCoins = 4
        MaintenanceBills = 8
        MaintenanceAll = 12
        MaintenanceReject = 16
        CoinBarDrawer = 32
    End Enum
    <Obsolete()> Public Class CashCount
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Every denomination starts at 0, so ones missing from the string read as 0. The string
        ''' must hold only integer pairs: an empty string or an empty item makes Integer.Parse throw
        ''' a FormatException.
        ''' </summary>
        Public Sub New(ByVal countstr As String)
            Dim counts As New Dictionary(Of Integer, Integer) From
                {
                    {1, 0},
                    {5, 0},
                    {10, 0},
                    {50, 0},
                    {100, 0},
                    {500, 0},
                    {1000, 0},
                    {2000, 0},
                    {5000, 0},
                    {10000, 0}
                }
            For Each item In countstr.Split(","c, ";"c)
                Dim nums = item.Split(":").Select(Function(s, i) Integer.Parse(s)).ToArray()
                counts(nums(0)) = nums(1)
            Next
            Count1 = counts(1)
            Count5 = counts(5)
            Count10 = counts(10)
            Count50 = counts(50)
            Count100 = counts(100)
            Count500 = counts(500)
            Count1000 = counts(1000)
            Count2000 = counts(2000)
            Count5000 = counts(5000)
            Count10000 = counts(10000)
        End Sub
        ''' <summary>
        ''' Amount is worked out from the counts on every read, so it always matches the current
        ''' properties.
        ''' </summary>
        Public ReadOnly Property Amount As Integer
            Get
                Return CountToValue(Count1, Count5, Count10, Count50, Count100, Count500, Count1000, Count2000, Count5000, Count10000)
            End Get
        End Property
        Public Property Count1 As Integer
        Public Property Count5 As Integer
        Public Property Count10 As Integer
        Public Property Count50 As Integer
        Public Property Count100 As Integer
        Public Property Count500 As Integer
        Public Property Count1000 As Integer
        Public Property Count2000 As Integer
        Public Property Count5000 As Integer
        Public Property Count10000 As Integer
    End Class
    ''' <summary>
    ''' This is a mutable set of per-denomination counts. It can be built from a count string,
    ''' separate values or a MoneyEventArgs, and it supports addition, subtraction, clipping and
    ''' formatting back to a count string.
    ''' </summary>
    Public Class MoneyCountData
        Public C1 As Integer
        Public C5 As Integer
        Public C10 As Integer
        Public C50 As Integer
        Public C100 As Integer
        Public C500 As Integer
        Public C1000 As Integer
        Public C2000 As Integer
        Public C5000 As Integer
        Public C10000 As Integer

        Public Sub New()

        End Sub
        ''' <summary>
        ''' An empty or Nothing string leaves every count at 0. Empty items are skipped. TryGetValue
        ''' writes 0 into any field whose denomination is missing from the string.
        ''' </summary>
        Public Sub New(ByVal counts As String)
            If counts <> "" Then
                Dim temp As New Dictionary(Of Integer, Integer)
                For Each item In counts.Split(","c, ";"c)
                    If item <> "" Then
                        Dim nums = item.Split(":").Select(Function(s, i) Integer.Parse(s)).ToArray()
                        temp(nums(0)) = nums(1)
                    End If
                Next
                temp.TryGetValue(1, C1)
                temp.TryGetValue(5, C5)
                temp.TryGetValue(10, C10)
                temp.TryGetValue(50, C50)
                temp.TryGetValue(100, C100)
                temp.TryGetValue(500, C500)
                temp.TryGetValue(1000, C1000)
                temp.TryGetValue(2000, C2000)
                temp.TryGetValue(5000, C5000)
                temp.TryGetValue(10000, C10000)
            End If
        End Sub
        Public Sub New(ByVal c1 As Integer, ByVal c5 As Integer, ByVal c10 As Integer, ByVal c50 As Integer, ByVal c100 As Integer, ByVal c500 As Integer, ByVal c1000 As Integer, ByVal c2000 As Integer, ByVal c5000 As Integer, ByVal c10000 As Integer)
            Me.C10000 = c10000
            Me.C5000 = c5000
            Me.C2000 = c2000
            Me.C1000 = c1000
            Me.C500 = c500
            Me.C100 = c100
            Me.C50 = c50
            Me.C10 = c10
            Me.C5 = c5
            Me.C1 = c1
        End Sub
        Public Sub New(ByVal ev As MoneyEventArgs)
            C10000 = ev.Count10000
            C5000 = ev.Count5000
            C2000 = ev.Count2000
            C1000 = ev.Count1000
            C500 = ev.Count500
            C100 = ev.Count100
            C50 = ev.Count50
            C10 = ev.Count10
            C5 = ev.Count5
            C1 = ev.Count1
        End Sub
        ''' <summary>
        ''' The sum is taken per denomination. For example, C100 values of 3 and 2 give 5. Both
        ''' operands must be non-Nothing.
        ''' </summary>
        Public Shared Operator +(ByVal v1 As MoneyCountData, ByVal v2 As MoneyCountData) As MoneyCountData
            Return New MoneyCountData With {
                .C1 = (v1.C1 + v2.C1),
                .C5 = (v1.C5 + v2.C5),
                .C10 = (v1.C10 + v2.C10),
                .C50 = (v1.C50 + v2.C50),
                .C100 = (v1.C100 + v2.C100),
                .C500 = (v1.C500 + v2.C500),
                .C1000 = (v1.C1000 + v2.C1000),
                .C2000 = (v1.C2000 + v2.C2000),
                .C5000 = (v1.C5000 + v2.C5000),
                .C10000 = (v1.C10000 + v2.C10000)
            }
        End Operator
        ''' <summary>
        ''' The difference is taken per denomination and can be negative, for example C10 of 2 minus
        ''' 5 gives -3. No clamping is applied.
        ''' </summary>
        Public Shared Operator -(ByVal v1 As MoneyCountData, ByVal v2 As MoneyCountData) As MoneyCountData
            Return New MoneyCountData With {
                .C1 = (v1.C1 - v2.C1),
                .C5 = (v1.C5 - v2.C5),
                .C10 = (v1.C10 - v2.C10),
                .C50 = (v1.C50 - v2.C50),
                .C100 = (v1.C100 - v2.C100),
                .C500 = (v1.C500 - v2.C500),
                .C1000 = (v1.C1000 - v2.C1000),
                .C2000 = (v1.C2000 - v2.C2000),
                .C5000 = (v1.C5000 - v2.C5000),
                .C10000 = (v1.C10000 - v2.C10000)
            }
        End Operator

        ''' <summary>
        ''' オペレーションされたMoneyCountDataの値を1つ以下の小さい値にクリップする
        ''' </summary>
        ''' <param name="m1">1円</param>
        ''' <param name="m5">5円</param>
        ''' <param name="m10">10円</param>
        ''' <param name="m50">50円</param>
        ''' <param name="m100">100円</param>
        ''' <param name="m500">500円</param>
        ''' <param name="m1000">1000円</param>
        ''' <param name="m2000">2000円</param>
        ''' <param name="m5000">5000円</param>
        ''' <param name="m10000">10000円</param>
        Public Sub Clip(ByVal m1 As Integer, ByVal m5 As Integer, ByVal m10 As Integer, ByVal m50 As Integer, ByVal m100 As Integer, ByVal m500 As Integer, ByVal m1000 As Integer, ByVal m2000 As Integer, ByVal m5000 As Integer, ByVal m10000 As Integer)
            ' Each count becomes the smaller of itself and its limit. For example, C100=30 with
            ' m100=20 becomes 20, while a limit above the count leaves the count unchanged.
            C1 = Math.Min(C1, m1)
            C5 = Math.Min(C5, m5)
            C10 = Math.Min(C10, m10)
            C50 = Math.Min(C50, m50)
            C100 = Math.Min(C100, m100)
            C500 = Math.Min(C500, m500)
            C1000 = Math.Min(C1000, m1000)
            C2000 = Math.Min(C2000, m2000)
            C5000 = Math.Min(C5000, m5000)
            C10000 = Math.Min(C10000, m10000)
        End Sub
        Public Function GetValue() As Integer
            Return CountToValue(C1, C5, C10, C50, C100, C500, C1000, C2000, C5000, C10000)
        End Function
        ''' <summary>
        ''' Each count is formatted with "D" and the digits, so digits=2 turns 3 into "03". Zero
        ''' counts are dropped. Coins and bills are joined by ";". For example, C1=3, C100=2 and
        ''' C1000=1 with digits=2 give "1:03,100:02;1000:01". With semicolon=True, bills alone give
        ''' ";1000:01". All zero counts give "".
        ''' </summary>
        Public Function GetCountsString(Optional ByVal digits As Int32 = 1, Optional semicolon As Boolean = False) As String
            Dim eachCount As String = "D" & digits
            ' This is the text of an empty count. An entry ending with it is removed, while values
            ' such as 10 or 100 do not match it.
            Dim eachZero As String = ":" & 0.ToString(eachCount)
            Dim coins As Int32() = {1, 5, 10, 50, 100, 500}
            Dim ccs = String.Join(",", New Int32() {C1, C5, C10, C50, C100, C500}.Select(Function(n, i) (coins(i) & ":" & n.ToString(eachCount))).Where(Function(s) (Not s.EndsWith(eachZero))).ToArray())
            Dim bills As Int32() = {1000, 2000, 5000, 10000}
            Dim bcs = String.Join(",", New Int32() {C1000, C2000, C5000, C10000}.Select(Function(n, i) (bills(i) & ":" & n.ToString(eachCount))).Where(Function(s) (Not s.EndsWith(eachZero))).ToArray())
            Dim result As String
            If bcs.Length > 0 Then
                If ccs.Length > 0 OrElse semicolon Then
                    result = ccs & ";" & bcs
                Else
                    result = bcs
                End If
            Else
                result = ccs
            End If
            Return result
        End Function
        ''' <summary>
        ''' This reuses CountToString, so only non-zero denominations appear in the result.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return CountToString(C1, C5, C10, C50, C100, C500, C1000, C2000, C5000, C10000)
        End Function
    End Class
    Public Class SensorStatusEventArgs
        Inherits EventArgs
        Public Property Detected As Boolean
    End Class
    Public Class MoneyEventArgs
        Inherits EventArgs
        Public Sub New()

        End Sub
        ''' <summary>
        ''' Amount is worked out here only once. The parameterless constructor leaves it at 0, and
        ''' setting the counts later does not update it.
        ''' </summary>
        Public Sub New(ByVal c1 As Integer, ByVal c5 As Integer, ByVal c10 As Integer, ByVal c50 As Integer, ByVal c100 As Integer, ByVal c500 As Integer, ByVal c1000 As Integer, ByVal c2000 As Integer, ByVal c5000 As Integer, ByVal c10000 As Integer)
            Count1 = c1
            Count5 = c5
            Count10 = c10
            Count50 = c50
            Count100 = c100
            Count500 = c500
            Count1000 = c1000
            Count2000 = c2000
            Count5000 = c5000
            Count10000 = c10000
            Amount = 0 + c1 + c5 * 5 + c10 * 10 + c50 * 50 + c100 * 100 + c500 * 500 + c1000 * 1000 + c2000 * 2000 + c5000 * 5000 + c10000 * 10000
        End Sub
        Public Property Amount As Integer
        Public Property Count1 As Integer
        Public Property Count5 As Integer
        Public Property Count10 As Integer
        Public Property Count50 As Integer
        Public Property Count100 As Integer
        Public Property Count500 As Integer
        Public Property Count1000 As Integer
        Public Property Count2000 As Integer
        Public Property Count5000 As Integer
        Public Property Count10000 As Integer
    End Class
    Public Class ErrorEventArgs
        Inherits EventArgs
        Public Property Code As String
        Public Property AdditionalInformation As String
    End Class
    Public Class KeylockStatusEventArgs
        Inherits EventArgs
        Public Property KeyPosition As Int32
        Public Property LockState As KeylockState
    End Class
    Public Class InsertEventArgs
        Inherits EventArgs
        Public Property Depositing As Boolean
    End Class
    Public Class ResetCompleteEventArgs
        Inherits EventArgs
        Public Property Terminal As Integer
    End Class
    ''' <summary>
    ''' This holds four alarm codes, one each for the 10-, 50-, 100- and 500-yen coins.
    ''' </summary>
    Public Class CollectAlarmCode
        Public Sub New(ByVal a10 As String, ByVal a50 As String, ByVal a100 As String, ByVal a500 As String)
            alarm10 = a10
            alarm50 = a50
            alarm100 = a100
            alarm500 = a500
        End Sub
        Public Property alarm10 As String
        Public Property alarm50 As String
        Public Property alarm100 As String
        Public Property alarm500 As String
        ''' <summary>
        ''' The result is True when any code differs from "0000". A Nothing code compares as "" in
        ''' Visual Basic, so it also counts as an alarm.
        ''' </summary>
        Public Function IsAlarm() As Boolean
            Return (alarm10 <> "0000" OrElse alarm50 <> "0000" OrElse alarm100 <> "0000" OrElse alarm500 <> "0000")
        End Function

    End Class

End Class
