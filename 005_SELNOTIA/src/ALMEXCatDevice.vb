''' <summary>
''' Adapts the generic CatDevice contract to a native EMV credit-terminal library called through
''' P/Invoke, and turns that library's asynchronous callbacks into base-class events. SendSales,
''' AbortSales and ReportSales each fill a marshalled structure and call a native function with a
''' delegate. The native side answers later through the matching callback, which stores the result
''' fields or builds report data and raises SalesCompleted, CancelCompleted, ReportCompleted or an
''' error event. The most recent sale response stays in private fields that the read-only properties
''' expose. GetControl must create the host control before InitMachine or TerminateLibrary runs,
''' because both pass its window handle. A one-second timer started in the constructor drives the
''' card-removal countdown that EjectCard begins.
''' </summary>
Public Class ALMEXCatDevice
    Inherits CatDevice

    'メンバー変数
    Private WithEvents _CAT As DUMMYCatContainer
    ''' <summary>
    ''' Chooses how SendSales splits the charge: True sends price and tax separately, False folds
    ''' the tax into Amount and sends zero tax.
    ''' </summary>
    Private _TaxRequired As Boolean
    ''' <summary>
    ''' Runs for the life of the object and ticks once a second on the dispatcher of the creating
    ''' thread; TimerTick uses it only to advance the card-removal countdown.
    ''' </summary>
    Private _Timer As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Countdown state: -1 means idle, and 0 or more counts ticks since EjectCard called
    ''' StartTimeout.
    ''' </summary>
    Private _TimeoutCount As Integer = -1

#Region "Stractures"

    '構造体定義
    '売上構造体
    Public Structure EMVCREDITDATA
        ''' <summary>
        ''' Field order, types and SizeConst values must match the native record exactly, because it
        ''' is marshalled by value. Resizing or reordering any field shifts every field after it.
        ''' SendSales fills the fields up to InFiller, and EmvCreditCallback reads the fields from
        ''' ResponseCode on.
        ''' </summary>
        Dim AuthType As Integer
        Dim Amount As Integer
        Dim Tax As Integer
        Dim PayType As Integer
        Dim Installments As Integer
        Dim Bouns As Integer
        ''' <summary>
        ''' Fixed-size padding arrays; ByValArray needs exactly SizeConst elements when a structure
        ''' is copied to native memory.
        ''' </summary>
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray,
                                           SizeConst:=128)>
        Dim InFiller() As Byte
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr,
                                           SizeConst:=4)>
        Dim ResponseCode As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr,
                                           SizeConst:=16)>
        Dim ReceiptNo As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr,
                                           SizeConst:=16)>
        Dim SeqNo As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr,
                                           SizeConst:=8)>
        Dim ApprovalCode As String
        Dim ProcessingType As Integer
        Dim nDate As Integer
        Dim nTime As Integer
        Dim Kid As Integer
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr,
                                           SizeConst:=16)>
        Dim CardCode As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr,
                                           SizeConst:=64)>
        Dim CardName As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr,
                                           SizeConst:=32)>
        Dim CardNo As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr,
                                           SizeConst:=8)>
        Dim Expire As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr,
                                           SizeConst:=64)>
        Dim CardHolderName As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr,
                                           SizeConst:=64)>
        Dim TermNo As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr,
                                           SizeConst:=64)>
        Dim StoreName As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr,
                                           SizeConst:=64)>
        Dim StoreTel As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr,
                                           SizeConst:=256)>
        Dim Message As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr,
                                           SizeConst:=64)>
        Dim Aid As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr,
                                           SizeConst:=8)>
        Dim CardSeqNo As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr,
                                           SizeConst:=8)>
        Dim AppCounter As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr,
                                           SizeConst:=32)>
        Dim ApplicationLabel As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr,
                                           SizeConst:=64)>
        Dim NFCLabel As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray,
                                           SizeConst:=928)>
        Dim OutFiller() As Byte
    End Structure

    ''' <summary>
    ''' One per-card-brand total inside a report; EMVREPORTDATA embeds 32 of these inline.
    ''' </summary>
    Public Structure COLLECTDATA
        Dim Kid As Integer
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr,
                                           SizeConst:=16)>
        Dim CardCode As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr,
                                           SizeConst:=64)>
        Dim CardName As String
        Dim SalesCount As Integer
        Dim SalesTotal As Integer
        Dim CancelCount As Integer
        Dim CancelTotal As Integer
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray,
                                           SizeConst:=120)>
        Dim Filler() As Byte
    End Structure

    '締め処理構造体
    Public Structure EMVREPORTDATA
        ''' <summary>
        ''' The caller sets only ReportType. The native side fills the rest, and EmvReportCallback
        ''' reads them.
        ''' </summary>
        Dim ReportType As Integer
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray,
                                           SizeConst:=128)>
        Dim InFiller() As Byte
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr,
                                           SizeConst:=4)>
        Dim ResponseCode As String
        Dim CollectStartDate As Integer
        Dim CollectStartTime As Integer
        Dim CollectEndDate As Integer
        Dim CollectEndTime As Integer
        Dim KidTableCount As Integer
        ''' <summary>
        ''' Inline array sized to EMV_COLLECTDATA_MAX; only the first KidTableCount entries are read
        ''' back.
        ''' </summary>
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray,
                                           SizeConst:=32)>
        Dim CollectData() As COLLECTDATA
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray,
                                           SizeConst:=1024)>
        Dim OutFiller() As Byte
    End Structure

    '操作中断構造体
    Public Structure EMVOPERATIONSTOPDATA
        ''' <summary>
        ''' Only ResponseCode is read, by EmvOperationStopCallback, and only to log a value that is
        ''' not a success.
        ''' </summary>
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr,
                                           SizeConst:=4)>
        Dim ResponseCode As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray,
                                           SizeConst:=1024)>
        Dim OutFiller() As Byte
    End Structure
