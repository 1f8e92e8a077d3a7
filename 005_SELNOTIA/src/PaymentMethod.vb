''' <summary>
''' 支払方法。値は SQLite の transactions.paymenttype に保存され、PMHost の CommitCheckout にも
''' そのまま渡る (PMHost の PaymentMethods: Cash = 1, Credit = 2)。名前は設定 (CATParams、MineRel.cfg の types)
''' から大文字小文字を区別せずに読まれるので、保存済みデータと設定のために値と名前は変えないこと。
''' </summary>
Public Enum PaymentMethod
    Cash = 1 ' 現金
    None = Cash ' 現金 (レシートと印紙の判定はこの名前で現金払いを見る)
    CreditCard = 2 ' クレジット
    DebitCard = 3 ' デビット
    JDebit = DebitCard ' 売上集計のデビット
    ' 電子マネー (4～9: 支払は 4～9、残高照会は 6～9 を使う)
    QuicPay = 4
    ID = 5
    TransitIC = 6
    Edy = 7
    Waon = 8
    Nanaco = 9
    ' 電子マネー選択画面のボタン用の別名
    EPayQuicPay = QuicPay
    EPayId = ID
    EPayTransitIC = TransitIC
    EPayEdy = Edy
    EPayWaon = Waon
    EPayNanaco = Nanaco
    ' マルチ端末の結果 (PaymentService の名前) と設定 CATParams の既定値 (Credit, EMVCL, Suica) を読むための別名
    Suica = TransitIC
    Emvcl = ContactlessEmv
    Credit = CreditCard
    ' カード
    CreditCardOffline = 10
    CreditCardVoid = 11
    JDebitOffline = 13
    UnionPay = 14
    UnionPayOffline = 15
    ContactlessEmv = 16
    ContactlessEmvOffline = 17
    ' 取消とマルチ端末は売上集計のどの範囲 (DataManager.GetSalesReport) にも入らない値にする
    ContactlessEmvVoid = 20
    MultiIF = 21
    ' コード決済 (MineRel。売上集計はオンライン 30～59、オフライン 60～89)
    Alipay = 30
    AuPay = 31
    DPayment = 32
    HamaPay = 33
    LinePay = 34
    Merpay = 35
    OkiPay = 36
    PayPay = 37
    RakutenPay = 38
    UnionQRPay = 39
    WeChatPay = 40
    YokaPay = 41
    YuchoPay = 42
End Enum

''' <summary>
''' CAT 端末のサービス。名前は PaymentMethod の名前と同じにすること (J_MupsDevice が名前で変換する)。
''' 0 はどのサービスにも当たらない支払方法 (現金、コード決済) を表す。
''' </summary>
Public Enum PaymentService
    CreditCard = 1
    DebitCard
    UnionPay
    Suica
    ID
    QuicPay
    Edy
    Waon
    Nanaco
    Emvcl
    MultiIF
End Enum
