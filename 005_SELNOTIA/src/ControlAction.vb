''' <summary>
''' 完了状態クラス
''' </summary>
''' <remarks></remarks>
Public Class CompletedState

    Inherits StateBase

    ''' <summary>
    ''' Set True on entry only for a credit payment whose card the CAT still reports as inserted.
    ''' While it is True, TimerTick neither stops the buzzer nor ends the waiting period. It is
    ''' cleared by CAT_CardRemoved when the CAT setting is not "NEC".
    ''' </summary>
    Private _CardExist As Boolean       'カード挿入中フラグ
    Private _Printed As Boolean         '印刷済みフラグ
    ''' <summary>
    ''' While True, the Back button is ignored and TimerTick skips the timeout path to Init. It is
    ''' set on entry when a card is left in the reader or change is still due. It is cleared by
    ''' TimerTick once the change is out, by MoneyUnit_MoneyRemoved, or by CAT_CardRemoved under the
    ''' "NEC" setting.
    ''' </summary>
    Private _Waiting As Boolean         '待機状態フラグ
    ''' <summary>
    ''' True from the moment a ryoshusho is requested until TimerTick prints it. Until then it
    ''' blocks the Back button and every timeout transition.
    ''' </summary>
    Private _Waiting_Ryoshusho As Boolean   '領収書待機状態フラグ
    ''' <summary>
    ''' Raised by the IssuedRyoshusho event handler. TimerTick consumes it on its next tick, prints
    ''' the ryoshusho, and clears it again.
    ''' </summary>
    Private _CanPrintRyoshusho As Boolean
    ''' <summary>
    ''' Once something has printed and AutoPrintReceipt is off, this is the elapsed-seconds mark at
    ''' which TimerTick leaves for Init. Before printing it tracks elapsed time. Each print adds
    ''' CompletedWindowTimeout, so a print at 12 s with a 30 s timeout gives 42 s.
    ''' </summary>
    Private _PrintedAfterTimeout As Integer
    ''' <summary>
    ''' Reset to True on entry. AutoPrint sets it to False when it has already moved to
    ''' RevenueStampAffix, so the caller's following transition to Init is skipped.
    ''' </summary>
    Private _GoToInit As Boolean
    ''' <summary>
    ''' Set when the state is entered with stateobj 1 or 2. It keeps the Receipt and Ryoshusho
    ''' buttons from printing a second time.
    ''' </summary>
    Private _RevenueStamp As Boolean        '収入印紙貼付処理済フラグ

    Public Sub New()
        ' Registers this state under ControlState.Completed.
        MyBase.New(ControlState.Completed)
    End Sub

    ''' <summary>
    ''' 状態に入るとき
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub EnterState(stateobj As Object)

        '完了画面の設定
        StateBase.WinCon.ShowCompletedWindow()
        ' Closes every window left over from the earlier payment steps, so only the completed
        ' window stays visible.
        StateBase.WinCon.HideProgressWindow()
        StateBase.WinCon.HidePaymentWindow()

        StateBase.WinCon.HideWindow(GetType(PaymentSelectWindow), True)
        StateBase.WinCon.HideWindow(GetType(CreditcardWindow), True)
        StateBase.WinCon.HideWindow(GetType(SignRequiredWindow), True)
        StateBase.WinCon.HideWindow(GetType(MobileInputWindow), True)
        StateBase.WinCon.HideRevenueStampAffixWindow()
        StateBase.WinCon.HideWindow(GetType(ChoosePaymentWindow), True)
        StateBase.WinCon.HideWindow(GetType(ChooseReadValueWindow), True)

        ' Each handler added here is removed in LeaveState. Without that, repeated entries into
        ' this state would stack duplicate handlers on the shared devices.
        AddHandler StateBase.WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        AddHandler StateBase.CAT.CardRemoved, AddressOf CAT_CardRemoved
        AddHandler StateBase.MoneyUnit.MoneyRemoved, AddressOf MoneyUnit_MoneyRemoved
        AddHandler StateBase.Printer.PrintError, AddressOf Printer_PrintError
        AddHandler StateBase.Dataman.IssuedRyoshusho, AddressOf Dataman_IssuedRyoshusho

        '段階取引表示
        DeviceManager.GetStatusDisplay.ShowPaymentCompleted(StateBase.Dataman.SummaryRoomInfo.RoomNumber)

        '待機状態のフラグをたてる
        _CardExist = False         'カード挿入中フラグ
        _Waiting_Ryoshusho = False
        _Waiting = False
        _CanPrintRyoshusho = False

        With Dataman.TransactionData
            ' Chooses the waiting mode and sound by how the payment ended. A credit payment
            ' without signature, mobile code or contactless e-money waits only if the card is
            ' still inserted. A cash payment with change waits until the change is taken. The
            ' other two branches both just play complete.wav.
            If Not .CreditTran Is Nothing AndAlso Not .CreditTran.SignRequired AndAlso Not PaymentMethodUtil.IsMobileCodePayment(.PaymentMethod) AndAlso
               Not PaymentMethodUtil.IsContactlessEmoneyPayment(.PaymentMethod) Then
                If StateBase.CAT.CardExist Then
                    'カードの取り忘れ対策(Completedから出た時に抜き取り検知をONにする)
                    _CardExist = True
                    _Waiting = True
                    StateBase.MoneyUnit.BuzzerOn()
                End If
                Util.PlayMedia(Util.WavPath & "complete.wav")

            ElseIf .ChangedCash > 0 Then
                '現金取引

                'お釣りが残っている場合
                _Waiting = True
                Util.PlayMedia(Util.WavPath & "complete_charge.wav")

                ' BuzzerOn is skipped when buzzer2.wav exists under the wav folder. In that case
                ' _Waiting is still set, but the unit buzzer is not started here.
                If Not IO.File.Exists(Util.AppPath & "wav\buzzer2.wav") Then
                    'お釣りがある間、ブザーを鳴らす(※これは必ず1回は鳴らさないといけない)
                    StateBase.MoneyUnit.BuzzerOn()
                End If
            ElseIf (My.Settings.PrintZeroYenReceipt = False AndAlso .BilledAmount = 0) Then
                Util.PlayMedia(Util.WavPath & "complete.wav")

            Else
                'キャッシュレスで0円精算完了、現金充足による支払い完了
                Util.PlayMedia(Util.WavPath & "complete.wav")
            End If

        End With

        ' The print state is reset before the stateobj cases run, because those cases call
        ' PrintGateTicketAndReceipt. That method sets _Printed and adds to _PrintedAfterTimeout.
        _Printed = False
        _GoToInit = True
        _PrintedAfterTimeout = 0
        _RevenueStamp = False

        'stateobj=1の場合、レシート印刷を行う/stateobj=2の場合、領収書印刷を行う
        Select Case CInt(stateobj)
            Case 1
                _RevenueStamp = True
                PrintGateTicketAndReceipt()
                DelayAction("ReceiptPrinted")

            Case 2
                _RevenueStamp = True
                _Waiting_Ryoshusho = True
                ' The result comes back through Dataman_IssuedRyoshusho. _Waiting_Ryoshusho is set
                ' first, so Back and the timeouts stay blocked until the print is done.
                StateBase.Dataman.IssueRyoshusho()
                DelayAction("RyoshushoPrinting")

        End Select

        'A)完了ボタンのみ(stateobj=0)の場合、レシート印刷を行う
        If CInt(stateobj) = 0 Then
            ' Printing starts immediately when a gate check code or automatic receipts are
            ' configured, or when a ryoshusho cannot be issued. If a revenue stamp is required,
            ' the flow moves to RevenueStampAffix instead of printing. Otherwise the customer
            ' chooses through the window buttons.
            If My.Settings.PrintGateCheckCode OrElse My.Settings.AutoPrintReceipt OrElse StateBase.Dataman.PaymentResult.CanIssueRyoshusho = False Then
                If CheckRevenueStamp() Then
                    '収入印紙に関する設定がONの時は収入印紙についてメッセージを表示してから続行
                    StateBase.TransitState(ControlState.RevenueStampAffix)
                Else
                    PrintGateTicketAndReceipt()
                End If
            Else
                ' In this branch the first two settings are already known to be False. The value
                ' therefore reduces to "zero-yen receipts off and billed amount 0", which marks
                ' the visit as printed so that the Receipt and Ryoshusho buttons do nothing.
                _Printed = (My.Settings.PrintGateCheckCode OrElse My.Settings.AutoPrintReceipt OrElse (My.Settings.PrintZeroYenReceipt = False AndAlso StateBase.Dataman.SummaryRoomInfo.BilledAmount = 0))
            End If
        End If

    End Sub

    ''' <summary>
    ''' 状態を抜けるとき
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub LeaveState()

        'メッセージボックスが出ている場合に閉じる
        StateBase.WinCon.NotifyAction("CompletedAndBack")

        'ブザーを停止
        StateBase.MoneyUnit.BuzzerOff()

        ' These removals mirror the handlers added in EnterState, one for one.
        RemoveHandler StateBase.WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        RemoveHandler StateBase.CAT.CardRemoved, AddressOf CAT_CardRemoved
        RemoveHandler StateBase.MoneyUnit.MoneyRemoved, AddressOf MoneyUnit_MoneyRemoved
        RemoveHandler StateBase.Printer.PrintError, AddressOf Printer_PrintError
        RemoveHandler StateBase.Dataman.IssuedRyoshusho, AddressOf Dataman_IssuedRyoshusho

        '段階取引表示のクリア
        DeviceManager.GetStatusDisplay.Clear()

        '次の状態への遷移をタイマーを使ってずらす
        Util.ExeTimer(1000, Sub() StateBase.WinCon.NotifyAction("MainCheck"))

    End Sub

    ''' <summary>
    ''' ボタンが押された時の処理
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub WinCon_ButtonClicked(sender As Object, e As WindowController.ButtonClickedEventArgs)

        ' Only buttons from CompletedWindow are handled. Receipt and Ryoshusho are accepted once:
        ' they are ignored after a print, or when the state was entered with stateobj 1 or 2.
        If e.WindowName = "CompletedWindow" Then
            If e.ButtonName = "Receipt" AndAlso _Printed = False AndAlso Not _RevenueStamp Then
                'レシートの印刷を行う
                If CheckRevenueStamp() Then
                    StateBase.TransitState(ControlState.RevenueStampAffix)
                Else
                    PrintGateTicketAndReceipt()
                End If
            ElseIf e.ButtonName = "Ryoshusho" AndAlso _Printed = False AndAlso Not _RevenueStamp Then
                If CheckRevenueStamp() Then
                    ' Passes True as the state object, unlike the Receipt path, which passes none.
                    ' This lets RevenueStampAffix tell the two paths apart.
                    StateBase.TransitState(ControlState.RevenueStampAffix, True)
                Else
                    '領収書の印刷を行う
                    _Waiting_Ryoshusho = True
                    ' Printing does not happen here. Dataman_IssuedRyoshusho raises
                    ' _CanPrintRyoshusho, and TimerTick prints on its next tick.
                    StateBase.Dataman.IssueRyoshusho()
                End If
            ElseIf e.ButtonName = "Back" AndAlso Not _Waiting_Ryoshusho AndAlso Not _Waiting Then
                '領収書印刷待機状態中が終わっている場合、初期状態へ遷移
                AutoPrint()

                ' AutoPrint clears _GoToInit when it has just moved to RevenueStampAffix. Checking
                ' it here stops a second transition from overriding that one.
                If _GoToInit Then
                    StateBase.TransitState(ControlState.Init)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' G)領収書(レシート)を提携施設に宛てて発行するように設定している場合(‘PrintGateTickets’が‘true’に設定されている場合)、
    ''' 提携施設に対する領収書を印刷する
    ''' </summary>
    Private Sub CheckGateTicket()
        ' Prints one partner ticket job for every room in RoomInfoList. Callers run it before or
        ' after their own printing, depending on PrintGateTicketFirst.
        If My.Settings.PrintGateTickets Then
            StateBase.Printer.PrintGateHostTicket(StateBase.Dataman.RoomInfoList)
        End If
    End Sub

    ''' <summary>
    ''' 定期処理
    ''' </summary>
    ''' <param name="elapsed">この状態になってから経過した時間</param>
    ''' <remarks></remarks>
    Public Overrides Sub TimerTick(elapsed As TimeSpan)

        ' Runs the deferred ryoshusho print. The order is: gate ticket (if it goes first), credit
        ' slip for a card payment with no signature needed, the ryoshusho, gate ticket (if it goes
        ' last), then a "RyoshushoPrinted" notification to the window.
        If _CanPrintRyoshusho Then
            Dim tran As TransactionData = StateBase.Dataman.TransactionData
            With tran
                Dim isCardPayment = PaymentMethodUtil.IsCardPayment(.PaymentMethod)
                Dim signRequired = (Not .CreditTran Is Nothing AndAlso .CreditTran.SignRequired)

                If My.Settings.PrintGateTicketFirst Then
                    'G)提携施設に対する領収書を印刷する
                    CheckGateTicket()
                End If

                '自動印刷の場合印刷する・「領収書」ボタンを押して印刷をキャンセルした場合も印刷する
                If isCardPayment AndAlso Not signRequired Then
                    StateBase.Printer.PrintCreditReceipt(.CreditTran)
                End If

                ' Marks the visit as printed. Outside auto-print mode it also pushes the Init
                ' deadline out by CompletedWindowTimeout from the current mark.
                _Printed = True
                If Not My.Settings.AutoPrintReceipt Then
                    '自動印刷でない場合、タイムアウトを延長
                    _PrintedAfterTimeout += My.Settings.CompletedWindowTimeout
                End If

                StateBase.Printer.PrintRyoshusho(StateBase.Dataman.SummaryRoomInfo, tran, StateBase.Dataman.RyoshushoInfo)

                If Not My.Settings.PrintGateTicketFirst Then
                    'G)提携施設に対する領収書を印刷する
                    CheckGateTicket()
                End If

                StateBase.WinCon.NotifyAction("RyoshushoPrinted")

                ' Clearing both flags releases the Back button and lets the timeout logic below
                ' run from the next tick.
                _CanPrintRyoshusho = False
                _Waiting_Ryoshusho = False
            End With
        End If

        '待機状態の場合
        If _Waiting Then
            '現金返金中か
            If Not StateBase.MoneyUnit.ChangeExist AndAlso elapsed.TotalSeconds > 5 Then

                'お釣りが全て出終わった場合ブザーを停止(カード取り忘れ防止用のブザーは考慮しない)
                If (_CardExist = False) Then
                    ' The buzzer stops only when no change is left, more than 5 seconds have
                    ' passed since entry, and no card is flagged. With a card still flagged,
                    ' waiting continues until removal is detected.
                    StateBase.MoneyUnit.BuzzerOff()
                    _Waiting = False
                End If
            End If
        Else

            ' Without auto print, an unprinted visit prints automatically at ReceiptButtonTimeout
            ' and then heads to Init. A printed visit leaves at _PrintedAfterTimeout. For example,
            ' with stateobj 1 the print happens at mark 0, so Init follows at
            ' CompletedWindowTimeout seconds.
            Dim gotoInit As Boolean = False
            '自動印刷するか
            If My.Settings.AutoPrintReceipt = False Then
                '印刷を行っていない場合
                If Not _Printed Then
                    ' Keeps the mark equal to elapsed whole seconds while nothing has printed. A
                    ' later print then extends the deadline from roughly the current time, not
                    ' from entry.
                    _PrintedAfterTimeout = elapsed.TotalSeconds
                End If
                If Not _Printed AndAlso elapsed.TotalSeconds >= My.Settings.ReceiptButtonTimeout AndAlso Not _Waiting_Ryoshusho Then
                    'タイムアウトしたら強制印刷
                    AutoPrint()
                    ' AutoPrint may switch to RevenueStampAffix and clear _GoToInit, and the check
                    ' below then skips Init.
                    gotoInit = True
                ElseIf _Printed AndAlso elapsed.TotalSeconds >= _PrintedAfterTimeout AndAlso Not _Waiting_Ryoshusho Then
                    gotoInit = True
                End If
            Else
                ' In auto-print mode printing has already happened on entry, so only
                ' CompletedWindowTimeout and a pending ryoshusho decide when to leave.
                If elapsed.TotalSeconds >= My.Settings.CompletedWindowTimeout AndAlso Not _Waiting_Ryoshusho Then
                    'タイムアウトしたら待機状態終了
                    gotoInit = True
                End If
            End If

            ' The local flag says a timeout was reached. The field says no other transition has
            ' already been made during this state.
            If gotoInit AndAlso _GoToInit Then
                StateBase.TransitState(ControlState.Init)
            End If
        End If

    End Sub

    ''' <summary>
    ''' 自動印刷を行う
    ''' </summary>
    Private Sub AutoPrint()

        ' Does nothing once printed. This makes repeated calls from the Back button and TimerTick
        ' harmless.
        If Not _Printed Then
            '収入印紙貼付を行ってから出力
            If CheckRevenueStamp() Then
                _GoToInit = False
                StateBase.TransitState(ControlState.RevenueStampAffix)
            Else
                '印紙税マーキング処理を行う
                Dim printstamp As Boolean = False
                ' With stamp-duty marking enabled, computes the amount excluding taxes and bath
                ' tax, and sets printstamp when it reaches StampDutyThreshold. For example, billed
                ' 60000, inside tax 5454 and bath tax 300 give 54246, which is then compared with
                ' the threshold.
                If My.Settings.PrintStampDutyMarking Then
                    With Dataman.SummaryRoomInfo
                        Dim totalBathTax = 0
                        Dim tran As TransactionData = Dataman.TransactionData
                        '電子マネー決済の場合印紙税の計算から除外する
                        For Each oi In .Items
                            totalBathTax += oi.BathTax
                        Next
                        ' Only PaymentMethod.none is evaluated. Every other method leaves
                        ' printstamp False.
                        Select Case tran.PaymentMethod
                            Case PaymentMethod.none
                                If .EnabledReducedTax Then
                                    ' With reduced tax enabled, the normal and reduced outside and
                                    ' inside taxes are each subtracted, instead of the combined
                                    ' OutsideTax and InsideTax.
                                    If .BilledAmount - .NormalOutsideTax - .NormalInsideTax - .ReducedOutsideTax - .ReducedInsideTax - totalBathTax >= My.Settings.StampDutyThreshold Then
                                        printstamp = True
                                    End If
                                Else
                                    If .BilledAmount - .OutsideTax - .InsideTax - totalBathTax >= My.Settings.StampDutyThreshold Then
                                        printstamp = True
                                    End If
                                End If
                        End Select
                    End With
                End If

                ' When the threshold is met, the full receipt is printed regardless of the payment
                ' method.
                If printstamp Then
                    PrintGateTicketAndReceipt()
                Else
                    Dim method As PaymentMethod = StateBase.Dataman.TransactionData.PaymentMethod
                    ' excludeReceipt is True unless the method is mobile code or contactless
                    ' e-money. So this branch prints the store receipt only for those two methods.
                    ' The gate ticket and credit slip still follow their own rules.
                    PrintGateTicketAndReceipt(Not PaymentMethodUtil.IsMobileCodePayment(method) AndAlso Not PaymentMethodUtil.IsContactlessEmoneyPayment(method))
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' CAT操作中にカードが取り出されたとき
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CAT_CardRemoved(sender As Object, e As System.EventArgs)

        'MKIの場合のみ
        If My.Settings.CAT <> "NEC" Then
            ' Under any CAT setting other than "NEC", removal only clears the card flag. Waiting
            ' then ends in TimerTick once the change is also out. Under "NEC", waiting and the
            ' buzzer stop at once.
            _CardExist = False
            Return
        End If


        _Waiting = False
        StateBase.MoneyUnit.BuzzerOff()

    End Sub

    ''' <summary>
    ''' 現金処理中に現金が引き抜かれたとき
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub MoneyUnit_MoneyRemoved(sender As Object, e As System.EventArgs)

        ' Taking the money ends waiting and stops the buzzer immediately, even if a card flag is
        ' still set.
        _Waiting = False
        StateBase.MoneyUnit.BuzzerOff()

    End Sub

    ''' <summary>
    ''' プリンタエラーが発生したとき
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Printer_PrintError(sender As Object, e As ReceiptPrinter.PrintErrorEventArgs)

        ' Hands the printer's error code and description to the Error state as a two-element
        ' string array.
        StateBase.TransitState(ControlState.Error, New String() {e.ErrorCode, e.ErrorDescription})

    End Sub

    ''' <summary>
    ''' 領収書発行が完了したとき
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Dataman_IssuedRyoshusho(sender As Object, e As System.EventArgs)

        ' Only raises the flag. Printing runs on the next TimerTick, alongside the rest of the
        ' timeout handling.
        _CanPrintRyoshusho = True

    End Sub

    ''' <summary>
    ''' Prints in a fixed order: gate ticket if it goes first, credit slip, store or summary
    ''' receipt, gate ticket if it goes last. excludeReceipt suppresses only the store receipt. It
    ''' also marks the visit printed and extends the deadline.
    ''' </summary>
    Public Sub PrintGateTicketAndReceipt(Optional excludeReceipt As Boolean = False)

        Dim tran As TransactionData = StateBase.Dataman.TransactionData
        With tran
            Dim isCardPayment = PaymentMethodUtil.IsCardPayment(.PaymentMethod)
            Dim signRequired = (Not .CreditTran Is Nothing AndAlso .CreditTran.SignRequired)

            If My.Settings.PrintGateTicketFirst Then
                'G)提携施設に対する領収書を印刷する
                CheckGateTicket()
            End If

            '自動印刷の場合印刷する・「領収書」ボタンを押して印刷をキャンセルした場合も印刷する
            If isCardPayment AndAlso Not signRequired Then
                ' The credit slip is printed only for card payments with a credit transaction that
                ' does not require a signature.
                StateBase.Printer.PrintCreditReceipt(.CreditTran)
            End If

            ' The deadline is extended on every call. Two prints outside auto-print mode add
            ' CompletedWindowTimeout twice.
            _Printed = True
            If Not My.Settings.AutoPrintReceipt Then
                'タイムアウトを延長
                _PrintedAfterTimeout += My.Settings.CompletedWindowTimeout
            End If

            ' A zero-billed visit gets no receipt while zero-yen receipts are off, whatever
            ' excludeReceipt says. With more than one room, one summary receipt covers all rooms.
            If My.Settings.PrintZeroYenReceipt OrElse StateBase.Dataman.SummaryRoomInfo.BilledAmount <> 0 Then
                If Not excludeReceipt Then
                    '部屋が複数の場合
                    If StateBase.Dataman.RoomInfoList.Count > 1 Then
                        'サマリーレシートを印刷する
                        StateBase.Printer.PrintSummaryReceipt(StateBase.Dataman.SummaryRoomInfo, StateBase.Dataman.RoomInfoList.ToArray, tran)
                    Else
                        '単体にレシートを印刷する
                        StateBase.Printer.PrintReceipt(StateBase.Dataman.SummaryRoomInfo, tran)
                    End If
                End If
            End If

            If Not My.Settings.PrintGateTicketFirst Then
                'G)提携施設に対する領収書を印刷する
                CheckGateTicket()
            End If
        End With

    End Sub

    ''' <summary>
    ''' 収入印紙貼付を行う必要があるか
    ''' </summary>
    ''' <returns></returns>
    Public Function CheckRevenueStamp() As Boolean

        ' Returns True only when stamp-duty marking is off, the method is PaymentMethod.none, and
        ' the billed amount minus taxes and total bath tax reaches StampDutyThreshold. The
        ' arithmetic is the same as in AutoPrint's marking path.
        Dim revenueStamp As Boolean = False
        With Dataman.SummaryRoomInfo
            Dim totalBathTax = 0
            Dim tran As TransactionData = Dataman.TransactionData
            '電子マネー決済の場合印紙税の計算から除外する
            For Each oi In .Items
                totalBathTax += oi.BathTax
            Next

            ' When marking is on, the stamp is handled by printing in AutoPrint, so no affix step
            ' is requested.
            If Not My.Settings.PrintStampDutyMarking Then
                Select Case tran.PaymentMethod
                    Case PaymentMethod.none
                        If .EnabledReducedTax Then
                            If .BilledAmount - .NormalOutsideTax - .NormalInsideTax - .ReducedOutsideTax - .ReducedInsideTax - totalBathTax >= My.Settings.StampDutyThreshold Then
                                revenueStamp = True
                            End If
                        Else
                            If .BilledAmount - .OutsideTax - .InsideTax - totalBathTax >= My.Settings.StampDutyThreshold Then
                                revenueStamp = True
                            End If
                        End If
                End Select
            End If
        End With

        Return revenueStamp

    End Function

    ''' <summary>
    ''' A one-shot timer: it stops itself on the first tick, one second after start, so the named
    ''' action is sent exactly once on the dispatcher thread that created it.
    ''' </summary>
    Public Sub DelayAction(name As String)

        Dim dispatcherTimer As Windows.Threading.DispatcherTimer
        dispatcherTimer = New System.Windows.Threading.DispatcherTimer()
        AddHandler dispatcherTimer.Tick,
            Sub(so, eo)
                dispatcherTimer.Stop()
                StateBase.WinCon.NotifyAction(name)
            End Sub
        dispatcherTimer.Interval = New TimeSpan(0, 0, 0, 1)
        dispatcherTimer.Start()

    End Sub

End Class


''' <summary>
''' 入金確認状態クラス
''' </summary>
''' <remarks></remarks>
Public Class CheckingState

    Inherits StateBase

    ''' <summary>
    ''' Registers this state under ControlState.Checking.
    ''' </summary>
    Public Sub New()
        MyBase.New(ControlState.Checking)
    End Sub

    ''' <summary>
    ''' 状態に入るとき
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub EnterState(stateobj As Object)

        '段階取引表示
        DeviceManager.GetStatusDisplay.ShowPaymentStart(StateBase.Dataman.SummaryRoomInfo.RoomNumber)

        ' The check window is shown before the "Check" action is sent, so the action reaches a
        ' visible window.
        StateBase.WinCon.ShowCheckWindow()
        StateBase.WinCon.NotifyAction("Check")

        AddHandler StateBase.WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked

    End Sub

    ''' <summary>
    ''' 状態を抜けるとき
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub LeaveState()

        StateBase.WinCon.HideCheckWindow()

        RemoveHandler StateBase.WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked

    End Sub

    ''' <summary>
    ''' ボタンが押された時
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub WinCon_ButtonClicked(sender As Object, e As WindowController.ButtonClickedEventArgs)

        ' Continue shows the payment window and then starts cash handling. Cancel shows the abort
        ' on the status display and moves to Aborted.
        If e.WindowName = "CheckWindow" Then
            If e.ButtonName = "Continue" Then
                StateBase.WinCon.ShowPaymentWindow()

                StateBase.TransitState(ControlState.CashStarting)
            ElseIf e.ButtonName = "Cancel" Then
                '段階取引表示
                DeviceManager.GetStatusDisplay.ShowPaymentAbort(StateBase.Dataman.SummaryRoomInfo.RoomNumber)

                StateBase.TransitState(ControlState.Aborted)
            End If
        End If

    End Sub

