''' <summary>
''' G-CAT (Panasonic) 決済端末。端末とはCOMポート (GCATCOMMPort, ハードフロー GCATCOMMHW) 上の
''' 通信コントロール (AxGCATCOMMLib.AxGCATCOMM) を介して電文をやりとりする。
''' 要求は mSend で送り、応答電文は OnReceive で受け取って ReceiveData で解析する。
''' 
''' 要求電文: 1-2 レコード区分 "10"、3-4 支払方法 (PaymentMethod の値)、5-6 取引種別、7-14 金額、15-22 税
''' 応答電文: 1-2 レコード区分、3 業務種別 (端末が扱ったサービス: PaymentService の値を16進1桁)、4-5 取引種別、17- エラーステータス、21-22 取引結果、
'''           24以降 伝票項目 (タブ区切り: 伝票番号, 承認番号, カード会社, 会員番号, 有効期限,
'''           端末番号, 通番, 金額, 取引日時 yyyyMMddHHmmss)
''' </summary>
Public Class GCATCOMMDevice
    Inherits CatDevice

    Private Const LOGNAME As String = "GCAT"

    '取引種別
    Private Const TRN_INIT As String = "00"
    Private Const TRN_SALES As String = "01"
    Private Const TRN_CANCEL As String = "02"
    Private Const TRN_READVALUE As String = "03"
    Private Const TRN_REPRINT As String = "04"
    Private Const TRN_ABORT As String = "09"

    ''' <summary>
    ''' 承認モード。CATParams にモード名があればそれ、なければ MultiPayment。ReceiveData が応答の解析に使う。
    ''' </summary>
    Public Shared AuthorizeMode As CreditAcceptanceMode = CreditAcceptanceMode.MultiPayment

    Private WithEvents _CAT As AxGCATCOMMLib.AxGCATCOMM
    ''' <summary>
    ''' _Types starts empty, so GetSupportedPaymentMethods returns an empty array until InitLibrary
    ''' has run.
    ''' </summary>
    Private _Types As PaymentMethod() = New PaymentMethod() {}
    Private _Rcv As New ReceiveData
    ''' <summary>
    ''' A reply is read according to the most recently sent kind, so a Send issued before the
    ''' previous reply arrives makes that reply be read as the new kind.
    ''' </summary>
    Private _Trn As String
    ''' <summary>
    ''' Each send except an abort clears these fields, so after an abort the slip fields of the
    ''' aborted sale stay readable.
    ''' </summary>
    Private _Fields As String() = New String() {}
    ''' <summary>
    ''' _Amount keeps price plus tax from the last SendSales, and AutoCancelSales cancels that
    ''' total.
    ''' </summary>
    Private _Amount As Integer

    Public Overrides ReadOnly Property CapRePrint As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The ActiveX control is created lazily here, and InitLibrary uses _CAT with no null check, so
    ''' GetControl has to run first.
    ''' </summary>
    Public Overrides Function GetControl() As Control
        If _CAT Is Nothing Then
            _CAT = New AxGCATCOMMLib.AxGCATCOMM
        End If
        Return _CAT
    End Function

    ''' <summary>
    ''' CATParams はカンマ区切り。支払方法名は対応支払方法、承認モード名は AuthorizeMode になる。
    ''' </summary>
    Public Overrides Sub InitLibrary()
        Dim list As New List(Of PaymentMethod)
        ' Each CATParams entry is tried as a CreditAcceptanceMode name and then as a PaymentMethod
        ' name, case-insensitively, and a later mode name overrides an earlier one. For example,
        ' "Credit,MultiPayment,Suica" gives MultiPayment and {CreditCard, TransitIC}. IsNumeric
        ' rejects numeric entries such as "2", which Enum.TryParse would otherwise accept.
        For Each m In My.Settings.CATParams.Split(",")
            Dim mode As CreditAcceptanceMode
            Dim pm As PaymentMethod
            If [Enum].TryParse(m.Trim, True, mode) AndAlso Not IsNumeric(m) Then
                AuthorizeMode = mode
            ElseIf [Enum].TryParse(m.Trim, True, pm) AndAlso Not IsNumeric(m) Then
                list.Add(pm)
            Else
                Logger.WriteTrace(LOGNAME, "Invalid type name: {0}", m)
            End If
        Next
        If list.Count = 0 Then
            list.Add(PaymentMethod.CreditCard)
        End If
        _Types = list.ToArray

        _CAT.PortNo = My.Settings.GCATCOMMPort
        _CAT.HWFlow = My.Settings.GCATCOMMHW
        ' The result of mOpen is only logged, and no error event is raised here.
        Dim ret = _CAT.mOpen()
        Logger.WriteGCATLog(LOGNAME, "mOpen COM{0} HW={1} ret={2}", False, My.Settings.GCATCOMMPort, My.Settings.GCATCOMMHW, ret)
    End Sub

    Public Overrides Sub TerminateLibrary()
        If _CAT IsNot Nothing Then
            _CAT.mClose()
        End If
    End Sub

    Public Overrides Sub InitMachine()
        Send(TRN_INIT, 0, 0)
    End Sub

    ''' <summary>
    ''' The terminal handles the card itself, so enabled and set are raised at once, and SalesSent
    ''' is reset for the new sale.
    ''' </summary>
    Public Overrides Sub EnableCard()
        SalesSent = False
        RaiseCardEnabled(Me, EventArgs.Empty)
        RaiseCardSet(Me, EventArgs.Empty)
    End Sub

    Public Overrides Sub DisableCard()
        RaiseCardDisabled(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' カードは端末が扱うので、排出はすぐに完了する。
    ''' </summary>
    Public Overrides Sub EjectCard()
        RaiseCardEject(Me, EventArgs.Empty)
        RaiseCardRemoved(Me, EventArgs.Empty)
    End Sub

    Public Overrides Sub CheckCard()
        RaiseCardInfo(Me, New CardInfoEventArgs With {.PinRequired = False})
    End Sub

    Public Overrides Sub SendSales(price As Integer, tax As Integer)
        SalesSent = True
        CanGetRecentPaymentMethod = True
        _Amount = price + tax
        Send(TRN_SALES, price, tax)
    End Sub

    Public Overrides Sub ReadValue()
        Send(TRN_READVALUE, 0, 0)
    End Sub

    Public Overrides Sub AbortSales()
        Send(TRN_ABORT, 0, 0)
    End Sub

    Public Overrides Sub AutoCancelSales()
        Send(TRN_CANCEL, _Amount, 0)
    End Sub

    Public Overrides Sub AbortPinInput()
        Send(TRN_ABORT, 0, 0)
    End Sub

    ''' <summary>
    ''' 暗証番号は端末で入力するので、画面側のピンパッドはない。
    ''' </summary>
    Public Overrides Sub EnablePinPad()
        RaisePinPadEnabled(Me, EventArgs.Empty)
    End Sub

    Public Overrides Sub DisablePinPad()
        RaisePinPadDisabled(Me, EventArgs.Empty)
    End Sub

    Public Overrides Sub RePrint()
        CanGetRecentPaymentMethod = True
        Send(TRN_REPRINT, 0, 0)
    End Sub

    Public Overrides Function GetSupportedPaymentMethods() As PaymentMethod()
        Return _Types
    End Function

    Public Overrides Function GetReprintControl() As System.Windows.Controls.UserControl
        Return New GCATCOMMReprintControl()
    End Function

    Private Sub Send(trn As String, price As Integer, tax As Integer)
        _Trn = trn
        If trn <> TRN_ABORT Then _Fields = New String() {}
        ' The request is "10", the method in two digits, the kind, and then price and tax in eight
        ' digits each; for example, CreditCard with a sale of 1000 and tax of 100 gives "10" "02"
        ' "01" "00001000" "00000100". A value above 99,999,999 widens its field.
        Dim data = "10" & CInt(CurrentPaymentMethod).ToString("D2") & trn & price.ToString("D8") & tax.ToString("D8")
        Logger.WriteGCATLog(LOGNAME, "SEND {0}", False, data)
        Dim ret = _CAT.mSend(data)
        ' A nonzero mSend result is raised as a fatal error, but _Trn has already been set to this
        ' kind.
        If ret <> 0 Then
            RaiseError(Me, New ErrorEventArgs With {.Code = ErrorCodeManager.GetCreditTerminalCode(ret.ToString), .IsFatal = True})
        End If
    End Sub

    ''' <summary>
    ''' 応答電文。エラーステータスがすべて0 (承認モードが MultiPayment 以外では取引結果も "00") なら成功。
    ''' </summary>
    Private Sub _CAT_OnReceive(sender As Object, e As AxGCATCOMMLib._DGCATCOMMEvents_OnReceiveEvent) Handles _CAT.OnReceive
        Logger.WriteGCATLog(LOGNAME, "RECV {0}", False, e.rcvBuff)
        _Rcv.Update(e.rcvBuff)
        ' The reply is ok when ErrorStatus is non-empty and made only of '0' characters; for
        ' example, "0000" passes, while "0010" and "" fail. In MultiPayment mode TorihikiKekka is
        ' not checked.
        Dim ok = _Rcv.ErrorStatus <> "" AndAlso _Rcv.ErrorStatus.Trim("0"c) = "" AndAlso
            (AuthorizeMode = CreditAcceptanceMode.MultiPayment OrElse _Rcv.TorihikiKekka = "00")

        Select Case _Trn
            Case TRN_INIT
                If ok Then
                    RaiseInitialized(Me, EventArgs.Empty)
                Else
                    RaiseError(Me, New ErrorEventArgs With {.Code = ErrorCodeManager.GetCreditTerminalCode("INIT"), .IsFatal = True, .DetailedInfo = _Rcv.ErrorMessage})
                End If
            Case TRN_ABORT
                ' The reply to an abort is reported as a completed cancel, whether or not it is
                ' ok.
                RaiseCancelCompleted(Me, New CancelEventArgs With {.CancelType = CancelType.Cancel})
            Case Else
                ' Any successful reply other than init or abort, including read-value, reprint and
                ' cancel, raises SalesCompleted.
                If ok Then
                    _Fields = ReceiveData.MidSafe(e.rcvBuff, 24, e.rcvBuff.Length).Split(vbTab)
                    ' マルチ決済は端末が選んだサービス (業務種別) の支払方法に置き換える (J_MupsDevice と同じ)
                    Dim s As Integer
                    ' For MultiIF, the hex digit for the business type goes through PaymentService
                    ' to the PaymentMethod of the same name; for example, "A" gives 10 (Emvcl),
                    ' then ContactlessEmv (16). A digit that is not defined leaves MultiIF, and a
                    ' PaymentService name with no matching PaymentMethod name makes Enum.Parse
                    ' throw.
                    If CurrentPaymentMethod = PaymentMethod.MultiIF AndAlso Integer.TryParse(ReceiveData.MidSafe(e.rcvBuff, 3, 1), Globalization.NumberStyles.HexNumber, Nothing, s) AndAlso
                        [Enum].IsDefined(GetType(PaymentService), s) Then
                        CurrentPaymentMethod = [Enum].Parse(GetType(PaymentMethod), [Enum].GetName(GetType(PaymentService), s), True)
                    End If
                    RaiseSalesCompleted(Me, New SalesResultEventArgs With {.Succeeded = True})
                ElseIf _Trn = TRN_CANCEL Then
                    ' A failed cancel is shown as a cancel with an error, not raised as a device
                    ' error.
                    RaiseCancelCompleted(Me, New CancelEventArgs With {.CancelType = CancelType.ShowError})
                Else
                    RaiseError(Me, New ErrorEventArgs With {.Code = ErrorCodeManager.GetCreditTerminalCode(_Rcv.ErrorStatus),
                               .DetailedInfo = _Rcv.ErrorMessage})
                End If
        End Select
    End Sub

    Private Function Field(i As Integer) As String
        ' A missing index gives "", so before any successful reply the slip properties read "", 0,
        ' or the default date.
        Return If(i < _Fields.Length, _Fields(i), "")
    End Function

    Public Overrides ReadOnly Property SlipNo As String
        Get
            Return Field(0)
        End Get
    End Property

    Public Overrides ReadOnly Property AuthNo As String
        Get
            Return Field(1)
        End Get
    End Property

    Public Overrides ReadOnly Property CompanyName As String
        Get
            Return Field(2)
        End Get
    End Property

    Public Overrides ReadOnly Property MemberCode As String
        Get
            Return Field(3)
        End Get
    End Property

    Public Overrides ReadOnly Property Expiration As String
        Get
            Return Field(4)
        End Get
    End Property

    Public Overrides ReadOnly Property TerminalNo As String
        Get
            Return Field(5)
        End Get
    End Property

    Public Overrides ReadOnly Property SequenceNo As String
        Get
            Return Field(6)
        End Get
    End Property

    Public Overrides ReadOnly Property ChargeAmount As Integer
        Get
            Dim v As Integer
            ' An amount that is missing or not a number gives 0.
            Return If(Integer.TryParse(Field(7), v), v, 0)
        End Get
    End Property

    ''' <summary>
    ''' 取引日時がなければ既定値 (GetCreditTransaction は印字データなしと判定する)。
    ''' </summary>
    Public Overrides ReadOnly Property TrnDate As Date
        Get
            Dim d As Date
            Date.TryParseExact(Field(8), "yyyyMMddHHmmss", Nothing, Globalization.DateTimeStyles.None, d)
            Return d
        End Get
    End Property

    Public Overrides ReadOnly Property TransactionType As String
        Get
            ' The type comes from the last reply's transaction kind: "02" reads as 取消 and any
            ' other kind as 売上.
            Return If(_Rcv.TorihikiSyubetsu = TRN_CANCEL, "取消", "売上")
        End Get
    End Property

    Public Overrides ReadOnly Property KID As String
        Get
            Return ""
        End Get
    End Property

    Public Overrides ReadOnly Property ProductDiv As String
        Get
            Return ""
        End Get
    End Property
End Class
