''' <summary>
''' 釣銭機のキー位置 (MoneyUnit.KeylockStatusEventArgs.LockState)
''' </summary>
Public Enum KeylockState
    Operation = 0 ' 運用
    Management = 1 ' 管理 (メンテナンス)
End Enum

''' <summary>
''' 取引の結果。transactions.status にそのまま保存される (0=異常終了, 1=完了, 2=中止)
''' </summary>
Public Enum TransactionResult
    Incomplete = 0
    Completed = 1
    Cancelled = 2
End Enum

''' <summary>
''' 部屋の状態 (RoomStat.Status)。PMHost は空室を 0 で返す
''' </summary>
Public Enum RoomStatus
    Vacant = 0
End Enum

''' <summary>
''' OPOS の結果コード
''' </summary>
Public Enum OposResult
    OPOS_SUCCESS = 0
End Enum

''' <summary>
''' G-CAT の承認モード (GCATCOMMDevice.AuthorizeMode)
''' </summary>
Public Enum CreditAcceptanceMode
    RealFlowSmartPhone
    CorporatePointSP
    MultiPayment
End Enum