End Class


''' <summary>
''' クレジットキャンセル処理中状態クラス
''' </summary>
''' <remarks></remarks>
Public Class CreditAbortingState

    Inherits StateBase

    Public Sub New()
        ' This class is registered under ControlState.SwitchingToCash.
        MyBase.New(ControlState.SwitchingToCash)
    End Sub

    ''' <summary>
    ''' 状態に入るとき
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub EnterState(stateobj As Object)

        ' The handler is attached before DisableCard, so the completion event is caught even if
        ' the device raises it right away.
        AddHandler StateBase.CAT.CardDisabled, AddressOf CAT_CardDisabled

        StateBase.CAT.DisableCard()

    End Sub

    ''' <summary>
    ''' 状態を抜けるとき
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub LeaveState()

        RemoveHandler StateBase.CAT.CardDisabled, AddressOf CAT_CardDisabled

        ' Hides the card window on exit, whichever target state CAT_CardDisabled chose.
        StateBase.WinCon.HideWindow(GetType(CreditcardWindow), False)

    End Sub

    ''' <summary>
    ''' カード挿入口無効完了通知
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CAT_CardDisabled(sender As Object, e As System.EventArgs)

        ' TopBack is set by ReadValueState's buttons. True, from PaymentCancel, ends in Aborted.
        ' False, from Back, returns to PaymentSelect.
        If DataManager.GetInstance.TopBack Then
            StateBase.TransitState(ControlState.Aborted)
        Else
            StateBase.TransitState(ControlState.PaymentSelect)
        End If

    End Sub

