' Start, Stop and GetControl do nothing, so a BarcodeScanner consumer gets no scans and no control
' from it.
Option Explicit On


Imports System.ServiceModel.Channels

''' <summary>
''' バーコード読み取り機がない場合のダミークラス
''' </summary>
Public Class NullScanner
    Inherits BarcodeScanner

    Public Overrides Function GetControl() As Control
        Return Nothing
    End Function

    Public Overrides Sub Start()
    End Sub

    Public Overrides Sub [Stop]()
    End Sub

End Class
