Imports Xunit
Imports SELNOTIA

' 支払方法の分類 (PaymentMethodUtil) と値: 支払の各状態が頼る規則
Public Class PaymentMethodTests

    ' マルチ端末の結果は PaymentService の名前で PaymentMethod に読み替えられる (J_MupsDevice)。
    ' 設定 CATParams の既定値の名前もすべて支払方法として読める
    <Fact>
    Public Sub EveryServiceNameReadsAsAMethodOfThatService()
        For Each s As PaymentService In [Enum].GetValues(GetType(PaymentService))
            Dim pm = CType([Enum].Parse(GetType(PaymentMethod), [Enum].GetName(GetType(PaymentService), s), True), PaymentMethod)
            Assert.Equal(s, PaymentMethodUtil.GetService(pm))
        Next
        For Each name In "Credit,EMVCL,UnionPay,Waon,Suica,ID,Edy,QuicPay,Nanaco".Split(","c)
            Assert.NotEqual(CType(0, PaymentService), PaymentMethodUtil.GetService(CType([Enum].Parse(GetType(PaymentMethod), name, True), PaymentMethod)))
        Next
    End Sub

    ' 決済確認 (CreditResultCheckWindow) と領収書の分岐: カード、電子マネー、コード決済、現金
    <Fact>
    Public Sub MethodsFallIntoOneGroupEach()
        For Each pm As PaymentMethod In [Enum].GetValues(GetType(PaymentMethod))
            Dim groups = {PaymentMethodUtil.IsCardPayment(pm), PaymentMethodUtil.IsContactlessEmoneyPayment(pm), PaymentMethodUtil.IsMobileCodePayment(pm)}.Count(Function(b) b)
            Assert.Equal(If(pm = PaymentMethod.None OrElse pm = PaymentMethod.Cash, 0, 1), groups)
            Assert.Equal(pm = PaymentMethod.None, PaymentMethodUtil.GetName(pm) = "")
        Next
        Assert.True(PaymentMethodUtil.IsCardPayment(PaymentMethod.MultiIF))
        Assert.True(PaymentMethodUtil.IsContactlessEmoneyPayment(PaymentMethod.Suica))
        Assert.True(PaymentMethodUtil.IsMobileCodePayment(PaymentMethod.PayPay))
        ' 電子マネー選択画面は 4～9 を電子マネーとして並べる
        Assert.Equal({4, 5, 6, 7, 8, 9}, [Enum].GetValues(GetType(PaymentMethod)).Cast(Of PaymentMethod).Where(AddressOf PaymentMethodUtil.IsContactlessEmoneyPayment).Select(Function(p) CInt(p)).Distinct())
        ' 現金には売上票がなく、CatDevice は既定のタイトルを使う
        Assert.Null(PaymentMethodUtil.GetSlipHeaderName(PaymentMethod.Cash))
        Assert.Equal("クレジットカード売上票", PaymentMethodUtil.GetSlipHeaderName(PaymentMethod.CreditCard))
    End Sub

End Class