End Class


''' <summary>
''' クレジットキャンセル処理中状態クラス
''' </summary>
''' <remarks></remarks>
Public Class CreditCancellingState

    Inherits StateBase

    Public Sub New()
        MyBase.New(ControlState.CreditCancelling)
    End Sub

    ''' <summary>
    ''' 状態に入るとき
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub EnterState(stateobj As Object)

        ' A completed cancel and an aborted PIN entry both lead to CreditEjecting through the same
        ' handler.
        AddHandler StateBase.CAT.CancelCompleted, AddressOf CAT_Aborted
        AddHandler StateBase.CAT.PinAborted, AddressOf CAT_Aborted
        AddHandler StateBase.CAT.ExecutionError, AddressOf CAT_Error

        ' 1 aborts the sale, 2 aborts PIN input, 3 runs the operator auto-cancel. Any other value
        ' issues no command, and the state waits for a CAT event.
        Select Case CInt(stateobj)
            Case 1
                'キャンセル
                StateBase.CAT.AbortSales()
            Case 2
                'Pin中止
                StateBase.CAT.AbortPinInput()
            Case 3
                'キャンセル(オペレータによるオートキャンセル)
                StateBase.CAT.AutoCancelSales()
        End Select

    End Sub

    ''' <summary>
    ''' 状態を抜けるとき
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub LeaveState()

        RemoveHandler StateBase.CAT.CancelCompleted, AddressOf CAT_Aborted
        RemoveHandler StateBase.CAT.PinAborted, AddressOf CAT_Aborted
        RemoveHandler StateBase.CAT.ExecutionError, AddressOf CAT_Error

    End Sub

    ''' <summary>
    ''' クレジットキャンセルが終わったとき
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CAT_Aborted(sender As Object, e As EventArgs)
        '排出状態へ遷移
        StateBase.TransitState(ControlState.CreditEjecting)
    End Sub

    ''' <summary>
    ''' エラーが発生した場合
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CAT_Error(sender As Object, e As CatDevice.ErrorEventArgs)

        ' Passes only the CAT error code to the Error state.
        StateBase.TransitState(ControlState.Error, e.Code)

    End Sub

