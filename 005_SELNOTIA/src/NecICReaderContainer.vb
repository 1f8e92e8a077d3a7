''' <summary>
''' Wraps the AxTyRwMifOcx1 control it holds and gives NecICReader a typed surface over the reader.
''' Each m-method passes its arguments to the control method of the same name, and all of them
''' except mInitial return that method's Boolean result. The p-properties read the control's state,
''' so a caller checks pIsError, pResultCode or pErrorCode after a call to learn how it went. The
''' control's eCardCatch and eCardLost events are raised again unchanged as OnCardCatch and
''' OnCardLost, with the original sender and arguments.
''' </summary>
Public Class NecICReaderContainer

    Public Event OnCardCatch(sender As Object, e As EventArgs)
    Public Event OnCardLost(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Returns nothing, so NecICReader learns whether the port opened only from pIsError and
    ''' pResultCode, which it reads through LogAfter.
    ''' </summary>
    Public Sub mInitial(port As Short)
        Me.AxTyRwMifOcx1.mInitial(port)
    End Sub

    Public Function mEnable() As Boolean
        Return Me.AxTyRwMifOcx1.mEnable()
    End Function

    Public Function mDisable() As Boolean
        Return Me.AxTyRwMifOcx1.mDisable()
    End Function

    Public Function mAuthentication(sector As Short, type As Short, key As String) As Boolean
        Return Me.AxTyRwMifOcx1.mAuthentication(sector, type, key)
    End Function

    Public Function mRead(block As Short) As Boolean
        Return Me.AxTyRwMifOcx1.mRead(block)
    End Function

    Public Function mWrite(block As Short, data As String) As Boolean
        Return Me.AxTyRwMifOcx1.mWrite(block, data)
    End Function

    Public Function mClose() As Boolean
        Return Me.AxTyRwMifOcx1.mClose()
    End Function

    Public Function mWaitLost() As Boolean
        Return Me.AxTyRwMifOcx1.mWaitLost()
    End Function

    Public Function mLed(color As Short) As Boolean
        Return Me.AxTyRwMifOcx1.mLed(color)
    End Function


    Public ReadOnly Property pVersion As String
        Get
            Return Me.AxTyRwMifOcx1.pVersion
        End Get
    End Property

    Public ReadOnly Property pOcxState As Integer
        Get
            Return Me.AxTyRwMifOcx1.pOcxState
        End Get
    End Property

    Public ReadOnly Property pUID As String
        Get
            Return Me.AxTyRwMifOcx1.pUID
        End Get
    End Property

    Public ReadOnly Property pReadBlockData As String
        Get
            Return Me.AxTyRwMifOcx1.pReadBlockData
        End Get
    End Property

    Public ReadOnly Property pIsError As Boolean
        Get
            Return Me.AxTyRwMifOcx1.pIsError
        End Get
    End Property

    Public ReadOnly Property pErrorCode As Integer
        Get
            Return Me.AxTyRwMifOcx1.pErrorCode
        End Get
    End Property

    Public ReadOnly Property pErrorMsg As String
        Get
            Return Me.AxTyRwMifOcx1.pErrorMsg
        End Get
    End Property

    Public ReadOnly Property pResultCode As Integer
        Get
            Return Me.AxTyRwMifOcx1.pResultCode
        End Get
    End Property

    Public ReadOnly Property pResultMsg As String
        Get
            Return Me.AxTyRwMifOcx1.pResultMsg
        End Get
    End Property

    ''' <summary>
    ''' NecICReader handles this event directly in _IC_OnCardCatch, where it authenticates, reads
    ''' and decodes the card.
    ''' </summary>
    Private Sub AxTyRwMifOcx1_eCardCatch(sender As Object, e As EventArgs) Handles AxTyRwMifOcx1.eCardCatch
        RaiseEvent OnCardCatch(sender, e)
    End Sub

    Private Sub AxTyRwMifOcx1_eCardLost(sender As Object, e As EventArgs) Handles AxTyRwMifOcx1.eCardLost
        RaiseEvent OnCardLost(sender, e)
    End Sub

End Class
