Imports System.Security.Policy
Imports System.Windows

''' <summary>
''' Defines a touch sound type constant, 1, and a shared parameterless PlaySound entry point.
''' </summary>
Public Class Sound
    Public Const TYPE_TOUCH As Integer = 1

    Public Shared Sub PlaySound()
    End Sub
End Class
