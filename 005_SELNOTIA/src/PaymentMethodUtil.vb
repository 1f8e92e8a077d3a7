''' <summary>
''' 支払方法ごとの表示名と分類
''' </summary>
Public Class PaymentMethodUtil

    ''' <summary>
    ''' 表示名 (レシート、画面、履歴)
    ''' </summary>
    Public Shared Function GetName(pm As PaymentMethod) As String
        ' Aliases share values, so a Case matches all of them; for example, DebitCard and JDebit
        ' are both 3, and Cash also covers None.
        Select Case pm
            Case PaymentMethod.Cash : Return "現金"
            Case PaymentMethod.CreditCard, PaymentMethod.CreditCardOffline, PaymentMethod.CreditCardVoid : Return "クレジット"
            Case PaymentMethod.DebitCard, PaymentMethod.JDebit, PaymentMethod.JDebitOffline : Return "デビット"
            Case PaymentMethod.UnionPay, PaymentMethod.UnionPayOffline : Return "銀聯"
            Case PaymentMethod.ContactlessEmv, PaymentMethod.ContactlessEmvOffline, PaymentMethod.ContactlessEmvVoid : Return "タッチ決済"
            Case PaymentMethod.MultiIF : Return "マルチ決済"
            Case PaymentMethod.QuicPay : Return "QUICPay"
            Case PaymentMethod.ID : Return "iD"
            Case PaymentMethod.TransitIC : Return "交通系IC"
            Case PaymentMethod.Edy : Return "Edy"
            Case PaymentMethod.Waon : Return "WAON"
            Case PaymentMethod.Nanaco : Return "nanaco"
            Case PaymentMethod.Alipay : Return "Alipay"
            Case PaymentMethod.AuPay : Return "au PAY"
            Case PaymentMethod.DPayment : Return "d払い"
            Case PaymentMethod.HamaPay : Return "はまPay"
            Case PaymentMethod.LinePay : Return "LINE Pay"
            Case PaymentMethod.Merpay : Return "メルペイ"
            Case PaymentMethod.OkiPay : Return "OKI Pay"
            Case PaymentMethod.PayPay : Return "PayPay"
            Case PaymentMethod.RakutenPay : Return "楽天ペイ"
            Case PaymentMethod.UnionQRPay : Return "銀聯QR"
            Case PaymentMethod.WeChatPay : Return "WeChat Pay"
            Case PaymentMethod.YokaPay : Return "YOKA!Pay"
            Case PaymentMethod.YuchoPay : Return "ゆうちょPay"
        End Select
        ' Any value without a Case, such as an unnamed number, gets an empty name.
        Return ""
    End Function

    ''' <summary>
    ''' 売上票のタイトル。独自のタイトルがない支払方法 (現金) は Nothing を返す
    ''' </summary>
    Public Shared Function GetSlipHeaderName(pm As PaymentMethod) As String
        Select Case pm
            Case PaymentMethod.Cash
                Return Nothing
            ' MultiIF gets the credit card slip title, even though GetName calls it マルチ決済.
            Case PaymentMethod.CreditCard, PaymentMethod.CreditCardOffline, PaymentMethod.CreditCardVoid, PaymentMethod.MultiIF
                Return "クレジットカード売上票"
        End Select
        ' For example, Edy gives "Edy売上票", and a value with no name gives only "売上票".
        Return GetName(pm) & "売上票"
    End Function

    ''' <summary>
    ''' CAT 端末のサービス。当たるサービスがなければ 0 を返す
    ''' </summary>
    Public Shared Function GetService(pm As PaymentMethod) As PaymentService
        ' Cash and the code payments have no Case and fall through to 0, which PaymentService does
        ' not define because it starts at 1.
        Select Case pm
            Case PaymentMethod.CreditCard, PaymentMethod.CreditCardOffline, PaymentMethod.CreditCardVoid : Return PaymentService.CreditCard
            Case PaymentMethod.DebitCard, PaymentMethod.JDebit, PaymentMethod.JDebitOffline : Return PaymentService.DebitCard
            Case PaymentMethod.UnionPay, PaymentMethod.UnionPayOffline : Return PaymentService.UnionPay
            Case PaymentMethod.ContactlessEmv, PaymentMethod.ContactlessEmvOffline, PaymentMethod.ContactlessEmvVoid : Return PaymentService.Emvcl
            Case PaymentMethod.MultiIF : Return PaymentService.MultiIF
            Case PaymentMethod.TransitIC : Return PaymentService.Suica
            Case PaymentMethod.ID : Return PaymentService.ID
            Case PaymentMethod.QuicPay : Return PaymentService.QuicPay
            Case PaymentMethod.Edy : Return PaymentService.Edy
            Case PaymentMethod.Waon : Return PaymentService.Waon
            Case PaymentMethod.Nanaco : Return PaymentService.Nanaco
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' CAT 端末で払うカード (クレジット、デビット、銀聯、タッチ決済、マルチ)
    ''' </summary>
    Public Shared Function IsCardPayment(pm As PaymentMethod) As Boolean
        ' This test works through GetService, so a method mapped to a card service there counts
        ' here too, and the e-money services from Suica to Nanaco give False.
        Select Case GetService(pm)
            Case PaymentService.CreditCard, PaymentService.DebitCard, PaymentService.UnionPay, PaymentService.Emvcl, PaymentService.MultiIF
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' 電子マネー (4～9)
    ''' </summary>
    Public Shared Function IsContactlessEmoneyPayment(pm As PaymentMethod) As Boolean
        ' This relies on QuicPay through Nanaco being the contiguous values 4 to 9, so any value
        ' numbered inside that range counts as e-money.
        Return pm >= PaymentMethod.QuicPay AndAlso pm <= PaymentMethod.Nanaco
    End Function

    ''' <summary>
    ''' コード決済 (QR／バーコード)
    ''' </summary>
    Public Shared Function IsMobileCodePayment(pm As PaymentMethod) As Boolean
        ' The test covers the values 30 (Alipay) to 42 (YuchoPay), and a code payment added above
        ' 42 falls outside it.
        Return pm >= PaymentMethod.Alipay AndAlso pm <= PaymentMethod.YuchoPay
    End Function

End Class
