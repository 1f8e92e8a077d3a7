' 代替の共通部分: 装置 ActiveX ラッパーの代替 (stubs/Ax*) すべての基底。AxHost の代わりの Windows Forms コントロールで、
' フォームデザイナが設定する OcxState と ISupportInitialize を持つ (Mono の AxHost はウィンドウを作れないため)。
Imports System.ComponentModel
Imports System.Windows.Forms

Public MustInherit Class AxControl
    Inherits Control
    Implements ISupportInitialize

    ' フォームデザイナが設定する (中身は使わない)
    Public Property OcxState As AxHost.State

    Public Sub BeginInit() Implements ISupportInitialize.BeginInit
    End Sub

    Public Sub EndInit() Implements ISupportInitialize.EndInit
    End Sub

End Class
