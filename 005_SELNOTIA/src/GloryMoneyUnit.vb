' Implements the MoneyUnit operations (deposit, change, collection, withdrawal, refill, unit
' opening and the automatic Seisa cycle) on top of the container held in _CC. Most device commands
' go through DirectIO with the channel constants below, and a zero return is treated as success.
' Failures are logged and passed on through RaiseOnError with a code from ErrorCodeManager.
' GetControl is the only place _CC is assigned, so it must run before InitLibrary, InitMachine and
' any deposit call. A deposit runs AllowDeposit, then TimerUpdate polling while _OnDeposit is set,
' then DisallowDeposit, then one of FinishDeposit, RepayDeposit or DispenseChange; the out-tray
' flags decide when MoneyRemoved is raised.
Imports System.Windows.Threading

Public Class GloryMoneyUnit
    Inherits MoneyUnit

    ''' <summary>
    ''' Bound through Handles to the StatusUpdateEvent, DirectIOEvent and DataEvent handlers at the
    ''' end of the class; it stays Nothing until GetControl creates it.
    ''' </summary>
    Private WithEvents _CC As GloryMoneyUnitContainer
    Public Event CloseCoinCover(ByVal s As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Raised at most once per Seisa run, the first time the polled progress reads 100.
    ''' </summary>
    Public Event SeisaStep1Completed(ByVal s As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Raised when Seisa ends with a zero DirectIO result; otherwise Seisa raises an error instead.
    ''' </summary>
    Public Event SeisaCompleted(ByVal s As Object, ByVal e As EventArgs)

    Public Enum UnitType
        N300
        S1000
    End Enum
    ''' <summary>
    ''' Defaults to N300, the first enum member, unless the constructor finds S1000 in settings.
    ''' LOGNAME is set only in the constructor, so changing this property later changes behaviour
    ''' but not the log name.
    ''' </summary>
    Public Property _UnitType As UnitType

    ''' <summary>
    ''' Channel numbers passed as the first argument of DirectIO.
    ''' </summary>
    Private Const CHAN_DI_RESET As Integer = 1
    Private Const CHAN_DI_SSWSET As Integer = 5
    Private Const CHAN_DI_ENQ As Integer = 7
    Private Const CHAN_DI_COLLECT = 9
    Private Const CHAN_DI_STATUSREAD = 10
    Private Const CHAN_DI_SEISA = 12
    Private Const CHAN_DI_DEPOSITDATAREAD = 13
    Private Const CHAN_DI_DEPOSITMODE = 18
    Private Const CHAN_DI_UNITOPEN = 21
    Private Const CHAN_DI_SUPPLY = 26
    Private Const CHAN_DI_BEGIN_AUTOSEISA_MODE As Integer = 40
    Private Const CHAN_DI_ATSEISA_STATUSREAD As Integer = 43
    Private Const CHAN_DI_ERRGUIDANCE As Integer = 101

    ''' <summary>
    ''' Arguments to EndDeposit; CheckDepositMode and FinishDeposit use NOCHANGE, FinishDeposit uses
    ''' CHANGE and RepayDeposit uses REPAY.
    ''' </summary>
    Private Const CHAN_DEPOSIT_CHANGE As Integer = 1
    Private Const CHAN_DEPOSIT_NOCHANGE As Integer = 2
    Private Const CHAN_DEPOSIT_REPAY As Integer = 3

    ''' <summary>
    ''' Event numbers compared in _CC_DirectIOEvent; of these, only DEPOSITERROR, DEPOSITSETERROR
    ''' and PULLOUT lead to any action there.
    ''' </summary>
    Private Const CHAN_DIEVT_CASSETTEWAIT As Integer = 1
    Private Const CHAN_DIEVT_DEPOSITERROR As Integer = 3
    Private Const CHAN_DIEVT_DEPOSITRJ As Integer = 4
    Private Const CHAN_DIEVT_DEPOSITCASSETTEFULL As Integer = 5
    Private Const CHAN_DIEVT_DEPOSITSETERROR As Integer = 6
    Private Const CHAN_DIEVT_PULLOUT As Integer = 7
    Private Const CHAN_DIEVT_EPOSITREADY As Integer = 8
    Private Const CHAN_DIEVT_DEPOSITTORIKOMIERR As Integer = 9
    Private Const CHAN_DIEVT_DEPOSITKOUKATOBIRACLOSE As Integer = 10
    Private Const CHAN_DIEVT_DEPOSITLIMITRJ As Integer = 11
    Private Const CHAN_DIEVT_BUNKATSU As Integer = 12

    ''' <summary>
    ''' Values compared against e.data in _CC_StatusUpdateEvent.
    ''' </summary>
    Private Const CHAN_STATUS_ASYNC As Integer = 91
    Private Const CHAN_STATUS_JAM As Integer = 31
    Private Const CHAN_STATUS_JAMOK As Integer = 32

    ''' <summary>
    ''' While True, TimerUpdate polls the deposit and reports amount changes; the deposit-ending
    ''' methods clear it.
    ''' </summary>
    Private _OnDeposit As Boolean
    ''' <summary>
    ''' Last amount passed to DepositAmountChanged, so the event fires only when the amount differs;
    ''' it is reset to 0 whenever a deposit starts or ends.
    ''' </summary>
    Private _PrevAmount As Integer
    ''' <summary>
    ''' Set by Test; while True, GetDepositAmount returns _TestAmount and GetDepositCounts returns
    ''' an empty string instead of reading the device.
    ''' </summary>
    Private _IsTest As Boolean
    Private _TestAmount As Integer
    ''' <summary>
    ''' Out-tray flags read by ChangeExist. CheckStatus and CheckResidual write them, and
    ''' MoneyRemoved is raised when both are False.
    ''' </summary>
    Private _OutCoinExist As Boolean
    Private _OutBillExist As Boolean
    ''' <summary>
    ''' Ten slots inspected by GetStatus, where any 0 takes precedence over any 1, which takes
    ''' precedence over any 3.
    ''' </summary>
    Private _MoneyStats() As Integer = New Integer(9) {}
    ''' <summary>
    ''' Last counts string written to the trace, so that unforced LogCashCounts calls skip repeats.
    ''' </summary>
    Private _LastCashCounts As String
    ''' <summary>
    ''' Cleared by InitMachine and by status value 91 in _CC_StatusUpdateEvent; exposed through
    ''' AsyncRunning.
    ''' </summary>
    Private _AsyncRunning As Boolean

    ''' <summary>
    ''' Slot index for each denomination in a ten-slot array, in ascending face value from 1 to
    ''' 10000.
    ''' </summary>
    Private Const MONEYIDX_1 As Integer = 0
    Private Const MONEYIDX_5 As Integer = 1
    Private Const MONEYIDX_10 As Integer = 2
    Private Const MONEYIDX_50 As Integer = 3
    Private Const MONEYIDX_100 As Integer = 4
    Private Const MONEYIDX_500 As Integer = 5
    Private Const MONEYIDX_1000 As Integer = 6
    Private Const MONEYIDX_2000 As Integer = 7
    Private Const MONEYIDX_5000 As Integer = 8
    Private Const MONEYIDX_10000 As Integer = 9

    Private Const DEVICE_NAME As String = "CashChanger"

    ''' <summary>
    ''' Logger channel name; it follows the unit type chosen in the constructor and is exposed
    ''' through GetMNYLogName.
    ''' </summary>
    Private LOGNAME As String = "N300"

    Public Sub New()
        ' The comparison ignores case, so "s1000" also selects S1000; any other value leaves the
        ' N300 default.
        If My.Settings.MoneyUnitParams.ToUpper = "S1000" Then
            _UnitType = UnitType.S1000
            LOGNAME = "S1000"
        Else
            LOGNAME = "N300"
        End If
    End Sub

    Private ReadOnly Property IsS1000 As Boolean
        Get
            Return _UnitType = UnitType.S1000
        End Get
    End Property

    Private ReadOnly Property IsN300 As Boolean
        Get
            Return _UnitType = UnitType.N300
        End Get
    End Property

    ''' <summary>
    ''' Only S1000 reports the Seisa capability; CashDifferenceFix uses this to choose which
    ''' abnormal-balance dialog to show.
    ''' </summary>
    Public Overrides ReadOnly Property CapSeisa As Boolean
        Get
            Select Case _UnitType
                Case UnitType.S1000
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Parses length hex characters starting at offset1+offset2 and returns bitcount bits starting
    ''' at bitoffset. For example, "2C" is 44, binary 101100; with bitoffset 2 and bitcount 2 that
    ''' gives 44&gt;&gt;2=11, and 11 And 3 = 3. A field of spaces or other non-hex text fails
    ''' TryParse and yields 0. Callers pass 100-character buffers, which is longer than the largest
    ''' offset used here (46+2).
    ''' </summary>
    Private Shared Function GetStatusBits(input As String, offset1 As Integer, offset2 As Integer, length As Integer, bitoffset As Integer, bitcount As Integer) As Integer
        Dim state As Integer = 0
        If Integer.TryParse(input.Substring(offset1 + offset2, length), System.Globalization.NumberStyles.HexNumber, Nothing, state) Then
            Return (state >> bitoffset) And ((1 << bitcount) - 1)
        Else
            Return 0
        End If
    End Function

    Public Overrides Sub InitLibrary()
        ' The Open result is only traced; errors are not checked until ClaimDevice in InitMachine.
        Dim ret As Integer = _CC.Open(DEVICE_NAME)
        Logger.WriteTrace(LOGNAME, "Open({0})={1}", DEVICE_NAME, ret)
    End Sub

    Public Overrides Sub TerminateLibrary()
        ' Tear-down runs in the reverse order of set-up: disable, then release the claim, then
        ' close.
        _CC.DeviceEnabled = False
        _CC.ReleaseDevice()
        _CC.Close()
    End Sub

    Public Overrides Sub InitMachine()
        InitFailure = False
        ' A nonzero claim result stops initialisation; InitFailure stays True and
        ' InitializeCompleted is not raised.
        Dim ret As Integer = _CC.ClaimDevice(10000)
        Dim dioRet As Integer
        _AsyncRunning = False

        WriteRetLog("ClaimDevice={0}", ret)
        If ret <> 0 Then
            InitFailure = True
            ' ResultCode is formatted with three digits, e.g. 7 becomes "007". Deposit methods
            ' format ResultCodeExtended with four digits instead.
            RaiseOnError(Me, New ErrorEventArgs() With {.Code = ErrorCodeManager.GetMoneyUnitCode(ret.ToString("D3")), .AdditionalInformation = _CC.ResultCodeExtended.ToString()})
        Else
            ResetRequired = False
            _CC.DeviceEnabled = True
            WriteRetLog("SetDeviceEnabled={0}", _CC.ResultCode)
            If _CC.ResultCode <> 0 Then
                InitFailure = True
                RaiseOnError(Me, New ErrorEventArgs() With {.Code = ErrorCodeManager.GetMoneyUnitCode(_CC.ResultCode.ToString("D3")), .AdditionalInformation = _CC.ResultCodeExtended.ToString()})
            Else
                '出金指示（セットスル）を行うため（2022／07／03）
                CheckDepositMode()
                ' CheckDepositMode runs first, so any deposit left open is ended before the
                ' deposit mode is written.
                _CC.DirectIO(CHAN_DI_DEPOSITMODE, 257, "")
                'InitMachine時にセット出来ないと、セットスル時にInitとの間に入ってしまい、動作が実施されなくなるため
                dioRet = _CC.DirectIO(CHAN_DI_RESET, 0, "")
                ' Only logged; a failed reset does not stop initialisation.
                WriteRetLog("DirectIO(Reset)={0}", dioRet)

                ' Each unit type gets its own SSW writes. The value is sent in hex, so
                ' 100.ToString("X") sends "45,64" and, for S1000, 200 sends "45,C8".
                If IsN300 Then
                    SSWWrite_BILL("24,03")
                    SSWWrite_BILL("45," & 100.ToString("X"))
                End If
                If IsS1000 Then
                    Dim s1000param As String = "156,0"
                    ' The same setting also swaps the 10 and 100 limits in GetCapacityLimit, so
                    ' both places must stay consistent.
                    If My.Settings.S1000_Increase100enCapacity Then
                        s1000param = "156,1"
                    End If
                    SSWWrite_COIN(s1000param)
                    SSWWrite_BILL("45," & 200.ToString("X"))
                End If

                _CC.DeviceEnabled = True

                ' CheckStatus can raise MoneyRemoved before InitializeCompleted when both trays
                ' read empty.
                CheckStatus()
                RaiseInitializeCompleted(Me, EventArgs.Empty)
            End If
        End If
    End Sub

    Public Overrides Sub AllowDeposit(callback As MoneyUnit.CallbackDelegate)
        Logger.LogMoneyUnitActivity(LOGNAME, "入金受付開始")
        ' Ends any deposit still open on the device before BeginDeposit.
        CheckDepositMode()

        Dim ret As Integer = _CC.BeginDeposit()
        Logger.WriteTrace(LOGNAME, "BeginDeposit={0}", ret)
        If ret <> 0 Then
            Logger.Write(LOGNAME, "BeginDeposit Error {0}:{1}", _CC.ResultCode, _CC.ResultCodeExtended)
            ' The callback is not run when BeginDeposit fails, and the deposit state fields stay
            ' unchanged.
            RaiseOnError(Me, New ErrorEventArgs() With {.Code = ErrorCodeManager.GetMoneyUnitCode(_CC.ResultCodeExtended.ToString("D4"))})
        Else
            ' Starting the deposit state here lets TimerUpdate begin reporting, starting from 0.
            _OnDeposit = True
            _PrevAmount = 0
            _IsTest = False

            If callback IsNot Nothing Then
                callback()
            End If
        End If
    End Sub
    Public Overrides Sub DisallowDeposit(callback As MoneyUnit.CallbackDelegate)
        If IsS1000 Then
            CheckCoinOpen()
        End If

        ' A FixDeposit failure is only logged; the callback still runs and deposit polling still
        ' stops.
        Dim ret As Integer = _CC.FixDeposit()
        Logger.WriteTrace(LOGNAME, "FixDeposit={0}", ret)
        If ret <> 0 Then
            Logger.Write(LOGNAME, "FixDeposit Error {0}:{1}", _CC.ResultCode, _CC.ResultCodeExtended)
        End If
        If callback IsNot Nothing Then
            callback()
        End If
        _CC.AsyncMode = False
        ' _PrevAmount and _IsTest are kept; the method that ends the deposit resets them.
        _OnDeposit = False
    End Sub
    Private Sub CheckCoinOpen()
    End Sub
    ''' <summary>
    ''' 入金モードチェック
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CheckDepositMode()

        Dim data As String = ""
        Dim dioret As Integer = 0

        ' If the first character of the deposit data is "1", the deposit is fixed and then ended
        ' without change. Any other value, or a failed read, leaves the device as it is.
        dioret = _CC.DirectIO(CHAN_DI_DEPOSITDATAREAD, 0, data)
        WriteRetLog("入金計数データリード={0}", dioret)
        If dioret = 0 Then
            Dim coindeposit As String = data.Substring(0, 1)

            Logger.WriteTrace(LOGNAME, "硬貨部詳細情報={0}", coindeposit)
            If coindeposit = "1" Then
                '入金モードで入ってしまった場合はチェンジ精算してモードを解除する
                _CC.FixDeposit()
                _CC.EndDeposit(CHAN_DEPOSIT_NOCHANGE)
            End If

        End If
    End Sub

    Public Overrides Sub FinishDeposit(change As Integer, callback As MoneyUnit.CallbackDelegate)
        ' Logged before ending the deposit so that the amount and counts still reflect the current
        ' deposit.
        Logger.LogMoneyUnitActivity(LOGNAME, "入金完了 {0}円 ({1})", _CC.DepositAmount, _CC.DepositCounts)
        Dim ret As Integer

        ' A change of 0 or less ends the deposit with NOCHANGE and dispenses nothing.
        If change > 0 Then
            ' An EndDeposit failure is only logged, and DispenseChange is still attempted.
            ret = _CC.EndDeposit(CHAN_DEPOSIT_CHANGE)
            Logger.WriteTrace(LOGNAME, "EndDeposit(CHANGE)={0}", ret)
            If ret <> 0 Then
                Logger.Write(LOGNAME, "EndDeposit Error {0}:{1}", _CC.ResultCode, _CC.ResultCodeExtended)
            End If

            ret = _CC.DispenseChange(change)
            Logger.WriteTrace(LOGNAME, "DispenseChange({0})={1}", change, ret)
            If ret <> 0 Then
                Logger.Write(LOGNAME, "DispenseChange Error {0}:{1}", _CC.ResultCode, _CC.ResultCodeExtended)
                ' The message carries the planned amount with a thousands separator, e.g. 1500
                ' becomes "1,500".
                RaiseOnError(Me, New ErrorEventArgs() With {.Code = ErrorCodeManager.GetMoneyUnitCode(_CC.ResultCodeExtended.ToString("D4")), .AdditionalInformation = "払い出しがエラーになりました。" + vbCr + "" +
                                "払出予定額：" + change.ToString("#,0")})
            End If

        Else
            ret = _CC.EndDeposit(CHAN_DEPOSIT_NOCHANGE)
            Logger.WriteTrace(LOGNAME, "EndDeposit(NOCHANGE)={0}", ret)
            If ret <> 0 Then
                Logger.Write(LOGNAME, "EndDeposit Error {0}:{1}", _CC.ResultCode, _CC.ResultCodeExtended)
            End If
        End If
        ' Runs whatever the result, so the tray flags and MoneyRemoved reflect the state after
        ' dispensing; the callback and state reset follow in every case.
        CheckStatus()
        If callback IsNot Nothing Then
            callback()
        End If
        _OnDeposit = False
        _PrevAmount = 0
        _IsTest = False

    End Sub

    Public Overrides Sub RepayDeposit(callback As MoneyUnit.CallbackDelegate)
        ' DepositAmount is read before EndDeposit only to choose the log message.
        If _CC.DepositAmount = 0 Then
            Logger.LogMoneyUnitActivity(LOGNAME, "中止")
        Else
            Logger.LogMoneyUnitActivity(LOGNAME, "中止返金 金額={0}", _CC.DepositAmount)
        End If
        Dim ret As Integer = _CC.EndDeposit(CHAN_DEPOSIT_REPAY)

        Logger.WriteTrace(LOGNAME, "EndDeposit(REPAY)={0}", ret)
        ' If the amount still reads nonzero after the repay, CheckResidual marks both trays
        ' occupied and polls until the money is taken.
        If _CC.DepositAmount <> 0 Then
            CheckResidual()
        End If
        ' The error is raised after residual polling has started, so MoneyRemoved can still arrive
        ' later for the same repay.
        If ret <> 0 Then
            Logger.Write(LOGNAME, "EndDeposit Error {0}:{1}", _CC.ResultCode, _CC.ResultCodeExtended)
            RaiseOnError(Me, New ErrorEventArgs() With {.Code = ErrorCodeManager.GetMoneyUnitCode(_CC.ResultCodeExtended.ToString("D4")), .AdditionalInformation = "払い出しがエラーになりました。" + vbCr + "" +
            "払出予定額：" + _CC.DepositAmount.ToString("#,0")})
        End If

        CheckStatus()
        If callback IsNot Nothing Then
            callback()
        End If
        _OnDeposit = False
        _PrevAmount = 0
        _IsTest = False
    End Sub

    Public Overrides Sub Withdrawal(cnt1 As Integer, cnt5 As Integer, cnt10 As Integer, cnt50 As Integer, cnt100 As Integer, cnt500 As Integer, cnt1000 As Integer, cnt2000 As Integer, cnt5000 As Integer, cnt10000 As Integer, callback As MoneyUnit.CallbackDelegate)
    End Sub

    Private Sub CheckStatus()
        Dim state As String = New String(" ", 100)
        ' Status read 1 feeds the coin flag from bit 4 of the field at offset 4; read &H80 (128)
        ' feeds the bill flag from bit 5. For example, a field "30" is 48, binary 110000, so both
        ' bits are set. A failed read leaves that flag at its previous value.
        If _CC.DirectIO(CHAN_DI_STATUSREAD, 1, state) = 0 Then
            _OutCoinExist = GetStatusBits(state, 4, 0, 2, 4, 1) <> 0
        End If
        If _CC.DirectIO(CHAN_DI_STATUSREAD, &H80, state) = 0 Then
            _OutBillExist = GetStatusBits(state, 4, 0, 2, 5, 1) <> 0
        End If
        ' This is raised on every call that finds both trays empty, not only when a tray changes,
        ' so handlers may see it repeatedly.
        If Not _OutBillExist AndAlso Not _OutCoinExist Then
            RaiseMoneyRemoved(Me, EventArgs.Empty)
        End If
    End Sub
    Public ReadOnly Property IsOpenCoinCaver As Boolean
        Get
            Dim state As String = New String(" ", 100)
            ' The DirectIO result is only logged; the bit is parsed even after a failed read. Bit
            ' 2 of the field at offset 38: "04" gives 4>>2 And 1 = 1, which returns True.
            Dim dioret As Integer = _CC.DirectIO(CHAN_DI_STATUSREAD, 128, state)
            WriteRetLog("IsOpenCoinCaver={0}", dioret)
            Return GetStatusBits(state, 38, 0, 2, 2, 1) = 1
        End Get
    End Property

    Friend Overrides Sub Test(amount As Integer)
        ' Test mode lasts until AllowDeposit, FinishDeposit, RepayDeposit, DispenseChange or the
        ' S1000 path of Hoju clears it.
        _IsTest = True
        _TestAmount = amount
    End Sub

    ''' <summary>
    ''' 残置回収
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub LinkedCollect()

        ' SSW 11 is written as 41 here but as 1 in Collect, so each collection sets it before
        ' starting.
        SSWWrite_BILL("11,41")
        Logger.LogMoneyUnitActivity(LOGNAME, "残置回収 ")
        Dim countsBefore As String = Nothing
        Dim countsAfter As String = Nothing
        Dim discrepancy As Boolean
        Dim ret As Integer
        Dim lparam As Integer

        lparam = 4
        ' Counts are read before and after the collect command; MoneyCountData subtraction (before
        ' minus after) gives the quantity removed for each denomination, and that is what
        ' CollectCompleted reports.
        _CC.ReadCashCounts(countsBefore, discrepancy)
        LogCashCounts(countsBefore, True)
        ret = _CC.DirectIO(CHAN_DI_COLLECT, lparam, Nothing)
        WriteRetLog("DirectIO(CHAN_DI_COLLECT)={0}", ret)
        If ret = 0 Then
            _CC.ReadCashCounts(countsAfter, discrepancy)
            LogCashCounts(countsAfter, True)
            Dim data As MoneyCountData = New MoneyCountData(countsBefore) - New MoneyCountData(countsAfter)
            RaiseCollectCompleted(Me, New MoneyEventArgs(data.C1, data.C5, data.C10, data.C50, data.C100, data.C500, data.C1000, data.C2000, data.C5000, data.C10000))

        Else
            RaiseOnError(Me, New ErrorEventArgs() With {.Code = ErrorCodeManager.GetMoneyUnitCode(_CC.ResultCodeExtended.ToString("D4"))})
        End If

    End Sub

    Public Overrides Sub Collect(cnt1 As Integer, cnt5 As Integer, cnt10 As Integer, cnt50 As Integer, cnt100 As Integer, cnt500 As Integer, cnt1000 As Integer, cnt2000 As Integer, cnt5000 As Integer, cnt10000 As Integer)

        ' 9999 in a count means "everything of this denomination". When every count is at least
        ' 9999, or all coins or all bills are 9999 and the other group is all 0, a single collect
        ' command with the matching lparam is used. Any other mix leaves lparam at 0 and dispenses
        ' explicit counts.
        SSWWrite_BILL("11,1")
        Dim cc1 As String = Nothing
        Dim discrepancy As Boolean
        Dim ret As Integer
        Dim lparam As Integer
        '最後の回収用に硬貨カセットを直接アクセスって場合に利用するために追記
        If {cnt1, cnt5, cnt10, cnt50, cnt100, cnt500, cnt1000, cnt2000, cnt5000, cnt10000}.Min() = 9999 Then
            ' Bit patterns for lparam are used as given; they are not split into parts here.
            lparam = 458755
            Logger.LogMoneyUnitActivity(LOGNAME, "全回収 ")
        ElseIf {cnt1, cnt5, cnt10, cnt50, cnt100, cnt500}.Min() = 9999 AndAlso {cnt1000, cnt2000, cnt5000, cnt10000}.Max() = 0 Then
            lparam = 458752
            Logger.LogMoneyUnitActivity(LOGNAME, "硬貨全回収 ")
        ElseIf {cnt1000, cnt2000, cnt5000, cnt10000}.Min() = 9999 AndAlso {cnt1, cnt5, cnt10, cnt50, cnt100, cnt500}.Max() = 0 Then
            lparam = 3
            Logger.LogMoneyUnitActivity(LOGNAME, "紙幣全回収 ")
        End If

        _CC.ReadCashCounts(cc1, discrepancy)
        LogCashCounts(cc1, True)
        ' VB string comparison treats Nothing as "", so a Nothing result skips substitution and
        ' any 9999 values pass through unchanged. Otherwise the string is split on ',' and ';'
        ' into "denomination:count" pairs, and each 9999 is replaced by the stock count; e.g.
        ' cnt1000=9999 with "1000:4" becomes 4.
        If cc1 <> "" Then
            Dim varray = cc1.Split(","c, ";"c)
            For Each v In varray
                Dim s() = v.Split(":")
                Select Case s(0)
                    Case "1"
                        cnt1 = If(cnt1 = 9999, Integer.Parse(s(1)), cnt1)
                    Case "5"
                        cnt5 = If(cnt5 = 9999, Integer.Parse(s(1)), cnt5)
                    Case "10"
                        cnt10 = If(cnt10 = 9999, Integer.Parse(s(1)), cnt10)
                    Case "50"
                        cnt50 = If(cnt50 = 9999, Integer.Parse(s(1)), cnt50)
                    Case "100"
                        cnt100 = If(cnt100 = 9999, Integer.Parse(s(1)), cnt100)
                    Case "500"
                        cnt500 = If(cnt500 = 9999, Integer.Parse(s(1)), cnt500)
                    Case "1000"
                        cnt1000 = If(cnt1000 = 9999, Integer.Parse(s(1)), cnt1000)
                    Case "2000"
                        cnt2000 = If(cnt2000 = 9999, Integer.Parse(s(1)), cnt2000)
                    Case "5000"
                        cnt5000 = If(cnt5000 = 9999, Integer.Parse(s(1)), cnt5000)
                    Case "10000"
                        cnt10000 = If(cnt10000 = 9999, Integer.Parse(s(1)), cnt10000)
                End Select
            Next

        End If

        ' Whole-collect commands skip DispenseCash, but CollectCompleted still reports the
        ' substituted stock counts.
        If lparam <> 0 Then
            ret = _CC.DirectIO(CHAN_DI_COLLECT, lparam, Nothing)
        Else
            Logger.LogMoneyUnitActivity(LOGNAME, "回収指示 {0}", MoneyUnit.CountToString(cnt1, cnt5, cnt10, cnt50, cnt100, cnt500, cnt1000, cnt2000, cnt5000, cnt10000))
            ' Coins are joined by ',' and a ';' separates them from bills, matching the format the
            ' counts are read in.
            Dim data As String = String.Format("1:{0},5:{1},10:{2},50:{3},100:{4},500:{5};1000:{6},2000:{7},5000:{8},10000:{9}", cnt1, cnt5, cnt10, cnt50, cnt100, cnt500, cnt1000, cnt2000, cnt5000, cnt10000)
            ' Partial collection dispenses to exit 2 and then restores exit 1, which WithdrawInput
            ' and the other dispense paths use.
            _CC.CurrentExit = 2
            ret = _CC.DispenseCash(data)
            Logger.WriteTrace(LOGNAME, "DispenseCash({1})={0}", ret, data)
            _CC.CurrentExit = 1
        End If

        If ret = 0 Then
            RaiseCollectCompleted(Me, New MoneyEventArgs(cnt1, cnt5, cnt10, cnt50, cnt100, cnt500, cnt1000, cnt2000, cnt5000, cnt10000))
        Else
            Logger.Write(LOGNAME, "Collect Error {0}:{1}", _CC.ResultCode, _CC.ResultCodeExtended)
            RaiseOnError(Me, New ErrorEventArgs() With {.Code = ErrorCodeManager.GetMoneyUnitCode(_CC.ResultCodeExtended.ToString("D4"))})
        End If

    End Sub
    Public Overrides Function GetControl() As System.Windows.Forms.Control
        ' Created once and reused; returning it as a Windows Forms Control lets the host place it
        ' on a form, which has to happen before any device call.
        If _CC Is Nothing Then
            _CC = New GloryMoneyUnitContainer()
        End If
        Return _CC
    End Function

    Public Overrides Function GetDepositAmount() As Integer
        If Not _IsTest Then
            Return _CC.DepositAmount
        Else
            Return _TestAmount
        End If
    End Function

    Public Overrides Function GetDepositCounts() As String
        If Not _IsTest Then
            Return _CC.DepositCounts
        Else
            Return ""
        End If
    End Function

    Public Overrides Function GetCounts() As String
        Dim counts As String = Nothing
        Dim discrepancy As Boolean
        _CC.ReadCashCounts(counts, discrepancy)
        LogCashCounts(counts, False)
        ' A Nothing result is returned as "", but the trace still records the raw value.
        If counts Is Nothing Then
            counts = ""
        End If
        Return counts
    End Function

    Public Overrides Sub DepositInput(cnt1 As Integer, cnt5 As Integer, cnt10 As Integer, cnt50 As Integer, cnt100 As Integer, cnt500 As Integer, cnt1000 As Integer, cnt2000 As Integer, cnt5000 As Integer, cnt10000 As Integer)
    End Sub

    Public Overrides Sub WithdrawInput(cnt1 As Integer, cnt5 As Integer, cnt10 As Integer, cnt50 As Integer, cnt100 As Integer, cnt500 As Integer, cnt1000 As Integer, cnt2000 As Integer, cnt5000 As Integer, cnt10000 As Integer)
        Dim cc As String = Nothing
        Dim discrepancy As Boolean
        _CC.ReadCashCounts(cc, discrepancy)
        LogCashCounts(cc, True)
        ' Same 9999 substitution as Collect: each denomination passed as 9999 is replaced by its
        ' stock count before dispensing.
        If cc <> "" Then
            Dim varray = cc.Split(","c, ";"c)
            For Each v In varray
                Dim s() = v.Split(":")
                Select Case s(0)
                    Case "1"
                        cnt1 = If(cnt1 = 9999, Integer.Parse(s(1)), cnt1)
                    Case "5"
                        cnt5 = If(cnt5 = 9999, Integer.Parse(s(1)), cnt5)
                    Case "10"
                        cnt10 = If(cnt10 = 9999, Integer.Parse(s(1)), cnt10)
                    Case "50"
                        cnt50 = If(cnt50 = 9999, Integer.Parse(s(1)), cnt50)
                    Case "100"
                        cnt100 = If(cnt100 = 9999, Integer.Parse(s(1)), cnt100)
                    Case "500"
                        cnt500 = If(cnt500 = 9999, Integer.Parse(s(1)), cnt500)
                    Case "1000"
                        cnt1000 = If(cnt1000 = 9999, Integer.Parse(s(1)), cnt1000)
                    Case "2000"
                        cnt2000 = If(cnt2000 = 9999, Integer.Parse(s(1)), cnt2000)
                    Case "5000"
                        cnt5000 = If(cnt5000 = 9999, Integer.Parse(s(1)), cnt5000)
                    Case "10000"
                        cnt10000 = If(cnt10000 = 9999, Integer.Parse(s(1)), cnt10000)
                End Select
            Next

        End If

        Logger.LogMoneyUnitActivity(LOGNAME, "出金指示 {0}", MoneyUnit.CountToString(cnt1, cnt5, cnt10, cnt50, cnt100, cnt500, cnt1000, cnt2000, cnt5000, cnt10000))
        ' Example: 2 of 100 and 1 of 1000 give
        ' "1:0,5:0,10:0,50:0,100:2,500:0;1000:1,2000:0,5000:0,10000:0".
        Dim data As String = String.Format("1:{0},5:{1},10:{2},50:{3},100:{4},500:{5};1000:{6},2000:{7},5000:{8},10000:{9}", cnt1, cnt5, cnt10, cnt50, cnt100, cnt500, cnt1000, cnt2000, cnt5000, cnt10000)
        _CC.CurrentExit = 1
        Dim ret = _CC.DispenseCash(data)
        Logger.WriteTrace(LOGNAME, "DispenseCash({1})={0}", ret, data)
        If ret = 0 Then
            ' A successful withdrawal is reported through CollectCompleted with the counts
            ' actually requested.
            RaiseCollectCompleted(Me, New MoneyEventArgs(cnt1, cnt5, cnt10, cnt50, cnt100, cnt500, cnt1000, cnt2000, cnt5000, cnt10000))
        Else
            Logger.Write(LOGNAME, "Dispense Error {0}:{1}", _CC.ResultCode, _CC.ResultCodeExtended)
            RaiseOnError(Me, New ErrorEventArgs() With {.Code = ErrorCodeManager.GetMoneyUnitCode(_CC.ResultCodeExtended.ToString("D4"))})
        End If
    End Sub
    Public Overrides Sub TimerUpdate()
        ' Each call does nothing unless a deposit is open. The amount is taken before the error
        ' check so that both use the same poll.
        If _OnDeposit Then
            Dim amount = GetDepositAmount()
            Try
                Dim state As String = ""
                Dim dioret As Integer
                dioret = _CC.DirectIO(CHAN_DI_DEPOSITDATAREAD, 0, state)
                WriteRetLog("DirectIO(CHAN_DI_DEPOSITDATAREAD)={0}", dioret)
                ' Characters 4 and 6 of the deposit data are checked against "3" and "6". An error
                ' is raised and the amount update is skipped, unless the transaction controller is
                ' already in ErrorState, in which case reporting continues. Any exception here,
                ' such as data shorter than 7 characters, is swallowed.
                Dim err_cassette As String = state.Substring(4, 1)
                Dim err_cash As String = state.Substring(6, 1)
                Dim errStates() As String = New String() {"3", "6"}
                If errStates.Contains(err_cassette) OrElse errStates.Contains(err_cash) Then
                    If Not (TypeOf TransactionController.GetInstance().CurrentState Is ErrorState) Then
                        RaiseOnError(Me, New ErrorEventArgs() With {.Code = ErrorCodeManager.GetMoneyUnitCode("0"), .AdditionalInformation = "投入済み金額：" + _CC.DepositAmount.ToString()})
                        Return
                    End If
                End If
            Catch ex As Exception
            End Try

            ' Example: a previous value of 1000 and a new amount of 1100 raise one
            ' DepositAmountChanged, after which 1100 becomes the value to compare against.
            If amount <> _PrevAmount Then
                Logger.WriteTrace(LOGNAME, "DepositAmount={0}", amount)
                Dim arg As New MoneyEventArgs
                arg.Amount = amount
                ' Counts are parsed from the same "denomination:count" format; denominations
                ' missing from the string keep the MoneyEventArgs default.
                For Each v In _CC.DepositCounts.Split(","c, ";"c)
                    Dim s() = v.Split(":")
                    Select Case s(0)
                        Case "1"
                            arg.Count1 = Integer.Parse(s(1))
                        Case "5"
                            arg.Count5 = Integer.Parse(s(1))
                        Case "10"
                            arg.Count10 = Integer.Parse(s(1))
                        Case "50"
                            arg.Count50 = Integer.Parse(s(1))
                        Case "100"
                            arg.Count100 = Integer.Parse(s(1))
                        Case "500"
                            arg.Count500 = Integer.Parse(s(1))
                        Case "1000"
                            arg.Count1000 = Integer.Parse(s(1))
                        Case "2000"
                            arg.Count2000 = Integer.Parse(s(1))
                        Case "5000"
                            arg.Count5000 = Integer.Parse(s(1))
                        Case "10000"
                            arg.Count10000 = Integer.Parse(s(1))
                    End Select
                Next

                RaiseDepositAmountChanged(Me, arg)
                _PrevAmount = amount

            End If
        End If
    End Sub
    Private Sub LogCashCounts(ByVal cc As String, ByVal forcewrite As Boolean)
        ' Forced writes always log, and they also update the remembered value that unforced calls
        ' compare against.
        If _LastCashCounts <> cc OrElse forcewrite Then
            Logger.WriteTrace(LOGNAME, "CashCounts={0}", cc)
            _LastCashCounts = cc
        End If
    End Sub
    Public Overrides ReadOnly Property CollectMoneyCaps As String
        Get
            ' Lists all ten denominations as comma-separated face values.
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
    Public Overrides Function GetStatus() As String
        ' The checks run in order, so one 0 slot returns EMPT even if other slots hold 1 or 3. An
        ' empty string means none of 0, 1 or 3 is present.
        If _MoneyStats.Contains(0) Then
            Return "EMPT"
        ElseIf _MoneyStats.Contains(1) Then
            Return "NEMP"
        ElseIf _MoneyStats.Contains(3) Then
            Return "FULL"
        Else
            Return ""
        End If
    End Function

    Public Overrides ReadOnly Property ChangeExist As Boolean
        Get
            Return _OutCoinExist OrElse _OutBillExist
        End Get
    End Property

    Public Overrides ReadOnly Property IsResidual As Boolean
        Get
            ' Refreshes the tray flags first, which can raise MoneyRemoved as a side effect of
            ' reading this property.
            CheckStatus()
            Return ChangeExist
        End Get
    End Property

    Private Sub _CC_StatusUpdateEvent(sender As Object, e As OposStatusUpdateEventArgs) Handles _CC.StatusUpdateEvent
        If e.data IsNot Nothing Then
            Logger.WriteTrace(LOGNAME, "StatusUpdateEvent {0}", e.data)
            ' 91 marks the end of an async operation, 31 raises a fixed error code "10000", and 32
            ' clears ResetRequired; other values are only traced.
            If CLng(e.data) = CHAN_STATUS_ASYNC Then
                _AsyncRunning = False
            ElseIf CLng(e.data) = CHAN_STATUS_JAM Then
                RaiseOnError(Me, New ErrorEventArgs With {.Code = "10000", .AdditionalInformation = "釣銭機のエラーが発生しました。"})
            ElseIf CLng(e.data) = CHAN_STATUS_JAMOK Then
                ResetRequired = False
            End If

        End If
    End Sub


    Private Sub _CC_DirectIOEvent(sender As Object, e As OposDirectIOEventArgs) Handles _CC.DirectIOEvent
        Logger.WriteTrace(LOGNAME, "DirectIOEvent {0} {1} {2}", e.eventNumber, e.pData, e.pString)
        ' Both deposit error events report the amount already inserted; a pull-out event rechecks
        ' the trays, which may raise MoneyRemoved.
        If e.eventNumber = CHAN_DIEVT_DEPOSITERROR OrElse e.eventNumber = CHAN_DIEVT_DEPOSITSETERROR Then
            RaiseOnError(Me, New ErrorEventArgs With {.Code = ErrorCodeManager.GetMoneyUnitCode("0"), .AdditionalInformation = "投入済み金額：" + _CC.DepositAmount.ToString()})
        ElseIf e.eventNumber = CHAN_DIEVT_PULLOUT Then
            CheckStatus()
        End If


    End Sub
    Private Sub _CC_DataEvent(sender As Object, e As OposDataEventArgs) Handles _CC.DataEvent
        Logger.WriteTrace(LOGNAME, "DataEvent {0} {1} {2}", e.eventNumber, e.pData, e.pString)
    End Sub

    Private Sub CheckResidual()
        ' Both flags are forced True so ChangeExist reports money present until the poll sees
        ' otherwise.
        _OutBillExist = True
        _OutCoinExist = True
        Dim timer As DispatcherTimer = New DispatcherTimer()
        ' Each tick sends ENQ. A zero result whose reply parses as an integer other than 12 stops
        ' the timer, clears both flags and raises MoneyRemoved; an unparsable reply keeps polling.
        ' Each call starts its own timer.
        AddHandler timer.Tick, Sub()
                                   Dim plug As String = ""
                                   Dim ret As Integer = _CC.DirectIO(CHAN_DI_ENQ, 0, plug)
                                   Dim plugValue As Integer
                                   If ret = 0 AndAlso Integer.TryParse(plug, plugValue) AndAlso plugValue <> 12 Then
                                       timer.Stop()
                                       Logger.LogMoneyUnitActivity(LOGNAME, "貨幣抜取検知")
                                       _OutBillExist = False
                                       _OutCoinExist = False
                                       RaiseMoneyRemoved(Me, EventArgs.Empty)
                                   End If

                               End Sub
        ' DispatcherTimer ticks on the dispatcher of the thread that created it, so device polling
        ' and MoneyRemoved run on that thread.
        timer.Interval = TimeSpan.FromSeconds(1)
        timer.Start()

    End Sub

    Public Overrides ReadOnly Property AbnormalBalanceCoin As Boolean
        Get
            Dim cc As New String(" ", 100)
            Dim dioret As Integer
            If IsS1000 Then
                dioret = _CC.DirectIO(CHAN_DI_STATUSREAD, 128, cc)
                Logger.WriteTrace(LOGNAME, "GetStatus={0}", cc)

                ' S1000 tests bits 0-1 of the field at offset 46; the read result is not checked.
                ' N300 uses status read 1 and compares the two characters at offset 12 with 1, and
                ' AndAlso makes a failed read return False.
                Return GetStatusBits(cc, 46, 0, 2, 0, 2) <> 0
            Else
                Return (_CC.DirectIO(CHAN_DI_STATUSREAD, 1, cc) = 0) AndAlso CInt(cc.Substring(12, 2)) = 1
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AbnormalBalanceBill As Boolean
        Get
            Dim cc As New String(" ", 100)
            Dim dioret As Integer
            If IsS1000 Then
                dioret = _CC.DirectIO(CHAN_DI_STATUSREAD, 128, cc)
                Logger.WriteTrace(LOGNAME, "GetStatus={0}", cc)
                ' Same pattern as the coin check, using offset 20 of read 128 on both unit types.
                Return GetStatusBits(cc, 20, 0, 2, 0, 2) <> 0
            Else
                Return (_CC.DirectIO(CHAN_DI_STATUSREAD, 128, cc) = 0) AndAlso CInt(cc.Substring(20, 2)) = 1
            End If
        End Get
    End Property

    Public Overrides Sub CashDifferenceFix()
        ' OrElse reads the bill status first and reads the coin status only when the bill status
        ' is normal.
        If AbnormalBalanceBill OrElse AbnormalBalanceCoin Then
            If CapSeisa Then
                Dim dlg = New S1000AbnormalBalanceFixWindow()
                dlg.ShowDialog()
            Else
                Dim dlg = New RTAbnormalBalanceFixWindow()
                dlg.ShowDialog()
            End If

        Else
            ' A difference of 0 or less, including exactly 0, opens the input dialog.
            If DataManager.GetInstance().GetSalesReport().DifferenceCash > 0 Then
                Dim dlg = New CashDifferenceWithdrawal()
                dlg.ShowDialog()
            Else
                Dim dlg = New CashDifferenceInput()
                dlg.ShowDialog()
            End If
        End If
    End Sub

    Public Overrides Sub DispenseChange(change As Integer, callback As MoneyUnit.CallbackDelegate)
        ' A change of 0 or less skips the device but still runs the status check, the callback and
        ' the state reset.
        If change > 0 Then
            Dim ret As Integer = _CC.DispenseChange(change)
            Logger.WriteTrace(LOGNAME, "DispenseChange({0})={1},{2}", change, ret, _CC.ResultCodeExtended)
            If ret = 0 Then
                ' CheckResidual sets both tray flags True, but the CheckStatus call below can
                ' overwrite them from a successful status read before the first timer tick.
                CheckResidual()
            Else
                Logger.Write(LOGNAME, "DispenseChange Error {0}:{1}", _CC.ResultCode, _CC.ResultCodeExtended)
                ' The error code here comes from ResultCode (three digits), unlike FinishDeposit,
                ' which uses ResultCodeExtended (four digits).
                RaiseOnError(Me, New ErrorEventArgs() With {.Code = ErrorCodeManager.GetMoneyUnitCode(_CC.ResultCode.ToString("D3")), .AdditionalInformation = "払い出しがエラーになりました。" + vbCr + "" +
                                "払出予定額：" + change.ToString("#,0")})
            End If

        End If
        CheckStatus()
        If callback IsNot Nothing Then
            callback()
        End If
        _OnDeposit = False
        _PrevAmount = 0
        _IsTest = False
    End Sub

    Public Overrides ReadOnly Property AsyncRunning As Boolean
        Get
            Return _AsyncRunning
        End Get
    End Property

    Public Overrides ReadOnly Property GetMNYLogName As String
        Get
            Return LOGNAME
        End Get
    End Property

    Public Overrides Sub Hoju()
        ' Ends any deposit still open before refilling on either unit type.
        CheckDepositMode()
        If IsS1000 Then
            Logger.LogMoneyUnitActivity(LOGNAME, "補充開始")
            Dim ret As Integer = _CC.DirectIO(CHAN_DI_SUPPLY, 0, "")
            WriteRetLog("CHAN_DI_SUPPLY={0}", ret)
            ' Only a successful supply command shows the notification and enters the deposit
            ' state; on failure the method returns with the deposit state unchanged.
            If ret = 0 Then
                NotifyCoinOpenWindow.ShowNotifyCoinOpenWindow()
            Else
                Logger.Write(LOGNAME, "DIO_CHAN_DI_SUPPLY Error {0}:{1}", _CC.ResultCode, _CC.ResultCodeExtended)
                RaiseOnError(Me, New ErrorEventArgs() With {.Code = ErrorCodeManager.GetMoneyUnitCode(_CC.ResultCodeExtended.ToString("D4"))})
                Return
            End If
            _OnDeposit = True
            _PrevAmount = 0
            _IsTest = False
        Else
            ' N300 refills through an ordinary deposit, so its amount is reported by TimerUpdate
            ' in the same way.
            AllowDeposit(Nothing)
        End If
    End Sub

    Public Overrides ReadOnly Property HasElectronicLock As Boolean
        Get
            Return IsS1000
        End Get
    End Property

    Public Overrides Sub OpenUnit()
        Dim data As Integer = SelectUnitOpenWindow.ShowSelectUnitOpenWindow()
        ' Window result 2 sends unit-open parameter 3 and result 1 sends parameter 4, as the log
        ' messages label them; any other result sends nothing.
        If data = 2 Then
            Dim ret As Integer = _CC.DirectIO(CHAN_DI_UNITOPEN, 3, "")
            WriteRetLog("紙幣ユニットオープン={0}", ret)
        ElseIf data = 1 Then
            Dim ret As Integer = _CC.DirectIO(CHAN_DI_UNITOPEN, 4, "")
            WriteRetLog("硬貨ユニットオープン={0}", ret)
        End If
    End Sub

    Private Sub WriteRetLog(msg As String, ParamArray args As Object())
        ' ResultCode is read when this runs, so it must be called right after the command it
        ' reports. Code 114 adds the extended code to the trace.
        If _CC.ResultCode = 114 Then
            Logger.WriteTrace(LOGNAME, msg, args)
            Logger.WriteTrace(LOGNAME, "ResultCodeExtended={0}", _CC.ResultCodeExtended)
        Else
            Logger.WriteTrace(LOGNAME, msg, args)
        End If
    End Sub

    Public Overrides Function GetCapacityLimit() As Dictionary(Of Integer, Integer)
        ' Every denomination defaults to 9999; a device table replaces the whole dictionary. In
        ' both device tables 2000 is 0.
        Dim ret As New Dictionary(Of Integer, Integer) From {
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


        If IsS1000 Then
            '離合機外側(流通釣銭機)
            If My.Settings.S1000_Increase100enCapacity Then
                ' With the setting on, 100 allows 410 and 10 allows 205; with it off the two
                ' values are swapped.
                ret = New Dictionary(Of Integer, Integer) From {
                    {1, 230},
                    {5, 150},
                    {10, 205},
                    {50, 150},
                    {100, 410},
                    {500, 150},
                    {1000, 200},
                    {2000, 0},
                    {5000, 100},
                    {10000, 200}
                }
            Else
                ret = New Dictionary(Of Integer, Integer) From {
                    {1, 230},
                    {5, 150},
                    {10, 410},
                    {50, 150},
                    {100, 205},
                    {500, 150},
                    {1000, 200},
                    {2000, 0},
                    {5000, 100},
                    {10000, 200}
                }
            End If
        ElseIf IsN300 Then
            ret = New Dictionary(Of Integer, Integer) From {
                {1, 160},
                {5, 120},
                {10, 160},
                {50, 120},
                {100, 160},
                {500, 105},
                {1000, 200},
                {2000, 0},
                {5000, 100},
                {10000, 100}
            }
        End If
        Return ret
    End Function

    '精査をする際に必要なステータスビットチェックはs1000の場合のみにしてください
    Public Overrides Async Sub Seisa()
        ' N300 returns at once without raising any event. As an Async Sub, this returns to the
        ' caller at the first Await, so callers learn the outcome only through
        ' SeisaStep1Completed, SeisaCompleted or OnError.
        If IsS1000 Then
            Dim flags As Integer
            Dim cc As New String(" ", 100)
            Dim dioret As Integer
            dioret = _CC.DirectIO(CHAN_DI_STATUSREAD, 128, cc)
            ' Each status character is one hex digit split into two 2-bit fields, and each nonzero
            ' field sets one flag bit. For example, "9" at offset 14 is binary 1001: bits 2-3 give
            ' 2, setting 2048, and bits 0-1 give 1, setting 1024, so flags is 3072.
            If GetStatusBits(cc, 14, 0, 1, 2, 2) <> 0 Then
                flags = flags Or 2048
            End If
            If GetStatusBits(cc, 14, 0, 1, 0, 2) <> 0 Then
                flags = flags Or 1024
            End If
            If GetStatusBits(cc, 14, 1, 1, 0, 2) <> 0 Then
                flags = flags Or 256
            End If
            If GetStatusBits(cc, 14, 1, 1, 2, 2) <> 0 Then
                flags = flags Or 128
            End If
            If GetStatusBits(cc, 30, 0, 1, 2, 2) <> 0 Then
                flags = flags Or 64
            End If
            If GetStatusBits(cc, 30, 0, 1, 0, 2) <> 0 Then
                flags = flags Or 32
            End If
            If GetStatusBits(cc, 30, 1, 1, 2, 2) <> 0 Then
                flags = flags Or 16
            End If
            If GetStatusBits(cc, 30, 1, 1, 0, 2) <> 0 Then
                flags = flags Or 8
            End If
            If GetStatusBits(cc, 30, 2, 1, 2, 2) <> 0 Then
                flags = flags Or 4
            End If
            If GetStatusBits(cc, 30, 2, 1, 0, 2) <> 0 Then
                flags = flags Or 2
            End If

            dioret = _CC.DirectIO(CHAN_DI_BEGIN_AUTOSEISA_MODE, flags, "")
            WriteRetLog("自動精査開始={0}", dioret)
            If dioret = 0 Then
                ' Waits 10 seconds after starting, then reads the status every 3 seconds.
                ' Character 2 is the status and characters 3-5 are the progress.
                Await Task.Delay(10000)
                Dim state As String = ""
                Dim done As Boolean = True
                Dim seisaStep1CompletedFired As Boolean = False
                Dim progress As Integer
                Dim status As Integer
                Do While done
                    Await Task.Delay(3000)
                    dioret = _CC.DirectIO(CHAN_DI_ATSEISA_STATUSREAD, 2, state)
                    WriteRetLog("自動精査状態リード={0}", dioret)
                    If dioret = 0 Then
                        status = CInt(state.Substring(2, 1))
                        progress = CInt(state.Substring(3, 3))
                        Logger.WriteTrace(LOGNAME, "自動精査進捗={0}", progress)
                        If progress = 100 AndAlso Not seisaStep1CompletedFired Then
                            seisaStep1CompletedFired = True
                            RaiseEvent SeisaStep1Completed(Me, EventArgs.Empty)
                        End If

                        Logger.WriteTrace(LOGNAME, "自動精査状態={0}", status)
                        ' Status 0, 3 or 4 ends the loop with a zero result, and a failed read
                        ' ends it with a nonzero result. Polling continues as long as reads
                        ' succeed and the status is any other value.
                        Select Case status
                            Case 0, 3, 4
                                done = False
                        End Select
                    Else
                        done = False
                    End If
                Loop
            End If
            If dioret = 0 Then
                ' dioret holds either the start command's result or the last status read's result,
                ' so a failure at either step reaches the error branch.
                RaiseEvent SeisaCompleted(Me, EventArgs.Empty)
            Else
                ''メッセージ表示に留まらないため
                RaiseOnError(Me, New ErrorEventArgs() With {.Code = ErrorCodeManager.GetMoneyUnitCode(_CC.ResultCode.ToString("D3")), .AdditionalInformation = "自動精査がエラーになりました。"})
            End If
        End If

    End Sub

    ''' <summary>
    ''' 残置設定書き込みコマンド（流通釣銭機用）
    ''' </summary>
    ''' <returns></returns>
    Private Function SSWWrite_BILL(ByVal data As String) As Integer
        ' Parameter 1 selects the bill side. The raw result is returned so
        ' MoneyLinkedResidualWrite can collect failures.
        Dim ret As Integer = _CC.DirectIO(CHAN_DI_SSWSET, 1, data)
        Logger.WriteTrace(LOGNAME, "WriteSSW_BILL {0}", data)
        WriteRetLog("DirectIO(SSWSET,BILL)={0}", ret)
        Return ret

    End Function
    ''' <summary>
    ''' 残置設定書き込みコマンド（貨幣ユニット流通釣銭機用）
    ''' </summary>
    ''' <returns></returns>
    Private Function SSWWrite_COIN(ByVal data As String) As Integer
        ' Parameter 0 selects the coin side; otherwise it works like SSWWrite_BILL.
        Dim ret As Integer = _CC.DirectIO(CHAN_DI_SSWSET, 0, data)
        Logger.WriteTrace(LOGNAME, "WriteSSW_COIN {0}", data)
        WriteRetLog("DirectIO(SSWSET,COIN)={0}", ret)
        Return ret
    End Function

    ''' <summary>
    ''' 残置設定書き込みコマンド(補充のみ)
    ''' </summary>
    ''' <returns></returns>
    Public Function MoneyLinkedResidualWrite() As Boolean
        ' Example: 12345 writes Floor(123.45)=123 as "14,7B", then its last two decimal digits,
        ' 45, as "15,2D". Amounts below 100 write 0 to register 14.
        Dim ret As Integer = 0

        Dim residualAmount As Integer = 0
        Dim registerValue As Integer = 0

        residualAmount = My.Settings.MoneyLinkedResidualAmount
        registerValue = 0

        If residualAmount >= 100 Then
            registerValue = CInt(Math.Floor(residualAmount / 100))
        Else
            registerValue = 0
        End If
        SSWWrite_BILL("14," & registerValue.ToString("X"))
        Dim amountText As String = residualAmount.ToString()
        If amountText.Length >= 2 Then
            registerValue = CInt(amountText.Substring(amountText.Length - 2, 2))
        ElseIf amountText.Length >= 1 Then
            registerValue = CInt(amountText.Substring(amountText.Length - 1, 1))
        Else
            registerValue = 0
        End If
        ' Keeps the most recent nonzero result, so the method returns True only when every write
        ' passed to it returned 0.
        Dim checkResult = Sub(r As Integer)
                              If r <> 0 Then
                                  ret = r
                              End If
                          End Sub
        ' Mode 0 gives the last two digits and mode 1 the hundreds digit, since \ binds tighter
        ' than Mod. For 250 that is 50 ("32") and 2; for 1234 it is 34 and 2, so the thousands
        ' digit is not sent.
        Dim SplitThreshold = Function(num As Integer, mode As Integer)
                                    Select Case mode
                                        Case 0
                                            Return num Mod 100
                                        Case 1
                                            Return num \ 100 Mod 10
                                        Case Else
                                            Return 0
                                    End Select
                                End Function

        checkResult(SSWWrite_BILL("15," & registerValue.ToString("X")))

        '釣銭最小寄枚数設定
        checkResult(SSWWrite_BILL("51," & My.Settings.MoneyLinkedResidualPriority10000.ToString("X")))
        checkResult(SSWWrite_BILL("52," & My.Settings.MoneyLinkedResidualPriority5000.ToString("X")))
        checkResult(SSWWrite_BILL("54," & My.Settings.MoneyLinkedResidualPriority1000.ToString("X")))
        ' Priorities and thresholds come straight from settings and are written in hex.
        checkResult(SSWWrite_BILL("57," & My.Settings.MoneyLinkedResidualThreshold10000.ToString("X")))

        checkResult(SSWWrite_BILL("58," & My.Settings.MoneyLinkedResidualThreshold5000.ToString("X")))
        If IsS1000 Then
            ' S1000 splits the 1000 threshold across registers 60 and 99, and the 100 and 10
            ' thresholds further down across 62/116 and 64/117; N300 writes each whole value to a
            ' single register.
            checkResult(SSWWrite_BILL("60," & SplitThreshold(My.Settings.MoneyLinkedResidualThreshold1000, 0).ToString("X")))
            checkResult(SSWWrite_BILL("99," & SplitThreshold(My.Settings.MoneyLinkedResidualThreshold1000, 1).ToString("X")))
        Else
            checkResult(SSWWrite_BILL("60," & My.Settings.MoneyLinkedResidualThreshold1000.ToString("X")))
        End If

        checkResult(SSWWrite_COIN("38," & My.Settings.MoneyLinkedResidualPriority500.ToString("X")))
        checkResult(SSWWrite_COIN("39," & My.Settings.MoneyLinkedResidualPriority100.ToString("X")))
        checkResult(SSWWrite_COIN("40," & My.Settings.MoneyLinkedResidualPriority50.ToString("X")))
        checkResult(SSWWrite_COIN("41," & My.Settings.MoneyLinkedResidualPriority10.ToString("X")))
        checkResult(SSWWrite_COIN("42," & My.Settings.MoneyLinkedResidualPriority5.ToString("X")))
        checkResult(SSWWrite_COIN("43," & My.Settings.MoneyLinkedResidualPriority1.ToString("X")))

        checkResult(SSWWrite_COIN("61," & My.Settings.MoneyLinkedResidualThreshold500.ToString("X")))
        If IsS1000 Then
            checkResult(SSWWrite_COIN("62," & SplitThreshold(My.Settings.MoneyLinkedResidualThreshold100, 0).ToString("X")))
            checkResult(SSWWrite_COIN("116," & SplitThreshold(My.Settings.MoneyLinkedResidualThreshold100, 1).ToString("X")))
        Else
            checkResult(SSWWrite_COIN("62," & My.Settings.MoneyLinkedResidualThreshold100.ToString("X")))
        End If
        checkResult(SSWWrite_COIN("63," & My.Settings.MoneyLinkedResidualThreshold50.ToString("X")))
        If IsS1000 Then
            checkResult(SSWWrite_COIN("64," & SplitThreshold(My.Settings.MoneyLinkedResidualThreshold10, 0).ToString("X")))
            checkResult(SSWWrite_COIN("117," & SplitThreshold(My.Settings.MoneyLinkedResidualThreshold10, 1).ToString("X")))
        Else
            checkResult(SSWWrite_COIN("64," & My.Settings.MoneyLinkedResidualThreshold10.ToString("X")))
        End If
        checkResult(SSWWrite_COIN("65," & My.Settings.MoneyLinkedResidualThreshold5.ToString("X")))
        checkResult(SSWWrite_COIN("66," & My.Settings.MoneyLinkedResidualThreshold1.ToString("X")))
        Return ret = 0

    End Function
End Class
