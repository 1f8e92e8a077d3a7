' Carries a DirectIO event's number, data pointer and string to handlers.
Imports System.Runtime.InteropServices.ComTypes
Public Class OposDirectIOEventArgs
    Inherits EventArgs

    Public eventNumber As Integer

    Public pData As IntPtr

    Public pString As String

End Class
