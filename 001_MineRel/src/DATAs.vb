' Holds the application's settings and the current payment request and result as shared fields,
' and moves them to and from Shift_JIS text files in the startup folder. ReadConfig and
' ReadSecretKey fill fields by line position and keep the preset values when a file is missing or
' unreadable. WriteSecretKey writes the same three values back in the order ReadSecretKey expects.
' ReadAmount loads one request from Amount.txt and should follow ReadConfig, because two of its
' modes copy DeviceId. WriteResult records the outcome in Result.txt.
Imports System.Windows.Forms
Imports System.Text

Public Class DATAs

    Private Enum Mode
        SignIn = 0
        Pay = 1
        Revoke = 2
        Refund = 3
    End Enum

    Public Const PAY_SUCCESS As Integer = 0
    Public Const PAY_CANCEL As Integer = 1
    Public Const PAY_ERROR As Integer = 2
    Public Const PAY_TIMEOUT As Integer = 3

    ''' <summary>
    ''' These values stay in force until ReadConfig replaces them with the first four lines of
    ''' Config.txt.
    ''' </summary>
    Public Shared Host As String = "https://training.minerel.jp"
    Public Shared LicenseNo As String = "YOUR_LICENSE_NO"
    Public Shared APIKey As String = "YOUR_API_KEY"
    Public Shared DeviceId As String = "0001"
    Public Shared AppVersion As String = "1.0"

    ''' <summary>
    ''' ReadSecretKey fills these from lines one to three of SecretKey.txt, and WriteSecretKey
    ''' writes them back in that order.
    ''' </summary>
    Public Shared EntCode As String = ""
    Public Shared ShopCode As String = ""
    Public Shared SecretKey As String = ""

    ''' <summary>
    ''' ReadAmount sets these request fields, and AuthorizeMode holds the mapped codes 0, 3, 9 or
    ''' 12, not the raw number in the file.
    ''' </summary>
    Public Shared AuthorizeMode As Integer = 0 '認証種別
    Public Shared Amount As Integer = 0 '支払金額
    Public Shared TradeType As String = "" '支払種別
    Public Shared AuthorizeCode As String = "" '認証コード

    ''' <summary>
    ''' ReadAmount sets TradeNo only for modes 9 and 12, and sets PayDeviceId for those modes or
    ''' when a fifth line exists; otherwise they are left as they were.
    ''' </summary>
    Public Shared TradeNo As String '取引番号
    Public Shared RefundNo As String '返金番号
    Public Shared PayDeviceId As String '支払端末識別子

    Public Shared Result As String '結果コード
    Public Shared ResultDesc As String '処理結果

    '設定ファイル読込処理
    Public Shared Sub ReadConfig()
        ' Both catches swallow every error, so a missing Config.txt silently keeps the defaults
        ' and a failed read keeps whatever lines were read before it.
        Try
            Dim fs As New System.IO.StreamReader(Application.StartupPath & "\Config.txt", Encoding.GetEncoding("Shift_JIS"))
            Dim i As Integer = 0
            Try
                ' Peek returns -1 at end of file, so an empty file changes nothing; lines past the
                ' fourth are read but ignored.
                While fs.Peek() >= 0
                    Dim LineStr As String
                    LineStr = fs.ReadLine()
                    i += 1
                    Select Case i
                        Case 1
                            Host = LineStr
                        Case 2
                            LicenseNo = LineStr
                        Case 3
                            APIKey = LineStr
                        Case 4
                            DeviceId = LineStr
                    End Select
                End While
            Catch ex As Exception
            Finally
                fs.Close()
            End Try
        Catch ex As Exception
        End Try
    End Sub

    'デジタル署名ファイル読込処理
    Public Shared Sub ReadSecretKey()
        ' As in ReadConfig, every error is swallowed, so EntCode, ShopCode and SecretKey stay
        ' empty if SecretKey.txt cannot be read.
        Try
            Dim fs As New System.IO.StreamReader(Application.StartupPath & "\SecretKey.txt", Encoding.GetEncoding("Shift_JIS"))
            Dim i As Integer = 0
            Try
                While fs.Peek() >= 0
                    Dim LineStr As String
                    LineStr = fs.ReadLine()
                    i += 1
                    Select Case i
                        Case 1
                            EntCode = LineStr
                        Case 2
                            ShopCode = LineStr
                        Case 3
                            SecretKey = LineStr
                    End Select
                End While
            Catch ex As Exception
            Finally
                fs.Close()
            End Try
        Catch ex As Exception
        End Try
    End Sub

    'デジタル署名ファイル書込処理
    Public Shared Sub WriteSecretKey()
        Try
            ' False overwrites rather than appends, so the file holds exactly the three current
            ' values.
            Dim fs As New System.IO.StreamWriter(Application.StartupPath & "\SecretKey.txt", False, Encoding.GetEncoding("Shift_JIS"))
            Try
                fs.WriteLine(EntCode)
                fs.WriteLine(ShopCode)
                fs.WriteLine(SecretKey)
            Catch ex As Exception
                Throw New Exception("デジタル署名の書き込みでエラーが発生しました...." & "," & ex.Message)
            Finally
                fs.Close()
            End Try
        Catch ex As Exception
            ' This outer catch also catches the exception raised by the inner catch, so callers
            ' see this message for both open and write failures.
            Throw New Exception("""SecretKey.txt"" に書き込みできません....")
        End Try
    End Sub

    Public Shared Function ReadAmount() As Integer
        Dim sts As Boolean
        Dim iCnt As Integer = 0
        Try
            Dim fs As New System.IO.StreamReader(Application.StartupPath & "\Amount.txt", Encoding.GetEncoding("Shift_JIS"))
            Try
                While fs.Peek() >= 0
                    Dim LineStr As String
                    LineStr = fs.ReadLine()
                    iCnt += 1
                    Select Case iCnt
                        Case 1
                            Dim iNum As Integer
                            ' A non-numeric first line, or a number outside 0 to 3, leaves sts
                            ' False and stops the read below.
                            sts = Integer.TryParse(LineStr, iNum)
                            If sts = True Then
                                Select Case iNum
                                    Case 0
                                        AuthorizeMode = 0 'SIGN_IN
                                    Case 1
                                        AuthorizeMode = 3 'BARCODE
                                    Case 2
                                        AuthorizeMode = 9 'QRCODE
                                    Case 3
                                        AuthorizeMode = 12 'UPIQR
                                    Case Else
                                        sts = False
                                End Select
                            End If
                        Case 2
                            ' When parsing fails, TryParse sets Amount to 0 before the exception
                            ' below is thrown.
                            sts = Integer.TryParse(LineStr, Amount)
                        Case 3
                            ' Unlisted names become OTHER and never fail the read, since sts keeps
                            ' its value from the second line.
                            Select Case LineStr
                                Case "ALIPAY", "DPAY", "LINEPAY", "PAYPAY", "RAKUTENPAY", "MICROPAY", "UPICPM", "AUPAY", "MERPAY", "ORIGAMIPAY"
                                    TradeType = LineStr
                                Case Else
                                    TradeType = "OTHER"
                            End Select
                        Case 4
                            ' The fourth line is an authorization code in mode 3, a trade number
                            ' in modes 9 and 12, and is ignored in mode 0.
                            If AuthorizeMode = 3 Then
                                AuthorizeCode = LineStr
                            ElseIf AuthorizeMode = 9 OrElse AuthorizeMode = 12 Then
                                TradeNo = LineStr
                                ' This default comes from the configured DeviceId, and a fifth
                                ' line overrides it.
                                PayDeviceId = DeviceId
                            End If
                        Case 5
                            PayDeviceId = LineStr
                    End Select
                    ' The check runs after every line, so a bad first or second line stops the
                    ' read at once, with the offending text in the message.
                    If sts = False Then
                        iCnt = 0
                        Throw New Exception("Amount.txt の入力値が不正です...." & "," & LineStr)
                    End If
                End While
            Catch ex As Exception
                iCnt = 0
                ' Rewrapping keeps only the message, so the original exception type is lost.
                Throw New Exception(ex.Message)
            Finally
                fs.Close()
            End Try
        Catch ex As IO.FileNotFoundException
            ' Only a missing file gets this message; other open errors propagate unchanged.
            Throw New Exception("""Amount.txt"" がありません....")
        End Try
        ' Execution reaches here only if no line failed; an empty file returns 0.
        Return iCnt
    End Function

    '処理結果記録処理
    Public Shared Sub WriteResult(ByVal Result As Integer, ByVal ParamArray args() As Object)
        Try
            ' Each call overwrites Result.txt, writing the result code first and then each extra
            ' argument on its own line in the order given.
            Dim fs As New System.IO.StreamWriter(Application.StartupPath & "\Result.txt", False, Encoding.GetEncoding("Shift_JIS"))
            Try
                fs.WriteLine(Result)
                For Each value In args
                    fs.WriteLine(value)
                Next
            Catch ex As Exception
                Throw New Exception("処理結果の書き込みでエラーが発生しました...." & "," & ex.Message)
            Finally
                fs.Close()
            End Try
        Catch ex As Exception
            ' As in WriteSecretKey, this message replaces any message from the inner catch.
            Throw New Exception("""Result.txt"" に書き込みできません....")
        End Try
    End Sub

End Class
