' Every member is an empty Overridable method, so the base class acts as a display that ignores
' all calls, and a subclass overrides only what its device needs.
Option Explicit On

Imports System.Net.Sockets
''' <summary>
''' 外付け表示機のデバイスドライバのための仮想クラス
''' </summary>
Public Class StatusDisplay
    Public Overridable Sub InitLibrary()
    End Sub
    Public Overridable Sub TerminateLibrary()
    End Sub
    Public Overridable Sub InitMachine()
    End Sub
    Public Overridable Sub ShowPaymentStart(room As String)
    End Sub
    Public Overridable Sub ShowPaymentAbort(room As String)
    End Sub

    Public Overridable Sub ShowPaymentCompleted(room As String)
    End Sub
    Public Overridable Sub ShowPaymentError()
    End Sub
    Public Overridable Sub Clear()
    End Sub

End Class
