''' <summary>
''' Cuts fixed 1-based positions of a received text buffer into record, transaction and error
''' fields. The device's current authorization mode decides whether the error status is widened and
''' whether result fields are read. MidSafe does the cutting and returns an empty string for short
''' or null input. ErrorMessage maps the stored status to display text, and GCATResult is a separate
''' holder of outcome values with neutral defaults.
''' </summary>
Public Class ReceiveData
    Public Record As String
    Public TorihikiSyubetsu As String
    Public ErrorStatus As String
    Public TorihikiKekka As String
    Public GyomuSyubetsu_Result As String

    Public Sub Update(RcvBuff As String)

        Me.Record = MidSafe(RcvBuff, 1, 2)
        Me.TorihikiSyubetsu = MidSafe(RcvBuff, 4, 2)
        Me.ErrorStatus = MidSafe(RcvBuff, 17, 4)

        Select Case GCATCOMMDevice.AuthorizeMode
            Case CreditAcceptanceMode.RealFlowSmartPhone, CreditAcceptanceMode.CorporatePointSP
                ' Record types 40 and 41 carry an 8-character error status from position 17, which
                ' replaces the 4-character one read above.
                If Me.Record = "40" OrElse Me.Record = "41" Then Me.ErrorStatus = MidSafe(RcvBuff, 17, 8)
                Me.TorihikiKekka = MidSafe(RcvBuff, 21, 2)
                Me.GyomuSyubetsu_Result = MidSafe(RcvBuff, 3, 1)
            Case CreditAcceptanceMode.MultiPayment
                If Me.Record = "40" OrElse Me.Record = "41" Then Me.ErrorStatus = MidSafe(RcvBuff, 17, 8)
        End Select

    End Sub

    Public ReadOnly Property ErrorMessage As String
        Get
            Select Case ErrorStatus
                Case "1010"
                    Return "内部エラーが発生しました。"
                Case "1020"
                    Return "クレジット端末が処理中です。"
                Case "1030"
                    Return "クレジット端末の業務モードを確認して下さい。"
                Case Else
                    Return "その他のエラーです。"
            End Select
        End Get
    End Property

    Public Shared Function MidSafe(str As String, ByVal start As Integer, ByVal length As Integer) As String
        Try
            If start <= 0 OrElse length <= 0 OrElse start > str.Length Then Return ""
            ' Clips the length to what remains: for a 10-character string, start 9 and length 4
            ' give Substring(8, 2).
            Return str.Substring(start - 1, Math.Min(length, str.Length - (start - 1)))
        Catch
            Return ""
        End Try
    End Function

End Class

Public Class GCATResult
    Public Result As Integer = 0
    Public ResultMessage As String = ""
    Public JournalMessage As String = ""
    Public Status As Integer = 0
    Public Cancel As Boolean = False
    Public Fatal As Boolean = False
    Public ErrorStatus As String = ""
End Class