#End Region

#Region "Const Variables"

    '定数定義
    '取引種別
    Private Const EMV_AUTHTYPE_SETTLEMENT As Integer = 1
    '支払区分
    Private Const EMV_PAYKIND_ONCE As Integer = 10
    Private Const EMV_PAYKIND_BONUS As Integer = 21
    Private Const EMV_PAYKIND_DIVISIONBONUS As Integer = 31
    '処理種別
    Private Const EMV_PROCESSINGTYPE_MS As Integer = 1
    Private Const EMV_PROCESSINGTYPE_IC As Integer = 2
    '締め種別
    Private Const EMV_REPORTTYPE_COLLECTTEMP As Integer = 1
    Private Const EMV_REPORTTYPE_COLLECT As Integer = 2
    '集計データ件数 ＭＡＸ
    Private Const EMV_COLLECTDATA_MAX As Integer = 32

    'エラーコード
    Private Const ECODE_SUCCESS As String = "   "  'センター承認成功
    ''' <summary>
    ''' These codes are compared against ResponseCode in the callbacks' Select Case; the match is
    ''' exact and ordinal, so trailing characters or a different case would fall through to Case
    ''' Else.
    ''' </summary>
    Private Const ECODE_CANCELOK_POS As String = "895"   '顧客操作による取消成功(POS)
    Private Const ECODE_CANCELOK_TERMINAL As String = "L11"   '顧客操作による取消成功(端末)
    Private Const ECODE_CANCELNG As String = "896"   'クレジット取消失敗
    Private Const ECODE_PARAMERR As String = "897"   '引数不正
    Private Const ECODE_INTERNALERR As String = "898" '処理中にエラー
    Private Const ECODE_TIMEOUT As String = "899"
    Private Const ECODE_UNAVAILABLE As String = "L05"   '端末操作不可
    Private Const ECODE_CENTERERROR As String = "L40"   'センター以外の回答
    Private Const ECODE_LOCALERROR As String = "L99"

    ''' <summary>
    ''' Number of one-second ticks after EjectCard before CardRemoved is raised.
    ''' </summary>
    Private Const TIMEOUT_THRESHOLD As Integer = 5

