''' <summary>
''' FujitsuPrinter が使うOPOSプリンタコントロールのコンテナ。中身は TecPrinterContainer と同じ。
''' </summary>
Public Class PrinterContainer
    Inherits TecPrinterContainer
End Class