End Class


''' <summary>
''' クレジット完了処理中状態クラス
''' </summary>
''' <remarks></remarks>
Public Class CreditCompletingState

    Inherits StateBase

    Public Sub New()
        MyBase.New(ControlState.CreditCompleting)
    End Sub

    ''' <summary>
    ''' 状態に入るとき
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub EnterState(stateobj As Object)

        ' Handlers are attached before EjectCard, so neither the eject event nor an error can be
        ' missed.
        AddHandler StateBase.CAT.CardEject, AddressOf CAT_CardEject
        AddHandler StateBase.CAT.ExecutionError, AddressOf CAT_Error
        StateBase.CAT.EjectCard()

    End Sub

    ''' <summary>
    ''' 状態を抜けるとき
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub LeaveState()

        RemoveHandler StateBase.CAT.CardEject, AddressOf CAT_CardEject
        RemoveHandler StateBase.CAT.ExecutionError, AddressOf CAT_Error

    End Sub

    ''' <summary>
    ''' カード排出が完了
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CAT_CardEject(sender As Object, e As EventArgs)

        Dim tran As TransactionData = StateBase.Dataman.TransactionData
        With tran

            ' Picks the save routine by the method stored in CreditTran, so CreditTran must
            ' already be set. Contactless e-money is saved as an e-money transaction; everything
            ' else is saved as credit.
            If PaymentMethodUtil.IsContactlessEmoneyPayment(.CreditTran.Method) Then
                StateBase.Dataman.SaveEmoneyTransaction(StateBase.Dataman.TransactionData.CreditTran, tran)
            Else
                StateBase.Dataman.SaveCreditTransaction(StateBase.Dataman.TransactionData.CreditTran, tran)
            End If

            '決済送信は次の状態で行う
            StateBase.TransitState(ControlState.SendPayment)
        End With

    End Sub

    ''' <summary>
    ''' エラーが発生した場合
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CAT_Error(sender As Object, e As CatDevice.ErrorEventArgs)

        StateBase.TransitState(ControlState.Error, e.Code)

    End Sub

