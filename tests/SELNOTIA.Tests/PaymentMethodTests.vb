Imports Xunit
Imports SELNOTIA

' 端末の結果と設定の名前から支払方法への読み替え (J_MupsDevice, GCATCOMMDevice)
Public Class PaymentMethodTests

    ' マルチ端末の結果は PaymentService の名前で PaymentMethod に読み替えられる (J_MupsDevice)。
    ' 設定 CATParams の既定値の名前もすべて支払方法として読める
    <Fact>
    Public Sub EveryServiceNameReadsAsAMethodOfThatService()
        ' Each PaymentService name, parsed case-insensitively as a PaymentMethod, must map back to
        ' that same service. Parse throws if the name is missing.
        For Each s As PaymentService In [Enum].GetValues(GetType(PaymentService))
            Dim pm = CType([Enum].Parse(GetType(PaymentMethod), [Enum].GetName(GetType(PaymentService), s), True), PaymentMethod)
            Assert.Equal(s, PaymentMethodUtil.GetService(pm))
        Next
        ' Each of these names must parse and must not map to the zero PaymentService value.
        For Each name In "Credit,EMVCL,UnionPay,Waon,Suica,ID,Edy,QuicPay,Nanaco".Split(","c)
            Assert.NotEqual(CType(0, PaymentService), PaymentMethodUtil.GetService(CType([Enum].Parse(GetType(PaymentMethod), name, True), PaymentMethod)))
        Next
    End Sub

End Class
