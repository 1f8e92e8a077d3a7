''' <summary>
''' 印刷装置の基底クラス。レシートプリンタ (ReceiptPrinter) はこれを継承する。
''' </summary>
Public MustInherit Class Printer

End Class