End Class

''' <summary>
''' 残額有効化状態(MKI向け)クラス
''' </summary>
''' <remarks></remarks>
Public Class ReadValueState

    Inherits StateBase

    ''' <summary>
    ''' Created and started once in the constructor. It ticks every second for the object's
    ''' lifetime, independent of EnterState and LeaveState.
    ''' </summary>
    Private _Timer As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Set to 5 on entry and decremented each second. It sets how long to delay AbortSales. Cancel
    ''' pressed 2 ticks after entry gives 3000 ms; after 5 or more ticks the delay clamps to 100 ms.
    ''' </summary>
    Private _CancelCount As Integer
    ''' <summary>
    ''' Enabled only for the J_MupsDevice and GCATCOMMDevice types. It is cleared on the first
    ''' button press, so AbortSales is scheduled at most once per entry.
    ''' </summary>
    Private _AbortEnabled As Boolean


    Public Sub New()
        MyBase.New(ControlState.ReadValue)

        _Timer = New System.Windows.Threading.DispatcherTimer()
        _Timer.Interval = New TimeSpan(0, 0, 1)
        _Timer.Start()

        AddHandler _Timer.Tick, AddressOf _TimerTick

    End Sub


    ''' <summary>
    ''' 状態に入るとき
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub EnterState(stateobj As Object)

        AddHandler StateBase.CAT.CancelCompleted, AddressOf CAT_Aborted
        AddHandler StateBase.WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        AddHandler StateBase.CAT.SalesCompleted, AddressOf CAT_SalesResult
        AddHandler StateBase.CAT.ExecutionError, AddressOf CAT_Error

        _AbortEnabled = False
        ' Cleared on entry, so a value from an earlier visit cannot steer CreditAbortingState.
        DataManager.GetInstance.TopBack = False

        With Dataman.TransactionData
            Select Case .PaymentMethod
                Case PaymentMethod.none
                    ' With no payment method chosen, goes straight to Error with application code
                    ' 2000. The handlers registered above are removed in LeaveState.
                    StateBase.TransitState(ControlState.Error, ErrorCodeManager.GetAppErrorCode(2000))
                Case Else

                    'キャンセルボタンをユーザーが押すことにより発生するCancel(Abort)イベントの取り扱いのため
                    Select Case StateBase.CAT.GetType.Name
                        Case "J_MupsDevice", "GCATCOMMDevice"
                            _AbortEnabled = True

                    End Select

                    ' The method is set before ReadValue, and CAT_SalesResult reads it back later.
                    StateBase.CAT.CurrentPaymentMethod = .PaymentMethod
                    StateBase.CAT.ReadValue()
                    StateBase.WinCon.ShowWindow(GetType(CreditcardWindow))
                    ' Processes pending window messages, so the card window can appear before the
                    ' action and sound start.
                    System.Windows.Forms.Application.DoEvents()
                    StateBase.WinCon.NotifyAction("WaitHoldUp1")
                    Util.PlayMedia(Util.WavPath & "credit_operatecat.wav")
                    _CancelCount = 5
            End Select
        End With

    End Sub

    ''' <summary>
    ''' 状態を抜けるとき
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub LeaveState()

        RemoveHandler StateBase.CAT.CancelCompleted, AddressOf CAT_Aborted
        RemoveHandler StateBase.WinCon.ButtonClicked, AddressOf WinCon_ButtonClicked
        RemoveHandler StateBase.CAT.SalesCompleted, AddressOf CAT_SalesResult
        RemoveHandler StateBase.CAT.ExecutionError, AddressOf CAT_Error

    End Sub

    ''' <summary>
    ''' 結果が返ってきたとき
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CAT_SalesResult(sender As Object, e As CatDevice.SalesResultEventArgs)

        Dim ct As New CreditTransactionData
        ct.Method = StateBase.CAT.CurrentPaymentMethod
        ct.TrnDate = Now
        ct.AfterBalance = StateBase.CAT.AfterBalance

        Dim td As New TransactionData
        td.PaymentMethod = StateBase.CAT.CurrentPaymentMethod
        td.CreditTran = ct

        'クレジットカード挿入画面を消す
        StateBase.WinCon.HideWindow(GetType(CreditcardWindow), False)

        ' Hides the card window, then picks the next screen from
        ' ReadValueButtonToChoosePaymentWindow.
        If My.Settings.ReadValueButtonToChoosePaymentWindow Then
            'Moneyボタンを押してからの処理の場合、Moneyアイコン選択画面に移動
            StateBase.TransitState(ControlState.ChoosePaymentMethod)
        Else
            '支払い方法選択画面に遷移
            StateBase.TransitState(ControlState.PaymentSelect)
        End If

    End Sub

    ''' <summary>
    ''' エラーが発生した場合
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CAT_Error(sender As Object, e As CatDevice.ErrorEventArgs)

        ' Non-fatal errors go to CreditError with the code and its extension. Fatal errors go to
        ' Error with the code only.
        If e.IsFatal = False Then
            StateBase.TransitState(ControlState.CreditError, New String() {e.Code, e.CodeExt})
        Else
            StateBase.TransitState(ControlState.Error, e.Code)
        End If

    End Sub
    ''' <summary>
    ''' ReadValueがキャンセルされた時
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CAT_Aborted(sender As Object, e As CatDevice.CancelEventArgs)

        'Cancelした結果残額読み取りだった事を確認
        e.ReadValue = True

        ' With the setting on, CreditEjecting receives an array of the cancel args plus the
        ' follow-up state. Otherwise it receives the args alone.
        If My.Settings.ReadValueButtonToChoosePaymentWindow Then
            'Moneyボタンを押してからの処理の場合、Moneyアイコン選択画面に移動
            StateBase.TransitState(ControlState.CreditEjecting, New Object() {e, ControlState.ChoosePaymentMethod})
        Else
            '状態遷移
            StateBase.TransitState(ControlState.CreditEjecting, e)
        End If

    End Sub

    'ボタンがクリックされた時
    Private Sub WinCon_ButtonClicked(sender As Object, e As WindowController.ButtonClickedEventArgs)
        ' PaymentCancel sets TopBack to True and Back sets it to False. Both schedule the same
        ' delayed AbortSales, and only while _AbortEnabled is set.
        If e.WindowName = "CreditcardWindow" Then
            If e.ButtonName = "PaymentCancel" Then
                DataManager.GetInstance.TopBack = True
                If _AbortEnabled Then
                    _AbortEnabled = False


                    '4s後に中止ボタンが効かなくなる問題発生
                    '最小を100msとする
                    Util.ExeTimer(Math.Max(100, _CancelCount * 1000), Sub() StateBase.CAT.AbortSales())
                End If
            ElseIf (e.ButtonName = "Back") Then
                DataManager.GetInstance.TopBack = False
                If _AbortEnabled Then
                    _AbortEnabled = False

                    '最小を100msとする
                    Util.ExeTimer(Math.Max(100, _CancelCount * 1000), Sub() StateBase.CAT.AbortSales())
                End If
            End If
        End If

    End Sub
    Private Sub _TimerTick(sender As Object, e As EventArgs)
        ' Keeps counting below zero. The Math.Max in the click handler keeps the delay at 100 ms
        ' or more.
        _CancelCount -= 1
    End Sub