#End Region

    Private Delegate Sub cbEmvInitial(ByVal DisplayId As Integer)
    ''' <summary>
    ''' The delegate instances are held in fields so they are not garbage-collected while the native
    ''' library still holds the function pointers it was given.
    ''' </summary>
    Private _cbEmvInitial As New cbEmvInitial(AddressOf EmvInitialCallback)

    ''' <summary>
    ''' Copies of the most recent request and response. SendSales sets the request part,
    ''' EmvCreditCallback overwrites the response part, and the public properties read them.
    ''' </summary>
    Private _AuthType As Integer
    Private _Amount As Integer
    Private _Tax As Integer
    Private _PayType As Integer
    Private _ResponseCode As String
    Private _ReceiptNo As String
    Private _SeqNo As String
    Private _ApprovalCode As String
    Private _ProcessingType As Integer
    Private _nDate As Integer
    Private _nTime As Integer
    Private _Kid As Integer
    Private _CardCode As String
    Private _CardName As String
    Private _CardNo As String
    Private _Expire As String
    Private _CardHolderName As String
    Private _TermNo As String
    Private _StoreName As String
    Private _StoreTel As String
    Private _Message As String
    Private _Aid As String
    Private _CardSeqNo As String
    Private _AppCounter As String
    Private _ApplicationLabel As String
    Private _NFCLabel As String

    ''' <summary>
    ''' Declare Auto picks the platform character set, which also governs how the ByValTStr fields
    ''' are marshalled.
    ''' </summary>
    Private Declare Auto Function EmvInitial Lib "almexemv.dll" (ByVal hWnd As IntPtr, ByVal callback As cbEmvInitial, ByVal lpvoid As IntPtr) As Boolean
    Private Declare Auto Function EmvFinal Lib "almexemv.dll" (ByVal hWnd As IntPtr, ByVal callback As cbEmvInitial) As Boolean
    Private Delegate Sub cbEmvCredit(ByRef EmvCreditData As EMVCREDITDATA)
    Private _cbEmvCredit As New cbEmvCredit(AddressOf EmvCreditCallback)
    ''' <summary>
    ''' Returns at once with a Boolean that only says whether the request was accepted; the sale
    ''' result arrives later in EmvCreditCallback.
    ''' </summary>
    Private Declare Auto Function EmvCredit Lib "almexemv.dll" (ByRef EmvCreditData As EMVCREDITDATA, ByVal callback As cbEmvCredit) As Boolean
    Private Delegate Sub cbEmvOperationStop(ByRef EmvOperationStopData As EMVOPERATIONSTOPDATA)
    Private _cbEmvOperationStop As New cbEmvOperationStop(AddressOf EmvOperationStopCallback)
    Private Declare Auto Function EmvOperationStop Lib "almexemv.dll" (ByRef EmvOperationStopData As EMVOPERATIONSTOPDATA, ByVal callback As cbEmvOperationStop) As Boolean
    Private Delegate Sub cbEmvReport(ByRef EmvReportData As EMVREPORTDATA)
    Private _cbEmvReport As New cbEmvReport(AddressOf EmvReportCallback)
    Private Declare Auto Function EmvReport Lib "almexemv.dll" (ByRef EmvReportData As EMVREPORTDATA, ByVal callback As cbEmvReport) As Boolean

    ''' <summary>
    ''' The handler is attached after Start, which is harmless because the first tick comes one
    ''' interval later on the dispatcher loop.
    ''' </summary>
    Public Sub New()
        _Timer = New System.Windows.Threading.DispatcherTimer
        _Timer.Interval = New TimeSpan(0, 0, 1)
        _Timer.Start()
        AddHandler _Timer.Tick, AddressOf TimerTick
    End Sub


    ''' <summary>
    ''' Creates the host control lazily and returns the same instance after that; InitMachine and
    ''' TerminateLibrary depend on its handle.
    ''' </summary>
    Public Overrides Function GetControl() As System.Windows.Forms.Control
        If _CAT Is Nothing Then
            _CAT = New DUMMYCatContainer
        End If
        Return _CAT
    End Function

    ''' <summary>
    ''' No native work happens here; it only marks a card as present for the base class.
    ''' </summary>
    Public Overrides Sub InitLibrary()
        CardExist = True
    End Sub

    Public Overrides Sub InitMachine()
        ' Passes the host control's window handle and the initial callback; success raises
        ' Initialized, and refusal raises a fatal error with the code mapped from "INIT".
        If EmvInitial(_CAT.Handle, _cbEmvInitial, New IntPtr(1)) Then
            RaiseInitialized(Me, EventArgs.Empty)
        Else
            Dim args As New ErrorEventArgs()
            args.Code = ErrorCodeManager.GetCreditTerminalCode("INIT")
            args.IsFatal = True
            RaiseError(Me, args)
        End If
    End Sub

    Public Overrides Sub TerminateLibrary()
        ' Unregisters with the same handle and delegate that InitMachine passed; the return value
        ' is ignored.
        EmvFinal(_CAT.Handle, _cbEmvInitial)
    End Sub

    ''' <summary>
    ''' Forwards each display id pushed by the native library to listeners as DisplayIdChanged.
    ''' </summary>
    Private Sub EmvInitialCallback(ByVal DisplayId As Integer)
        Logger.WriteTrace("ALMEXCAT", "DisplayId=" & DisplayId.ToString)
        RaiseDisplayIdChanged(Me, New DisplayIdEevntArgs() With {.DisplayId = DisplayId})
    End Sub

    ''' <summary>
    ''' Starts one single-payment settlement on the terminal. For example, with price 1000 and tax
    ''' 100 and _TaxRequired False, Amount becomes 1100 and Tax 0; with _TaxRequired True they stay
    ''' 1000 and 100.
    ''' </summary>
    Public Overrides Sub SendSales(ByVal price As Integer, ByVal tax As Integer)
        Logger.WriteTrace("ALMEXCAT", NameOf(SendSales))
        Dim EmvCreditData As New EMVCREDITDATA
        EmvCreditData.AuthType = EMV_AUTHTYPE_SETTLEMENT
        EmvCreditData.PayType = EMV_PAYKIND_ONCE
        If _TaxRequired Then
            EmvCreditData.Amount = price
            EmvCreditData.Tax = tax
        Else
            EmvCreditData.Amount = price + tax
            EmvCreditData.Tax = 0
        End If
        ' The request values are saved before the call, so ChargeAmount and TransactionType
        ' reflect this sale even if no callback ever arrives.
        _AuthType = EmvCreditData.AuthType
        _PayType = EmvCreditData.PayType
        _Amount = EmvCreditData.Amount
        _Tax = EmvCreditData.Tax
        ' Only a refused call is handled here, and it raises "CreditAbort"; every later outcome is
        ' reported by EmvCreditCallback.
        If Not EmvCredit(EmvCreditData, _cbEmvCredit) Then
            Logger.WriteTrace("ALMEXCAT", $"{NameOf(SendSales)} Failed")
            Dim args As New ErrorEventArgs()
            args.Code = "CreditAbort"
            RaiseError(Me, args)
        End If
    End Sub

    ''' <summary>
    ''' Copies every response field before it branches, so the properties show this response even
    ''' when it was an error.
    ''' </summary>
    Private Sub EmvCreditCallback(ByRef EmvCreditdata As EMVCREDITDATA)
        _ResponseCode = EmvCreditdata.ResponseCode
        _ReceiptNo = EmvCreditdata.ReceiptNo
        _SeqNo = EmvCreditdata.SeqNo
        _ApprovalCode = EmvCreditdata.ApprovalCode
        _ProcessingType = EmvCreditdata.ProcessingType
        _nDate = EmvCreditdata.nDate
        _nTime = EmvCreditdata.nTime
        _Kid = EmvCreditdata.Kid
        _CardCode = EmvCreditdata.CardCode
        _CardName = EmvCreditdata.CardName
        _CardNo = EmvCreditdata.CardNo
        _Expire = EmvCreditdata.Expire
        _CardHolderName = EmvCreditdata.CardHolderName
        _TermNo = EmvCreditdata.TermNo
        _StoreName = EmvCreditdata.StoreName
        _StoreTel = EmvCreditdata.StoreTel
        _Message = EmvCreditdata.Message
        _Aid = EmvCreditdata.Aid
        _CardSeqNo = EmvCreditdata.CardSeqNo
        _AppCounter = EmvCreditdata.AppCounter
        _ApplicationLabel = EmvCreditdata.ApplicationLabel
        _NFCLabel = EmvCreditdata.NFCLabel
        Logger.WriteTrace("ALMEXCAT", "SendSales Res:" & _ResponseCode)

        ' Success raises SalesCompleted. The internal-error code asks for a retry. The
        ' parameter-error, unavailable, "L20" and "L30" codes abort. The cancel codes, timeout,
        ' "L10" and the local-error code all count as a customer cancel. The center-error code is
        ' fatal with a mapped code.
        Select Case _ResponseCode
            Case ECODE_SUCCESS
                Logger.WriteTrace("ALMEXCAT", "ReceiptNo=" & _ReceiptNo)
                Logger.WriteTrace("ALMEXCAT", "SeqNo=" & _SeqNo)
                Logger.WriteTrace("ALMEXCAT", "ApprovalCode=" & _ApprovalCode)
                Logger.WriteTrace("ALMEXCAT", "ProcessingType=" & _ProcessingType.ToString)
                Logger.WriteTrace("ALMEXCAT", "Date=" & _nDate.ToString("D8"))
                Logger.WriteTrace("ALMEXCAT", "Time=" & _nTime.ToString("D8"))
                Logger.WriteTrace("ALMEXCAT", "Kid=" & _Kid.ToString)
                Logger.WriteTrace("ALMEXCAT", "CardCode=" & _CardCode)
                Logger.WriteTrace("ALMEXCAT", "CardName=" & _CardName)
                ' Logs only the last four characters of the card number and masks the expiry
                ' completely.
                Logger.WriteTrace("ALMEXCAT", "CardNo=" & MaskForLog(_CardNo, 4))
                Logger.WriteTrace("ALMEXCAT", "Expire=" & MaskForLog(_Expire, 0))
                Logger.WriteTrace("ALMEXCAT", "CardHolderName=" & _CardHolderName)
                Logger.WriteTrace("ALMEXCAT", "TermNo=" & _TermNo)
                Logger.WriteTrace("ALMEXCAT", "StoreName=" & _StoreName)
                Logger.WriteTrace("ALMEXCAT", "StoreTel=" & _StoreTel)
                Logger.WriteTrace("ALMEXCAT", "Message=" & _Message)
                Logger.WriteTrace("ALMEXCAT", "Aid=" & _Aid)
                Logger.WriteTrace("ALMEXCAT", "CardSeqNo=" & _CardSeqNo)
                Logger.WriteTrace("ALMEXCAT", "AppCounter=" & _AppCounter)
                Logger.WriteTrace("ALMEXCAT", "ApplicationLabel=" & _ApplicationLabel)
                Logger.WriteTrace("ALMEXCAT", "NFCLabel=" & _NFCLabel)
                Dim args As New SalesResultEventArgs()
                args.CancelRequested = False
                RaiseSalesCompleted(Me, args)
            ' This is the only branch that raises the retry code "CreditAbortOrRetry" instead of a
            ' plain abort.
            Case ECODE_INTERNALERR
                '再試行要求
                Dim args As New ErrorEventArgs()
                args.Code = "CreditAbortOrRetry"
                RaiseError(Me, args)
            Case ECODE_PARAMERR
                Dim args As New ErrorEventArgs()
                args.Code = "CreditAbort"
                RaiseError(Me, args)
            Case ECODE_CANCELOK_POS, ECODE_CANCELOK_TERMINAL
                RaiseCancelCompleted(Me, New CancelEventArgs)
            Case ECODE_UNAVAILABLE
                Dim args As New ErrorEventArgs()
                args.Code = "CreditAbort"
                RaiseError(Me, args)
            Case ECODE_TIMEOUT, "L10"
                '顧客操作確定結果
                RaiseCancelCompleted(Me, New CancelEventArgs)
            ' Only this branch and the InitMachine failure set IsFatal.
            Case ECODE_CENTERERROR
                Dim args As New ErrorEventArgs()
                args.Code = ErrorCodeManager.GetCreditTerminalCode(_ResponseCode)
                args.IsFatal = True
                RaiseError(Me, args)
            Case ECODE_LOCALERROR
                RaiseCancelCompleted(Me, New CancelEventArgs)
            Case "L20", "L30"
                'IC,MSの組み合わせが不正です
                Dim args As New ErrorEventArgs()
                args.Code = "CreditAbort"
                RaiseError(Me, args)
            Case Else
                ' The pattern is not anchored, so any C or G followed by two more characters
                ' anywhere in the code counts as a center error. Codes that do not match go to
                ' ErrorCodeManager for mapping.
                Dim errorRegex As New System.Text.RegularExpressions.Regex("[CG]..")
                If errorRegex.Match(_ResponseCode).Success Then
                    Dim args As New ErrorEventArgs()
                    args.Code = "CreditCenterError"
                    RaiseError(Me, args)
                Else
                    Dim args As New ErrorEventArgs()
                    'system error
                    args.Code = ErrorCodeManager.GetCreditTerminalCode(_ResponseCode)
                    RaiseError(Me, args)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Replaces all but the last visibleCount characters with '*'. For example, a 16-character
    ''' value with visibleCount 4 gives 12 asterisks plus the final four. A negative count is
    ''' clamped to 0, a count above the length shows the whole value, and Nothing or an empty value
    ''' is returned as is.
    ''' </summary>
    Private Shared Function MaskForLog(ByVal value As String, ByVal visibleCount As Integer) As String
        If String.IsNullOrEmpty(value) Then Return value
        Dim visible As Integer = Math.Min(Math.Max(visibleCount, 0), value.Length)
        Return New String("*"c, value.Length - visible) & value.Substring(value.Length - visible)
    End Function

    ''' <summary>
    ''' Makes no native call; it reports success at once with the response fields left unchanged.
    ''' </summary>
    Public Overrides Sub ReadValue()
        Dim egs As New SalesResultEventArgs()
        egs.CancelRequested = False
        RaiseSalesCompleted(Me, egs)
    End Sub

    ''' <summary>
    ''' Asks the terminal to stop the current operation. Only a refused call is answered here, with
    ''' CancelCompleted; an accepted stop is answered in EmvOperationStopCallback.
    ''' </summary>
    Public Overrides Sub AbortSales()
        Logger.WriteTrace("ALMEXCAT", NameOf(AbortSales))
        Dim EmvOperationStopData As New EMVOPERATIONSTOPDATA
        If Not EmvOperationStop(EmvOperationStopData, _cbEmvOperationStop) Then
            Logger.WriteTrace("ALMEXCAT", $"{NameOf(AbortSales)} Failed")
            RaiseCancelCompleted(Me, New CancelEventArgs)
        End If
    End Sub


    ''' <summary>
    ''' Raises no event. Listeners see the stop only through events raised elsewhere, such as the
    ''' cancel cases of EmvCreditCallback.
    ''' </summary>
    Private Sub EmvOperationStopCallback(ByRef EmvOperationStopData As EMVOPERATIONSTOPDATA)
        Dim ResponseCode As String
        ResponseCode = EmvOperationStopData.ResponseCode
        Select Case ResponseCode
            Case ECODE_SUCCESS
            Case Else
                Logger.WriteTrace("ALMEXCAT", "AbortSales Res:" & EmvOperationStopData.ResponseCode)
        End Select
    End Sub

    ''' <summary>
    ''' EnableCard, DisableCard and CheckCard make no native calls; each answers at once with its
    ''' event, and CheckCard always reports that no PIN is needed.
    ''' </summary>
    Public Overrides Sub EnableCard()
        RaiseCardSet(Me, EventArgs.Empty)
    End Sub

    Public Overrides Sub DisableCard()
        RaiseCardDisabled(Me, EventArgs.Empty)
    End Sub

    Public Overrides Sub CheckCard()
        Dim args As New CardInfoEventArgs()
        args.PinRequired = False
        RaiseCardInfo(Me, args)
    End Sub

    ''' <summary>
    ''' Reports a completed cancel without contacting the terminal.
    ''' </summary>
    Public Overrides Sub AutoCancelSales()
        RaiseCancelCompleted(Me, New CancelEventArgs)
    End Sub

    ''' <summary>
    ''' The terminal gives no removal signal, so ejecting starts a countdown that TimerTick turns
    ''' into CardRemoved.
    ''' </summary>
    Public Overrides Sub EjectCard()
        RaiseCardEject(Me, EventArgs.Empty)
        StartTimeout()
    End Sub

    ''' <summary>
    ''' Calling this again while a countdown runs starts it over from zero.
    ''' </summary>
    Private Sub StartTimeout()
        _TimeoutCount = 0
    End Sub

    Private Sub StopTimeout()
        _TimeoutCount = -1
    End Sub

    ''' <summary>
    ''' Counts a tick only while a countdown is active. With TIMEOUT_THRESHOLD 5, the fifth tick
    ''' after StartTimeout reaches 5, resets the count to -1 and returns True once, so CardRemoved
    ''' fires about five seconds after EjectCard.
    ''' </summary>
    Private Function CheckTimeout() As Boolean
        If _TimeoutCount >= 0 Then
            _TimeoutCount += 1
            If _TimeoutCount >= TIMEOUT_THRESHOLD Then
                _TimeoutCount = -1
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Runs every second; it raises CardRemoved only on the tick where CheckTimeout reports that
    ''' the countdown has ended.
    ''' </summary>
    Private Sub TimerTick(sender As Object, e As EventArgs)
        If CheckTimeout() Then
            StopTimeout()
            RaiseCardRemoved(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' The terminal handles PIN entry itself, so these PIN-pad overrides do nothing.
    ''' </summary>
    Public Overrides Sub AbortPinInput()
    End Sub

    Public Overrides Sub EnablePinPad()
    End Sub

    Public Overrides Sub DisablePinPad()
    End Sub

    Public Overrides ReadOnly Property AuthNo As String
        Get
            Return _ApprovalCode
        End Get
    End Property

    ''' <summary>
    ''' Returns the amount sent in the last SendSales, which includes the tax when _TaxRequired is
    ''' False.
    ''' </summary>
    Public Overrides ReadOnly Property ChargeAmount As Integer
        Get
            Return _Amount
        End Get
    End Property

    Public Overrides ReadOnly Property CompanyName As String
        Get
            Return _CardName
        End Get
    End Property

    ''' <summary>
    ''' Removes every "/" from the stored expiry, so two digit groups separated by a slash become
    ''' four plain digits.
    ''' </summary>
    Public Overrides ReadOnly Property Expiration As String
        Get
            Return _Expire.Replace("/", "")

        End Get
    End Property

    Public Overrides ReadOnly Property MemberCode As String
        Get
            Return _CardNo
        End Get
    End Property

    Public Overrides ReadOnly Property SequenceNo As String
        Get
            Return _SeqNo
        End Get
    End Property

    ''' <summary>
    ''' Left-pads with zeros to at least five characters: "42" becomes "00042", and longer values
    ''' are unchanged.
    ''' </summary>
    Public Overrides ReadOnly Property SlipNo As String
        Get
            Return _ReceiptNo.PadLeft(5, "0"c)
        End Get
    End Property

    Public Overrides ReadOnly Property TerminalNo As String
        Get
            Return _TermNo

        End Get
    End Property

    ''' <summary>
    ''' Returns the fixed sales label only for the settlement type that SendSales always sets; any
    ''' other value gives Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property TransactionType As String
        Get
            Select Case _AuthType
                Case EMV_AUTHTYPE_SETTLEMENT
                    Return "売上"
            End Select
            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property TrnDate As Date
        Get
            ' Pads the date to 8 digits and the time to 6 and parses the pair as yyyyMMddHHmmss;
            ' for example, nTime 93005 becomes "093005", or 09:30:05. A value that does not form a
            ' valid date throws FormatException.
            Return Date.ParseExact(String.Format("{0:D8}{1:D6}", _nDate, _nTime), "yyyyMMddHHmmss", Nothing)
        End Get
    End Property

    Public Overrides ReadOnly Property KID As String
        Get
            ' Zero-pads to three digits: Kid 7 becomes "007".
            Return _Kid.ToString("D3")
        End Get
    End Property

    Public Overrides ReadOnly Property ProductDiv As String
        Get
            ' The product division is fixed and does not depend on the card or the response.
            Return "0000"
        End Get
    End Property

    Public Overrides ReadOnly Property MerchantName As String
        Get
            Return _StoreName
        End Get
    End Property

    Public Overrides ReadOnly Property MerchantTelNo As String
        Get
            Return _StoreTel
        End Get
    End Property

    Public Overrides ReadOnly Property Inform1 As String
        Get
            ' Splits the terminal message at line feeds into at most three parts; any further line
            ' feeds stay inside the third part. For example, "a", "b", "c", "d" joined by line
            ' feeds gives "a", "b" and then "c" and "d" still joined. A message with no line feed
            ' comes back whole as the first part.
            Dim items() As String = _Message.Split({ControlChars.Lf}, 3)
            If items.Length >= 1 Then
                Return items(0)
            Else
                Return ""
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property Inform2 As String
        Get
            ' A second part exists only when the message holds at least one line feed; otherwise
            ' the result is an empty string.
            Dim items() As String = _Message.Split({ControlChars.Lf}, 3)
            If items.Length >= 2 Then
                Return items(1)
            Else
                Return ""
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property Inform3 As String
        Get
            ' The third part holds everything after the second line feed, including any further
            ' line feeds.
            Dim items() As String = _Message.Split({ControlChars.Lf}, 3)
            If items.Length >= 3 Then
                Return items(2)
            Else
                Return ""
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property CardSeqNo As String
        Get
            Return _CardSeqNo
        End Get
    End Property

    Public Overrides ReadOnly Property ATC As String
        Get
            Return _AppCounter
        End Get
    End Property

    Public Overrides ReadOnly Property AID As String
        Get
            Return _Aid
        End Get
    End Property

    Public Overrides ReadOnly Property ApplicationLabel As String
        Get
            Return _ApplicationLabel
        End Get
    End Property

    Public Overrides ReadOnly Property NFCLabel As String
        Get
            Return _NFCLabel
        End Get
    End Property

    ''' <summary>
    ''' Tells the base class that this device can produce sales reports through ReportSales.
    ''' </summary>
    Public Overrides ReadOnly Property IsSupportCollect() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Requests a report of the type the caller passes. The result arrives in EmvReportCallback,
    ''' and a refused call raises an error mapped from "RPRT".
    ''' </summary>
    Public Overrides Sub ReportSales(ByVal reporttype As Integer)
        Logger.WriteTrace("ALMEXCAT", NameOf(ReportSales))
        Dim EmvReportData As New EMVREPORTDATA
        ' The value is passed through unchanged; the class defines constants 1 and 2 for interim
        ' and final collection but does not check the value against them.
        EmvReportData.ReportType = reporttype
        '締め情報取得
        Dim iSetSize As Integer = Runtime.InteropServices.Marshal.SizeOf(GetType(EMVREPORTDATA))
        Dim ReportPtr As IntPtr = IntPtr.Zero
        Try
            ReportPtr = Runtime.InteropServices.Marshal.AllocHGlobal(iSetSize)
            Runtime.InteropServices.Marshal.StructureToPtr(EmvReportData, ReportPtr, False)
            If Not EmvReport(EmvReportData, _cbEmvReport) Then
                Logger.WriteTrace("ALMEXCAT", $"{NameOf(ReportSales)} Failed")
                Dim args As New ErrorEventArgs()
                args.Code = ErrorCodeManager.GetCreditTerminalCode("RPRT")
                RaiseError(Me, args)
            End If
        Finally
            ' Frees the unmanaged block whether EmvReport returns or throws; the Zero check covers
            ' an AllocHGlobal failure that left ReportPtr unset.
            If Not (ReportPtr = IntPtr.Zero) Then
                Runtime.InteropServices.Marshal.FreeHGlobal(ReportPtr)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' On success, converts the native report into one CATSalesReportData and raises
    ''' ReportCompleted; any other code raises an error mapped from the response code.
    ''' </summary>
    Private Sub EmvReportCallback(ByRef EmvReportData As EMVREPORTDATA)
        Dim ResponseCode As String
        ResponseCode = EmvReportData.ResponseCode
        Select Case ResponseCode
            Case ECODE_SUCCESS
                Dim reportData As New DataManager.CATSalesReportData
                reportData.ReportType = EmvReportData.ReportType
                ' A date of zero means the terminal gave no boundary, so the current time stands
                ' in. Otherwise the date and time combine as in TrnDate, for example 8 plus 6
                ' digits parsed as yyyyMMddHHmmss.
                If EmvReportData.CollectStartDate = 0 Then
                    reportData.CollectStart = Date.Now
                Else
                    reportData.CollectStart = Date.ParseExact(String.Format("{0:D8}{1:D6}", EmvReportData.CollectStartDate, EmvReportData.CollectStartTime), "yyyyMMddHHmmss", Nothing)
                End If
                If EmvReportData.CollectEndDate = 0 Then
                    reportData.CollectEnd = Date.Now
                Else
                    reportData.CollectEnd = Date.ParseExact(String.Format("{0:D8}{1:D6}", EmvReportData.CollectEndDate, EmvReportData.CollectEndTime), "yyyyMMddHHmmss", Nothing)
                End If
                reportData.KidTableCount = EmvReportData.KidTableCount
                reportData.CollectDatas = New List(Of DataManager.CATCollectData)
                ' Reads the first KidTableCount entries, so the count must lie between 0 and the
                ' 32-entry array size; a count of 0 leaves CollectDatas as an empty list.
                For i = 1 To EmvReportData.KidTableCount
                    Dim collectData As COLLECTDATA = EmvReportData.CollectData(i - 1)
                    Dim cc As New DataManager.CATCollectData
                    cc.Kid = collectData.Kid
                    cc.CardCode = collectData.CardCode
                    cc.CardName = collectData.CardName
                    ' Only the sales count and total are copied; the cancel count and total in
                    ' each entry are not carried over.
                    cc.SalesCount = collectData.SalesCount
                    cc.SalesTotal = collectData.SalesTotal
                    reportData.CollectDatas.Add(cc)
                Next
                Dim args As New ReportEventArgs()
                ' The event carries an array holding this single report.
                args.ReportData = New DataManager.CATSalesReportData() {reportData}
                RaiseReportCompleted(Me, args)
            Case Else
                Logger.WriteTrace("ALMEXCAT", "ReportSales Res:" & EmvReportData.ResponseCode)
                Dim args As New ErrorEventArgs()
                args.Code = ErrorCodeManager.GetCreditTerminalCode(EmvReportData.ResponseCode)
                RaiseError(Me, args)
        End Select
    End Sub

    ''' <summary>
    ''' Returns False for every code.
    ''' </summary>
    Public Overrides Function GetContactHelpDesc(ByVal code As Integer) As Boolean
        Return False
    End Function


End Class
