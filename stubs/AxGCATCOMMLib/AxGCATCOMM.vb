' 代替: G-CAT 決済端末の通信 ActiveX コントロールのラッパー AxGCATCOMMLib.AxGCATCOMM (GCATCOMMDevice が使う)。
' 端末もその COM ポートもない。ポート番号とハードフローの設定を覚え、mOpen は実機がないときと同じく
' ポートを開けずにエラーを返し、開いていないので mSend もエラーを返す。応答電文 (OnReceive) は来ない。
Imports System.Windows.Forms

Public Class AxGCATCOMM
    Inherits Control

    Private Const RET_NOPORT As Integer = 1
    Private Const RET_NOTOPEN As Integer = 2

    Public Event OnReceive(ByVal sender As Object, ByVal e As _DGCATCOMMEvents_OnReceiveEvent)

    Public Property PortNo As Integer
    Public Property HWFlow As Integer

    ' COM(PortNo) につながる端末はないので開けない
    Public Function mOpen() As Integer
        Return RET_NOPORT
    End Function

    Public Sub mClose()
    End Sub

    ' mOpen が成功しないので、送る先がない
    Public Function mSend(ByVal data As String) As Integer
        Return RET_NOTOPEN
    End Function

End Class

Public Class _DGCATCOMMEvents_OnReceiveEvent
    Public rcvBuff As String
End Class