End Class

''' <summary>
''' クレジット支払い開始中状態クラス
''' </summary>
''' <remarks></remarks>
Public Class CreditStartingState

    Inherits StateBase

    ''' <summary>
    ''' Set in EnterState, and either passed through Aborting or used for a direct transition.
    ''' </summary>
    Private _ToState As ControlState 'クレジット支払い開始後の遷移先状態

    Public Sub New()
        MyBase.New(ControlState.SwitchingToCredit)
    End Sub

    ''' <summary>
    ''' 状態に入るとき
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub EnterState(stateobj As Object)

        ' Removed in LeaveState, so a money unit failure is handled only while this state is
        ' active.
        AddHandler StateBase.MoneyUnit.OnError, AddressOf MoneyUnit_Error

        ' More than one supported method, a Mobile device, or the "DEMO" CAT setting leads to
        ' method selection. Otherwise the single supported method is stored and the card insert
        ' step follows. This path relies on at least one supported method.
        If StateBase.CAT.GetSupportedPaymentMethods.Length > 1 OrElse StateBase.Mobile IsNot Nothing OrElse My.Settings.CAT = "DEMO" Then
            'クレジットの場合: クレジットが選択されたとき(支払い方法が一つだけではない時イベントが発生する)
            _ToState = ControlState.ChoosePaymentMethod
        Else
            'クレジットの場合: クレジットが選択されたとき(支払い方法が一つだけの時イベントが発生する)
            StateBase.Dataman.TransactionData.PaymentMethod = StateBase.CAT.GetSupportedPaymentMethods().First()
            _ToState = ControlState.CreditInsertCard
        End If

        ' When cash is available, cash intake is aborted first, with _ToState handed over as the
        ' Aborting state's object.
        If StateBase.Dataman.CashAvailable Then
            StateBase.TransitState(ControlState.Aborting, _ToState)
        Else
            StateBase.TransitState(_ToState)
        End If

    End Sub

    ''' <summary>
    ''' 状態を抜けるとき
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub LeaveState()

        RemoveHandler StateBase.MoneyUnit.OnError, AddressOf MoneyUnit_Error

    End Sub

    ''' <summary>
    ''' ユニット障害が発生した場合
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub MoneyUnit_Error(sender As Object, e As MoneyUnit.ErrorEventArgs)

        ' Passes the unit's code and additional information as a two-element string array.
        StateBase.TransitState(ControlState.Error, New String() {e.Code, e.AdditionalInformation})

    End Sub

End Class
