''' <summary>
''' Declares a window class that has no code of its own.
''' </summary>
Public Class ProgressWindow

End Class
