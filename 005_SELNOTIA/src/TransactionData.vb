''' <summary>
''' Holds the mutable state of one payment transaction as public fields: amounts, slip and room
''' numbers, outcome, credit data and error details. Result starts as Incomplete and both error
''' strings start empty. NewTransaction just returns a new instance. GetHistory copies the shared
''' History list into a new array, so changing that array leaves the list untouched.
''' </summary>
Public Class TransactionData

    Public ID As Integer ' 取引ID
    Public StartTime As Date ' 取引開始時刻
    Public Timestamp As Date ' 最後にデータを書き込んだ時刻

    Public SlipNo As Integer ' 伝票番号
    Public RoomNo As Integer ' ルーム番号
    Public TotalAmount As Integer ' 合計料金
    Public BilledAmount As Integer ' 課金した料金
    Public InsertedCash As Integer ' 投入された現金
    Public ChangedCash As Integer ' お釣り
    Public ChangeShortage As Integer ' 釣銭不足金
    Public PaymentResult As PMHost.PaymentResult ' 精算結果

    Public Result As TransactionResult = TransactionResult.Incomplete ' 取引ステータス
    Public CreditTran As CreditTransactionData ' クレジット関連のデータ
    Public SlipNoPairs As Dictionary(Of String, Integer)

    ' 支払い方法（現金またはクレカ処理を行った際にセット）
    Public PaymentMethod As PaymentMethod

    '保留取引の場合のオフライン判定
    Public CreditOffline As Boolean

    ' 作成時に決定するCAT再処理の最低限判定
    Public IsCATResultCheckRequired As Boolean = False

    ' エラー情報
    Public ErrorCode As String = ""
    Public ErrorMessage As String = ""
    Public ErrorDate As Date = Nothing

    Public Sub New()

    End Sub

#Region "factory"
    Public Shared Function NewTransaction() As TransactionData
        Dim td As New TransactionData
        Return td
    End Function

#End Region

#Region "history"
    Private Shared History As New List(Of TransactionData)

    Public Shared Function GetHistory() As TransactionData()
        Return History.ToArray()
    End Function
#End Region
End Class
