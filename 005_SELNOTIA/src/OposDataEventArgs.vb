''' <summary>
''' Opos共通のDataEventのためのクラス (OposDirectIOEventArgs と同じ3項目を持つ)
''' </summary>
Public Class OposDataEventArgs
    Inherits EventArgs

    Public eventNumber As Integer

    Public pData As IntPtr

    Public pString As String

End Class
