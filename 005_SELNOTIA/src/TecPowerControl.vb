''' <summary>
''' Derives from PowerControl unchanged, adding no members or behavior of its own.
''' </summary>
Public Class TecPowerControl
    Inherits PowerControl

End Class
