''' <summary>
''' A class with no base type whose constructor does nothing.
''' </summary>
Public Class DetailState
    Public Sub New()

    End Sub

End Class
