''' <summary>
''' Adapts a card-settlement control, hosted in an NECCatContainer, to the CatDevice contract. The
''' public overrides send asynchronous requests to that control, and the handlers for its events
''' turn the status it reports into the base class's Raise events or into error events. Requests
''' that wait for a reply arm a one-second DispatcherTimer countdown through StartTimeout, and the
''' matching completion handler disarms it with StopTimeout; if no reply comes in time, a timeout
''' error is raised. GetControl must be called before any other member, since it creates the
''' container that every request and property uses. CheckCard's reply decides how SendSales sends
''' the item code and tax.
''' </summary>
Public Class NECCatDevice
    Inherits CatDevice

    Private WithEvents _CAT As NECCatContainer
    Const CARD_CREDIT As Int16 = 1
    Const CARD_DEBIT As Int16 = 2

    ''' <summary>
    ''' Passed to TerminalError when the countdown expires, and when the control reports a nonzero
    ''' pSendError; both are looked up like any terminal code.
    ''' </summary>
    Const ECODE_TIMEOUT As String = "3370"
    Const ECODE_SENDERROR As String = "3340"
    ''' <summary>
    ''' Number of timer ticks before a pending request counts as timed out; at one tick per second
    ''' this is about 260 seconds.
    ''' </summary>
    Const TIMEOUT_THRESHOLD As Integer = 260

    ''' <summary>
    ''' Set by every SendSales and cleared by CheckCard, so the first sale after a card check sends
    ''' retry flag "0" and any repeat sends "1".
    ''' </summary>
    Private _Retry As Boolean
    ''' <summary>
    ''' Ticks since the pending request was sent; -1 means nothing is being timed.
    ''' </summary>
    Private _TimeoutCount As Integer = -1
    ''' <summary>
    ''' Taken from the company data reply, together with _TaxRequired; they decide the item code and
    ''' tax split in SendSales.
    ''' </summary>
    Private _ItemCodeRequired As Boolean
    Private _TaxRequired As Boolean
    Private _Timer As New System.Windows.Threading.DispatcherTimer

    Public Sub New()
        ' The timer runs for the device's whole life; ticks only count while a countdown is armed,
        ' so an idle device ticks with no effect.
        _Timer.Interval = New TimeSpan(0, 0, 1)
        _Timer.Start()
        AddHandler _Timer.Tick, AddressOf TimerTick
    End Sub

    Public Overrides Function GetControl() As Control
        ' Created once; later calls return the same instance, so the WithEvents handlers stay
        ' attached to it.
        If _CAT Is Nothing Then _CAT = New NECCatContainer
        Return _CAT
    End Function

    Public Overrides Sub InitLibrary()
        _CAT.mOpen()
    End Sub

    Public Overrides Sub InitMachine()
        ' Armed before the request so that a missing OnInitial reply ends as a timeout error.
        StartTimeout()
        _CAT.mInitial()
    End Sub

    Public Overrides Sub TerminateLibrary()
        _CAT.mClose()
    End Sub

    Public Overrides Sub EnableCard()
        ' A new card session starts with no sale sent; only the credit card type is enabled.
        SalesSent = False
        _CAT.mIDCardEnable(CARD_CREDIT)
    End Sub

    Public Overrides Sub DisableCard()
        _CAT.mIDCardDisable()
    End Sub

    Public Overrides Sub EjectCard()
        _CAT.mIDCardEject(0)
    End Sub

    Public Overrides Sub CheckCard()
        StartTimeout()
        ' The reply arrives in _CAT_OnGetCompanyData, which stores the item code and tax flags
        ' that SendSales needs.
        _CAT.mGetCompanyData()
        _Retry = False
    End Sub

    ''' <summary>
    ''' Example: price 1000 and tax 100 send amount 1000 with tax 100 when tax is required
    ''' separately, otherwise amount 1100 with tax 0; a configured CreditItemCode of 25 is sent as
    ''' "0025", or "0000" when no item code is required.
    ''' </summary>
    Public Overrides Sub SendSales(price As Integer, tax As Integer)
        StartTimeout()
        SalesSent = True
        Dim retry As String
        If _Retry Then
            retry = "1"
        Else
            retry = "0"
        End If
        ' Any later call before the next CheckCard is sent as a retry.
        _Retry = True

        Dim itemCode As String = "0000"
        If _ItemCodeRequired Then itemCode = My.Settings.CreditItemCode.ToString("D4")

        Dim amount As Integer
        Dim Atax As Integer
        If _TaxRequired Then
            amount = price
            Atax = tax
        Else
            amount = price + tax
            Atax = 0
        End If

        _CAT.mSaleCredit(retry, itemCode, Atax, amount)
    End Sub

    Public Overrides Sub EnablePinPad()
        Dim res As Short
        ' The result code is only logged; the OnPinPadEnable event reports the outcome.
        res = _CAT.mPinPadEnable()
        Logger.WriteTrace("NECCAT", "EnablePinPad ({0})", res)
    End Sub

    Public Overrides Sub DisablePinPad()
        Dim res As Short
        res = _CAT.mPinPadDisable()
        Logger.WriteTrace("NECCAT", "DisablePinPad ({0})", res)
    End Sub

    Public Overrides Sub ReadValue()
        ' Reports the sale as completed at once, with no cancel request and no call to the
        ' terminal.
        RaiseSalesCompleted(Me, New SalesResultEventArgs With {.CancelRequested = False})
    End Sub

    Public Overrides Sub AbortSales()
        StartTimeout()
        Logger.WriteTrace("NECCAT", "SaleStop")
        ' Confirmed by _CAT_OnSaleStop, which reports it through the PIN-abort event.
        _CAT.mSaleStop()
    End Sub

    Public Overrides Sub AutoCancelSales()
        StartTimeout()
        Logger.WriteTrace("NECCAT", "AutoCancel")
        ' The result arrives in _CAT_OnAutoCancel.
        _CAT.mAutoCancel("1")
    End Sub

    Public Overrides Sub AbortPinInput()
        StartTimeout()
        Logger.WriteTrace("NECCAT", "AnsyoReInputStop")
        _CAT.mAnsyoReInputStop("1")
    End Sub

    Private Sub _CAT_OnAnsyoReInputStop(sender As Object, e As EventArgs) Handles _CAT.OnAnsyoReInputStop
        StopTimeout()
        Logger.WriteTrace("NECCAT", "Pin Aborted")
        RaisePinAborted(Me, System.EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' A sale stop is reported through the same PinAborted event as an aborted PIN re-entry.
    ''' </summary>
    Private Sub _CAT_OnSaleStop(sender As Object, e As EventArgs) Handles _CAT.OnSaleStop
        StopTimeout()
        Logger.WriteTrace("NECCAT", "Sales Stopped")
        RaisePinAborted(Me, System.EventArgs.Empty)
    End Sub

#Region "読込機の動作処理"

    Private Sub _CAT_OnIDCardDisable(sender As Object, e As EventArgs) Handles _CAT.OnIDCardDisable
        Logger.WriteTrace("NECCAT", "Card Disabled")
        RaiseCardDisabled(Me, System.EventArgs.Empty)
    End Sub

    Private Sub _CAT_OnIDCardEnable(sender As Object, e As EventArgs) Handles _CAT.OnIDCardEnable
        Logger.WriteTrace("NECCAT", "Card Enabled (err={0})", _CAT.pIDCardError)
        ' Zero means success. For a nonzero value, fatality uses the decimal range check while the
        ' lookup key is the same value in hex, e.g. 16 becomes "0010" and is fatal because it lies
        ' in 1..25.
        If _CAT.pIDCardError = 0 Then
            RaiseCardEnabled(Me, System.EventArgs.Empty)
        Else
            RaiseError(Me, New CatDevice.ErrorEventArgs With {.IsFatal = IsReaderAlarm(_CAT.pIDCardError), .Code = ErrorCodeManager.GetCreditReaderCode(_CAT.pIDCardError.ToString("X4"))})
        End If

    End Sub

    Private Sub _CAT_OnIDCardRead(sender As Object, e As AxCARDSETTLELib._DCardSettleEvents_OnIDCardReadEvent) Handles _CAT.OnIDCardRead
        Logger.WriteTrace("NECCAT", "Card Read (err={0})", _CAT.pIDCardError)
        If _CAT.pIDCardError <> 0 Then
            ReaderError(_CAT.pIDCardError)
        Else
            RaiseCardSet(Me, System.EventArgs.Empty)
        End If
        ' Set even when the read reported an error.
        CardExist = True
    End Sub

    Private Sub _CAT_OnIDCardEject(sender As Object, e As EventArgs) Handles _CAT.OnIDCardEject
        Logger.WriteTrace("NECCAT", "Card Ejected (err={0})", _CAT.pIDCardError)

        If _CAT.pIDCardError <> 0 Then
            ReaderError(_CAT.pIDCardError)
        Else
            RaiseCardEject(Me, System.EventArgs.Empty)
        End If
    End Sub

    Private Sub _CAT_OnIDCardTakeOut(sender As Object, e As EventArgs) Handles _CAT.OnIDCardTakeOut
        Logger.WriteTrace("NECCAT", "Card Taken (err={0})", _CAT.pIDCardError)
        If _CAT.pIDCardError <> 0 Then
            ReaderError(_CAT.pIDCardError)
        Else
            RaiseCardRemoved(Me, System.EventArgs.Empty)
        End If
        ' Cleared whether or not the removal reported an error.
        CardExist = False
    End Sub

#End Region

#Region "電子リファレンスの処理"

    Private Sub _CAT_OnInitial(sender As Object, e As EventArgs) Handles _CAT.OnInitial
        StopTimeout()
        Logger.WriteTrace("NECCAT", "Init (send={0}, card={1}, err={2})", _CAT.pSendError, _CAT.pIDCardError, _CAT.pErrorCode)

        ' Checked in order: send error, then card reader error, then the terminal error string;
        ' initialization is reported only when all three are clear.
        If _CAT.pSendError <> 0 Then
            TerminalError(ECODE_SENDERROR)
        ElseIf _CAT.pIDCardError <> 0 Then
            ReaderError(_CAT.pIDCardError)
        ElseIf _CAT.pErrorCode.Trim <> "" Then
            TerminalError(_CAT.pErrorCode)
        Else
            RaiseInitialized(Me, System.EventArgs.Empty)
        End If
        ' Card presence is reset after initialization whatever the outcome.
        CardExist = False
    End Sub

#End Region

#Region "クレジット処理"

    Private Sub _CAT_OnGetCompanyData(sender As Object, e As AxCARDSETTLELib._DCardSettleEvents_OnGetCompanyDataEvent) Handles _CAT.OnGetCompanyData
        StopTimeout()

        Logger.WriteTrace("NECCAT", "Get CompanyData (暗証番号={0}, アイテムコード={1}, 消費税={2}, 送信エラー={3}, エラー=""{4}"")",
                          e.ansyouYo, e.itemCodeYo, e.taxYo, _CAT.pSendError.ToString("x4"), _CAT.pErrorCode)

        ' Stored before the error checks, so the flags change even when the reply carries an
        ' error.
        _ItemCodeRequired = (e.itemCodeYo = 1)
        _TaxRequired = (e.taxYo = 1)
        If _CAT.pSendError <> 0 Then
            TerminalError(ECODE_SENDERROR)
        ElseIf _CAT.pErrorCode.Trim <> "" Then
            TerminalError(_CAT.pErrorCode)
        Else
            RaiseCardInfo(Me, New CatDevice.CardInfoEventArgs With {.PinRequired = (e.ansyouYo = 1)})
        End If
    End Sub

    Private Sub _CAT_OnSaleCredit(sender As Object, e As AxCARDSETTLELib._DCardSettleEvents_OnSaleCreditEvent) Handles _CAT.OnSaleCredit
        StopTimeout()
        ' Priority is send error, then center code (pInfoxErrorCode), then terminal code; the
        ' first one found decides the result.
        If _CAT.pSendError <> 0 Then
            Logger.Write("NECCAT", "SaleCredit SendError")
            TerminalError(ECODE_SENDERROR)
        ElseIf _CAT.pInfoxErrorCode.Trim <> "" Then
            Logger.Write("NECCAT", "SaleCredit Center Error {0}", _CAT.pInfoxErrorCode)
            CenterError(_CAT.pInfoxErrorCode)
        ElseIf _CAT.pErrorCode.Trim <> "" Then
            ' A terminal code ending in "740" still counts as a completed sale and is logged as a
            ' full journal; UpdateRequested is left unchanged on this path.
            If _CAT.pErrorCode.Trim.EndsWith("740") Then
                Logger.Write("NECCAT", "SaleCredit Completed (Journal Full)")
                RaiseSalesCompleted(Me, New CatDevice.SalesResultEventArgs With {.CancelRequested = (e.autoCancelYo = 1)})
            Else
                Logger.Write("NECCAT", "SaleCredit Error {0}", _CAT.pErrorCode)
                TerminalError(_CAT.pErrorCode)
            End If
        Else
            Logger.Write("NECCAT", "SaleCredit Completed")
            ' Set only on a clean completion, from the autoDLLYo flag.
            UpdateRequested = (e.autoDLLYo = 1)
            RaiseSalesCompleted(Me, New CatDevice.SalesResultEventArgs With {.CancelRequested = (e.autoCancelYo = 1)})
        End If
    End Sub

    Private Sub _CAT_OnAutoCancel(sender As Object, e As AxCARDSETTLELib._DCardSettleEvents_OnAutoCancelEvent) Handles _CAT.OnAutoCancel
        StopTimeout()
        ' Same priority as for a sale, but without the "740" exception, so any terminal code is an
        ' error here.
        If _CAT.pSendError <> 0 Then
            Logger.WriteTrace("NECCAT", "AutoCancel SendError")
            TerminalError(ECODE_SENDERROR)
        ElseIf _CAT.pInfoxErrorCode.Trim <> "" Then
            Logger.WriteTrace("NECCAT", "AutoCancel CenterError {0}", _CAT.pInfoxErrorCode)
            CenterError(_CAT.pInfoxErrorCode)
        ElseIf _CAT.pErrorCode.Trim <> "" Then
            Logger.WriteTrace("NECCAT", "AutoCancel Error {0}", _CAT.pErrorCode)
            TerminalError(_CAT.pErrorCode)
        Else
            Logger.WriteTrace("NECCAT", "AutoCancel Completed")
            RaiseCancelCompleted(Me, System.EventArgs.Empty)
        End If
    End Sub

    Private Sub _CAT_OnPinPadChange(sender As Object, e As AxCARDSETTLELib._DCardSettleEvents_OnPinPadChangeEvent) Handles _CAT.OnPinPadChange
        Logger.WriteTrace("NECCAT", "PIN chars={0}", e.figures)
        ' Passes on only the number of digits entered, never the digits.
        RaisePinPadInput(Me, New CatDevice.PinPadInputEventArgs With {.Count = e.figures})
    End Sub

    Private Sub _CAT_OnPinPadFix(sender As Object, e As EventArgs) Handles _CAT.OnPinPadFix
        Logger.WriteTrace("NECCAT", "PIN Finish")
        RaisePinPadInputFinished(Me, System.EventArgs.Empty)
    End Sub

    Private Sub _CAT_OnPinPadEnable(sender As Object, e As AxCARDSETTLELib._DCardSettleEvents_OnPinPadEnableEvent) Handles _CAT.OnPinPadEnable
        RaisePinPadEnabled(Me, System.EventArgs.Empty)
    End Sub

    Private Sub _CAT_OnPinPadDisable(sender As Object, e As AxCARDSETTLELib._DCardSettleEvents_OnPinPadDisableEvent) Handles _CAT.OnPinPadDisable
        RaisePinPadDisabled(Me, System.EventArgs.Empty)
    End Sub

#End Region

#Region "Timeout Management"

    Private Sub StartTimeout()
        _TimeoutCount = 0
    End Sub

    Private Sub StopTimeout()
        _TimeoutCount = -1
    End Sub

    ''' <summary>
    ''' Called once per tick. Example: after StartTimeout, tick 10 logs "Timer 10 secs" and tick 260
    ''' disarms the countdown and returns True, so the timeout error is raised once and later ticks
    ''' do nothing until the next StartTimeout.
    ''' </summary>
    Private Function CheckTimeout() As Boolean
        If _TimeoutCount >= 0 Then
            _TimeoutCount += 1
            If _TimeoutCount Mod 10 = 0 Then Logger.WriteTrace("NECCAT", "Timer {0} secs", _TimeoutCount)
            If _TimeoutCount >= TIMEOUT_THRESHOLD Then
                Logger.WriteTrace("NECCAT", "Timer Timed out")
                _TimeoutCount = -1
                Return True
            End If
        End If
        Return False
    End Function

    Private Sub TimerTick(sender As Object, e As EventArgs)
        If CheckTimeout() Then
            TerminalError(ECODE_TIMEOUT)
        End If
    End Sub

#End Region

#Region "エラーの処理"

    Private Sub ReaderError(code As Int16)
        'エラーコードはどうやら10進で渡される
        RaiseError(Me, New CatDevice.ErrorEventArgs With {
                                       .Code = ErrorCodeManager.GetCreditReaderCode(code.ToString("X4")),
                                       .IsFatal = IsReaderAlarm(code)})
    End Sub

    Private Sub CenterError(code As String)
        Dim PinRetry As Boolean = False
        ' Only "G42", after trimming, asks for the PIN to be entered again.
        If code.Trim = "G42" Then
            PinRetry = True
        End If
        RaiseError(Me, New CatDevice.ErrorEventArgs With {
                                       .Code = ErrorCodeManager.GetCreditCenterCode(code),
                                       .IsFatal = IsCenterAlarm(code),
                                       .PinRetryRequied = PinRetry})
    End Sub

    Private Sub TerminalError(code As String)
        RaiseError(Me, New CatDevice.ErrorEventArgs With {
                                       .Code = ErrorCodeManager.GetCreditTerminalCode(code),
                                       .IsFatal = IsTerminalAlarm(code)})
    End Sub

    Private Shared Function IsReaderAlarm(code As Int16) As Boolean
        Return (1 <= code) AndAlso (code <= 25)
    End Function

    Private Shared Function IsCenterAlarm(code As String) As Boolean
        ' Fatal when the trimmed code starts with M, N, L or T or equals one of the six listed D
        ' codes; e.g. "D12" is fatal and "D13" is not.
        code = code.Trim
        If (code.StartsWith("M") OrElse _
            code.StartsWith("N") OrElse _
            code.StartsWith("L") OrElse _
            code.StartsWith("T") OrElse _
            code = "D12" OrElse _
            code = "D20" OrElse _
            code = "D33" OrElse _
            code = "D35" OrElse _
            code = "D36" OrElse _
            code = "D56") Then
            Return (True)
        Else
            Return (False)
        End If
    End Function

    Private Shared Function IsTerminalAlarm(code As String) As Boolean
        code = code.Trim
        ' Codes ending in 740, 731, 732, 733 or 760 are not fatal; any other is, including both
        ' constants above, since "3370" and "3340" end in none of them.
        If code.EndsWith("740") Then
            Return False
        ElseIf code.EndsWith("731") OrElse _
               code.EndsWith("732") OrElse _
               code.EndsWith("733") OrElse _
               code.EndsWith("760") Then
            Return False
        Else
            Return True
        End If
    End Function

#End Region

    Public Overrides ReadOnly Property AuthNo As String
        Get
            ' This and the properties below read the control on each access; nothing is cached
            ' here.
            Return _CAT.pSyoninNo
        End Get
    End Property

    Public Overrides ReadOnly Property ChargeAmount As Integer
        Get
            Return _CAT.pTotalKingaku
        End Get
    End Property

    Public Overrides ReadOnly Property CompanyName As String
        Get
            Return _CAT.pCardCompanyName
        End Get
    End Property

    Public Overrides ReadOnly Property Expiration As String
        Get
            Return _CAT.pYukoKigen
        End Get
    End Property

    Public Overrides ReadOnly Property MemberCode As String
        Get
            Return _CAT.pKaiinNo
        End Get
    End Property

    Public Overrides ReadOnly Property SequenceNo As String
        Get
            Return _CAT.pSyoriTsuban
        End Get
    End Property

    Public Overrides ReadOnly Property SlipNo As String
        Get
            Return _CAT.pDenpyoNo
        End Get
    End Property

    Public Overrides ReadOnly Property TerminalNo As String
        Get
            Return _CAT.pTerminalNo
        End Get
    End Property

    Public Overrides ReadOnly Property TransactionType As String
        Get
            Return _CAT.pTorihikiNaiyo
        End Get
    End Property

    Public Overrides ReadOnly Property TrnDate As Date
        Get
            ' pUsedDate must match yyMMddHHmmss exactly, twelve digits; any other form makes
            ' ParseExact throw a FormatException.
            Return Date.ParseExact(_CAT.pUsedDate, "yyMMddHHmmss", Nothing)
        End Get
    End Property

    Public Overrides ReadOnly Property KID As String
        Get
            Return _CAT.pCardKid
        End Get
    End Property

    Public Overrides ReadOnly Property ProductDiv As String
        Get
            Return _CAT.pItemCode
        End Get
    End Property

    Public Overrides Function GetContactHelpDesc(code As Integer) As Boolean
        ' Returns False for every code.
        Return False
    End Function

End Class
