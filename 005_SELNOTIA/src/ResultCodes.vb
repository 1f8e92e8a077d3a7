''' <summary>
''' RequestCheckout2 などの結果コード (DataManager.CommunicationErrorEventArgs.ErrorCode) のうち、
''' バックオフィスから PMHost を素通りして届くもの。PMHost 自身のコード (1～31, 100, 101) と重ならない値にしてある
''' </summary>
Public Enum ErrorCode
    RmsDataNobody = 201 ' 部屋にデータがない
    RmsDataNothing = 202 ' データなし
    RmsInputCodeMismatch = 203 ' 入力コード不一致
    RmsOtaUsed = 204 ' OTA番号が使用済み
    RmsFrontUsed = 205 ' フロントで使用中 (ロック)
    RmsDataExpired = 206 ' チェックアウト済み
    RmsDataTooOld = 207 ' 日付が違う
    RmsDataTooSoon = 208 ' チェックイン日付になっていない
End Enum

Namespace Communicate
    ''' <summary>
    ''' 問い合わせの結果コードのうち、部屋の削除を表すもの (バックオフィスから素通りで届く)
    ''' </summary>
    Public Enum CommEx
        Removal = 301 ' 削除済み
        RemovalReserve = 302 ' 削除予約
    End Enum
End Namespace

Namespace PMHost
    ''' <summary>
    ''' 会員照会 (VerifyMember) の結果コード (DataManager.MemberCheckResultEventArgs.Result)
    ''' </summary>
    Public Enum ResultCode
        ERR_Used = 20 ' 使用中 (PMHost の ERROR_MEMBER_ALREADY)
        ERR_Expired = 21 ' 期間外
    End Enum
End Namespace
