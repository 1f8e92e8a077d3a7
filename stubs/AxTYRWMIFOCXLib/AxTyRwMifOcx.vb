' 代替: NEC IC カードリーダ TyRwMif OCX の ActiveX ラッパー AxTYRWMIFOCXLib.AxTyRwMifOcx (NecICReaderContainer が載せる)。
' リーダはつながっていない。初期化で渡されたポートを覚え、リーダを使う命令は実機がないときと同じく
' 失敗 (False, pIsError) を返す。カードは来ないので eCardCatch / eCardLost は上がらない。
' OcxState と ISupportInitialize は基底の OposControl.AxControl (stubs/OposControl) にある。

Public Class AxTyRwMifOcx
    Inherits OposControl.AxControl

    Private Const NO_READER As Integer = 1

    Private _Port As Short
    Private _IsError As Boolean

    Public Event eCardCatch(ByVal sender As Object, ByVal e As EventArgs)
    Public Event eCardLost(ByVal sender As Object, ByVal e As EventArgs)

    ' リーダがないので、どの命令もエラーで終わる
    Private Function NoReader() As Boolean
        _IsError = True
        Return False
    End Function

    Public Sub mInitial(ByVal port As Short)
        _Port = port
        NoReader()
    End Sub

    Public Function mClose() As Boolean
        _IsError = False
        Return True
    End Function

    Public Function mEnable() As Boolean
        Return NoReader()
    End Function

    Public Function mDisable() As Boolean
        Return NoReader()
    End Function

    Public Function mAuthentication(ByVal sector As Short, ByVal type As Short, ByVal key As String) As Boolean
        Return NoReader()
    End Function

    Public Function mRead(ByVal block As Short) As Boolean
        Return NoReader()
    End Function

    Public Function mWrite(ByVal block As Short, ByVal data As String) As Boolean
        Return NoReader()
    End Function

    Public Function mLed(ByVal color As Short) As Boolean
        Return NoReader()
    End Function

    Public Function mWaitLost() As Boolean
        Return NoReader()
    End Function

    Public ReadOnly Property pIsError As Boolean
        Get
            Return _IsError
        End Get
    End Property

    Public ReadOnly Property pErrorCode As Integer
        Get
            Return If(_IsError, NO_READER, 0)
        End Get
    End Property

    Public ReadOnly Property pErrorMsg As String
        Get
            Return If(_IsError, "COM" & _Port & ": IC カードリーダがありません", "")
        End Get
    End Property

    Public ReadOnly Property pResultCode As Integer
        Get
            Return pErrorCode
        End Get
    End Property

    Public ReadOnly Property pResultMsg As String
        Get
            Return pErrorMsg
        End Get
    End Property

    Public ReadOnly Property pOcxState As Integer = 0
    Public ReadOnly Property pUID As String = ""
    Public ReadOnly Property pReadBlockData As String = ""
    Public ReadOnly Property pVersion As String = ""

End Class
