''' <summary>
''' 005_SELNOTIA の Logger.vb をリンクするためだけの MoneyUnit の代わり。
''' Logger.LogMoneyDeposit が型と CountToString を参照するが、AlreLor には金銭ユニットがないので呼ばれない。
''' (005 の MoneyUnit.vb は機器のイベント型などを多く引き込むのでリンクしない)
''' </summary>
Public Class MoneyUnit

    Public Class MoneyCountData
        Public C1, C5, C10, C50, C100, C500, C1000, C2000, C5000, C10000 As Integer
    End Class

    Public Shared Function CountToString(ByVal ParamArray counts As Integer()) As String
        Return String.Join(",", counts)
    End Function

End Class
