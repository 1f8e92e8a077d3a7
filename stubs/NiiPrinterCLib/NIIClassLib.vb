' 代替: NII プリンタドライバのクラスライブラリ NiiPrinterCLib.NIIClassLib (NPIExPrinter が使う)。
' プリンタはつながっていない。どの呼び出しも実機がないときと同じく、指定のプリンタが見つからない
' というエラー (0 以外) を返し、result には何も入れない。
Public Class NIIClassLib

    Private Const NII_ERR_NOPRINTER As Integer = 1

    ''' <summary>
    ''' printerName, data and length are ignored, and nothing is sent to any printer.
    ''' </summary>
    Public Function NiiPrint(ByVal printerName As String, ByVal data As String, ByVal length As Integer, ByRef result As Long) As Integer
        Return NII_ERR_NOPRINTER
    End Function

    Public Function NiiBitImagePrintF(ByVal printerName As String, ByVal fileName As String, ByRef result As Long) As Integer
        Return NII_ERR_NOPRINTER
    End Function

    Public Function NiiGetStatus(ByVal printerName As String, ByRef result As Long) As Integer
        Return NII_ERR_NOPRINTER
    End Function

End Class
