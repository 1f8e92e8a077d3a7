Imports System.Threading

Partial Public Class DATAs

    'メイン処理：Amount.txt の処理種別を1件実行し、Result.txt に結果を書く
    <STAThread>
    Public Shared Sub Main()
        ' code starts as PARAM_ERROR, so an exception from reading the config, the secret key or
        ' Amount.txt, or from the count check, is reported as a parameter error rather than a
        ' general one.
        Dim code As String = APIs.PARAM_ERROR
        Try
            ReadConfig()
            ReadSecretKey()
            Dim iCnt As Integer = ReadAmount()
            ' AuthorizeMode is turned into a Mode by its position in {0, 3, 9, 12}; for example, 9
            ' gives Mode value 2, and a value not in the list gives -1, which is cast as it is.
            Dim kind As Mode = CType(Array.IndexOf(New Integer() {0, 3, 9, 12}, AuthorizeMode), Mode)
            ' Sign-in needs at least 1 value from Amount.txt and every other kind needs at least
            ' 4; for example, a count of 3 for a payment throws and ends as PARAM_ERROR.
            If iCnt < If(kind = Mode.SignIn, 1, 4) Then
                Throw New Exception("Amount.txt の入力値が不正です...." & "," & iCnt)
            End If
            ' Clearing code here makes the Catch report any later exception as ERR_GENERIC.
            code = Nothing 'ここから先の例外は一般エラー
            code = Execute(kind)
        Catch ex As Exception
            If code Is Nothing Then code = APIs.ERR_GENERIC
            ResultDesc = ex.Message
        End Try
        Dim ret As Integer = PAY_ERROR
        ' NOTPAY and REVOKED both become PAY_CANCEL, and every code not listed, including
        ' PARAM_ERROR and ERR_GENERIC, stays PAY_ERROR.
        Select Case code
            Case APIs.ERR_SUCCESS
                ret = PAY_SUCCESS
            Case APIs.ERR_TIMEOUT
                ret = PAY_TIMEOUT
            Case APIs.NOTPAY, APIs.REVOKED
                ret = PAY_CANCEL
        End Select
        '結果コード、API結果、処理結果、支払種別、取引番号、返金番号、端末識別子
        WriteResult(ret, code, ResultDesc, TradeType, TradeNo, RefundNo, DeviceId)
    End Sub

    '処理種別ごとのAPI呼出
    Private Shared Function Execute(kind As Mode) As String
        Dim code As String
        Select Case kind
            Case Mode.SignIn
                code = APIs.SignIn()
                If code = APIs.ERR_SUCCESS Then WriteSecretKey()
            Case Mode.Pay
                ' The trade number is "M", DeviceId and the time to the millisecond, so it is
                ' unique per device only while calls fall in different milliseconds.
                TradeNo = "M" & DeviceId & DateTime.Now.ToString("yyyyMMddHHmmssfff")
                code = Signed(AddressOf APIs.Pay)
                '支払中は5秒毎に状況確認（最大1分）
                Dim i As Integer = 0
                ' There are at most 12 queries 5 seconds apart, so a payment that is still paying
                ' after about 60 seconds goes on to the revoke below.
                While code = APIs.USERPAYING AndAlso i < 12
                    Thread.Sleep(5000)
                    code = Signed(AddressOf APIs.PayQuery)
                    i += 1
                End While
                '結果不明の取引は取消してからタイムアウトとする
                If code = APIs.ERR_TIMEOUT OrElse code = APIs.USERPAYING Then
                    ' ResultDesc is saved and restored around Revoke so that the revoke's text
                    ' does not replace the payment's; the revoke's own code is discarded.
                    Dim desc As String = ResultDesc
                    Signed(AddressOf APIs.Revoke)
                    code = APIs.ERR_TIMEOUT
                    ResultDesc = desc
                End If
            Case Mode.Revoke
                code = Signed(AddressOf APIs.Revoke)
            Case Else
                RefundNo = "R" & DeviceId & DateTime.Now.ToString("yyyyMMddHHmmssfff")
                code = Signed(AddressOf APIs.Refund)
        End Select
        Return code
    End Function

    'サインイン要求時は1度だけサインインして再実行
    Private Shared Function Signed(api As Func(Of String)) As String
        ' Sign-in is retried only once: a failed sign-in returns its own code, and a second
        ' sign-in request from the retried call is returned as it is.
        Dim code As String = api()
        If code = APIs.POS_NEED_SIGNIN OrElse code = APIs.POS_SIGN_ERROR Then
            code = APIs.SignIn()
            If code <> APIs.ERR_SUCCESS Then Return code
            WriteSecretKey()
            code = api()
        End If
        Return code
    End Function

End Class
