''' <summary>
''' Holds OPOS printer constants for the printer wrapper's print calls: the receipt station, bitmap
''' and barcode alignment, barcode text position and symbologies.
''' </summary>
Public Class OposConstants
    Public Const PTR_S_RECEIPT As Integer = 2
    Public Const PTR_BM_ASIS As Integer = -11
    Public Const PTR_BM_CENTER As Integer = -2
    Public Const PTR_BC_CENTER As Integer = -2
    Public Const PTR_BC_TEXT_NONE As Integer = -11
    Public Const PTR_BCS_JAN8 As Integer = 103
    Public Const PTR_BCS_JAN13 As Integer = 104
    Public Const PTR_BCS_Code39 As Integer = 108
End Class
