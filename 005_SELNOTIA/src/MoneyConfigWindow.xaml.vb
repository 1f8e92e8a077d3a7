''' <summary>
''' Declares the window class without adding any members or logic.
''' </summary>
Public Class MoneyConfigWindow

End Class
