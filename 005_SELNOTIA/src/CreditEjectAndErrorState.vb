''' <summary>
''' ｸﾚｼﾞｯﾄｶｰﾄﾞE/J &amp; ERROR状態
''' </summary>
Public Class CreditEjectAndErrorState : Inherits StateBase

    ''' <summary>
    ''' Reset on each entry, then set to True for the credit and fallback reasons and to False for
    ''' the Emoney reasons.
    ''' </summary>
    Private _SwitchingToCash As Boolean

    Public Sub New()
        MyBase.New(ControlState.CreditEjectForError)
    End Sub

    ''' <summary>
    ''' stateobj is expected to be a reason string. The handlers are attached before EjectCard, so
    ''' the eject, removal or error events that the ejection raises reach this state.
    ''' </summary>
    Public Overrides Sub EnterState(ByVal stateobj As Object)
        AddHandler CAT.CardEject, AddressOf CAT_CardEject
        AddHandler CAT.CardRemoved, AddressOf CAT_CardRemoved
        AddHandler CAT.ExecutionError, AddressOf CAT_Error

        Logger.WriteTrace("DEBUG", "CreditEjectAndErrorState[{0}]", CStr(stateobj))
        _SwitchingToCash = False
        ' Each reason picks the guidance screen shown while the card comes out; for example,
        ' "CreditAbort" sends "Error2". Any unlisted reason falls through to "Warning".
        Select Case CType(stateobj, String)
            Case "CreditAbortOrRetry"   '2019-0722
                WinCon.NotifyAction("Error1")                    '現金案内画面
                _SwitchingToCash = True
            Case "CreditAbort"          '2019-0722
                WinCon.NotifyAction("Error2")                    '現金案内画面
                _SwitchingToCash = True
            Case "CreditCenterError"    'add 2012-04-16
                WinCon.NotifyAction("CenterError")           '現金案内画面
                _SwitchingToCash = True
            Case "CreditUpperLimit"     'add 2012-04-04
                WinCon.NotifyAction("UpperLimit")            '現金案内画面
                _SwitchingToCash = True
            Case "EmoneyNoBalance"      'add 2016-02-09
                WinCon.NotifyAction("NoBalance")             'エラー案内画面
                _SwitchingToCash = False
            Case "EmoneyDifferentCard"
                WinCon.NotifyAction("DifferentCard")
                _SwitchingToCash = False
            Case "EmoneyRetry"          'add 2016-05-30
                WinCon.NotifyAction("Retry")                 'エラー案内画面
                _SwitchingToCash = False
            Case Else
                WinCon.NotifyAction("Warning")
                _SwitchingToCash = True

        End Select
        ' The eject is requested only after the guidance screen has been chosen.
        CAT.EjectCard()
    End Sub

    Public Overrides Sub LeaveState()
        RemoveHandler CAT.CardEject, AddressOf CAT_CardEject
        RemoveHandler CAT.CardRemoved, AddressOf CAT_CardRemoved
        RemoveHandler CAT.ExecutionError, AddressOf CAT_Error
    End Sub

#Region "Event Handler"

    Private Sub CAT_CardEject(ByVal sender As Object, ByVal e As EventArgs)
        MoneyUnit.BuzzerOn()
    End Sub

    ''' <summary>
    ''' Whatever the reason, removing the card silences the buzzer started by CAT_CardEject, clears
    ''' TopBack and moves on to SwitchingToCash.
    ''' </summary>
    Private Sub CAT_CardRemoved(ByVal sender As Object, ByVal e As EventArgs)
        MoneyUnit.BuzzerOff()
        DataManager.GetInstance().TopBack = False
        TransitState(ControlState.SwitchingToCash)
    End Sub

    ''' <summary>
    ''' A device error during the eject abandons this flow and passes the CAT error code to the
    ''' Error state.
    ''' </summary>
    Private Sub CAT_Error(ByVal sender As Object, ByVal e As CatDevice.ErrorEventArgs)
        TransitState(ControlState.Error, e.Code)
    End Sub

#End Region

End Class
