Partial Public Class ModalControl
    ''' <summary>
    ''' ModalType の値 (UpdateModalType の Case と同じ)
    ''' 1: お支払い中止の確認 (Continue / PaymentCancel)
    ''' 2: 呼び出し側の文言 + 閉じる (Close)
    ''' 3: 呼び出し側の文言のみ (ボタンなし)
    ''' 4: Fix / Yes
    ''' 5: クーポン名 + Cancel / OK
    ''' 6: Top / CouponClose
    ''' 7: 呼び出し側の文言 + Cancel / OK
    ''' </summary>
    Public Enum ModalTypes
        PaymentCancel = 1
        IsPaymentCancel = 1
        Cancel = 1
        OK = 2
        CheckQRError = 2
        MessageAndErrorAndClose = 2
        YesNo = 2
        Holding = 3
        IsCancel = 3
        Coupon_Valid = 5
        Coupon_Invalid = 6
        Coupon_ShareholderBenefits = 6
        UsePointOK = 7
    End Enum
End Class
