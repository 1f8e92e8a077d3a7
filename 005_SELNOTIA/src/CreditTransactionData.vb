' Carries the data of one card payment and its result: card, terminal and merchant details, EMV
' and NFC values, result and error codes, and print data. All of these are public fields that
' callers fill in and read directly. Two read-only properties give masked forms of the card number
' and expiry. GetPaymentInfo builds the CreditPaymentInfo that holds only the card number in
' masked form.
Option Explicit On
Imports System.Text.RegularExpressions
Imports SELNOTIA.PMHost

Public Class CreditTransactionData

    Public SequenceNo As String = "" '//【EMV】取引連番
    Public TrnDate As DateTime = Nothing            ' カード取引日時
    Public TerminalNo As String = ""                ' カード 端末番号
    Public TransactionType As String = "10" '//【旧端末】"10" fixed
    Public SlipNo As String = ""                    ' カード 伝票番号 
    Public ChargeAmount As Integer = 0              ' カード金額
    Public CompanyName As String = ""               ' カード 会社名
    Public MemberCode As String = ""                ' カード 会員番号
    Public Expiration As String = ""                ' カード 有効期限
    Public AuthNo As String = ""                    ' カード 承認番号
    Public KID As String = ""                       ' カード クレジットターミナルのID
    Public ProductDiv As String = ""                ' カード 商品区分
    Public AccountNumber As String = ""             ' カード 占有桁数 future used
    Public MerchantName As String = ""              ' カード 加盟店名
    Public MerchantTelNo As String = ""             ' カード 加盟店名の電話番号
    Public Inform1 As String = ""                   ' カード 照会先１
    Public Inform2 As String = ""                   ' カード 照会先２
    Public Inform3 As String = ""                   ' カード 照会先３
    Public CardSeqNo As String = ""             '//【EMV】カードシークエンスナンバー
    Public ATC As String = ""                   '//【EMV】端末番号
    Public AID As String = ""                   '//【EMV】AID 下記「数値変換テーブル」にある数値の文字列
    Public ApplicationLabel As String = ""      '//【EMV】アプリケーションラベル
    Public NFCLabel As String = ""              '//【NFC】

    Public ARC As String = ""                   '//【EMV】処理結果コード
    Public Receipt As String = ""               '//【EMV】出力印字データ
    Public Title As String = ""                 '//【明細電文】OutputInfo[key="TITLE"]
    Public FAILURE_INFO() As String = {}        '//【明細電文】OutputInfo[key="FAILURE_INFO"]
    Public CUP_SEND_DATE As String = ""         '//【明細電文】OutputInfo[key="CUP_SEND_DATE"]
    Public CUP_NO As String = ""                '//【明細電文】OutputInfo[key="CUP_NO"]
    Public CUP_PROCESS_SEQ As String = ""       '//【明細電文】OutputInfo[key="CUP_PROCESS_SEQ"]

    ''' <summary>
    ''' A MemberCode that already contains any "X" is taken as masked and returned untrimmed.
    ''' Otherwise it is trimmed, and each digit or X that has a run of four digits or X later in the
    ''' string becomes X. For example, "1234567890123456" gives "XXXXXXXXXXXX3456" and
    ''' "1234-5678-9012-3456" gives "XXXX-XXXX-XXXX-3456". A value with fewer than five digits comes
    ''' back unchanged.
    ''' </summary>
    Public ReadOnly Property MaskedMemberCode As String           '//【パスポート】マスク済クレジットカード番号
        Get
            If MemberCode.Contains("X") Then
                Return MemberCode
            End If

            Return Regex.Replace(MemberCode.Trim(), "[\dX](?=.*[\dX]{4})", "X")
        End Get
    End Property

    Public ReadOnly Property MaskedExpiration As String           '//【パスポート】マスク済有効期限
        Get
            ' Always returns this constant and never reads Expiration.
            Return "XX/XX"
        End Get
    End Property

    Public Method As PaymentMethod = PaymentMethod.CreditCard


    '取引番号（PK）
    Public TransactionNo As String = ""
    Public Sid As String = ""
    Public UniqueId As String = ""

    '結果
    Public Result As String = ""

    '取引後残高
    Public AfterBalance As String = ""

    '取引前残高
    Public BeforeBalance As String = ""

    '合計ポイント数
    Public TotalPoint As String = ""

    'エラーコード
    Public ErrorCode As String = ""

    'エラーメッセージ
    Public ErrorMsg As String = ""

    Public ResultCode As Integer = 0

    Public ResultCodeExtended As Integer = 0

    Public IsProcessingIncomplete As Boolean = False

    Public IsSettlementIncomplete As Boolean = False

    Public SignRequired As Boolean = False

    Public PrintHelpDesc As Boolean = False

    Public MemberCode2 As String = ""
    Public MemberCode3 As String = ""
    Public SprwID As String = ""
    Public Reprint As Boolean = False

    Public PointTradeValue As Integer = 0
    Public AddPoint As Integer = 0

    Public PointMessage As String = ""

    Public PrintJson As String = ""

    ''' <summary>
    ''' Copies only the fields below. Expiration, the merchant fields, the EMV fields and the result
    ''' fields are not carried over.
    ''' </summary>
    Public Function GetPaymentInfo() As CreditPaymentInfo
        Dim ci As New CreditPaymentInfo

        ci.SequenceNo = SequenceNo
        ci.TransactionDate = TrnDate
        ci.TerminalNo = TerminalNo
        ci.TransactionType = TransactionType
        ci.SlipNo = SlipNo
        ci.ChargeAmount = ChargeAmount
        ci.CardCompanyName = CompanyName
        ' Takes the masked number, so the full MemberCode is not copied into the payment info.
        ci.MemberCode = MaskedMemberCode
        ci.AuthNo = AuthNo
        ci.KID = KID

        '決済サーバにCAT種別を通知
        Select Case My.Settings.CAT
            Case "J-Mups"
                ci.CATType = 0
            Case "Panasonic", "panasonic", "PANASONIC"
                ci.CATType = 1
            Case Else
                ci.CATType = 0
        End Select

        Return ci
    End Function
End Class
