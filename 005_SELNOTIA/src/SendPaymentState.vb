''' <summary>
''' Sends the payment to the data manager and routes the flow on its answer. EnterState subscribes
''' to the result events, starts Payment, and keeps any error strings passed in as stateobj. On
''' acceptance with a gate host address configured, an exit is posted for each listed room, using
''' its room number for both arguments; then the progress window is hidden. With no carried errors,
''' the flow ends at Completed, or at SignRequired for an online credit payment that needs a
''' signature. Carried errors go to the Error state instead. A communication error is mapped to an
''' application code and also goes to Error.
''' </summary>
Public Class SendPaymentState : Inherits StateBase

    Private _Errors As String()

    Public Sub New()
        MyBase.New(ControlState.SendPayment)
    End Sub

    Public Overrides Sub EnterState(ByVal stateobj As Object)
        AddHandler Dataman.PaymentAccepted, AddressOf Dataman_PaymentAccepted
        AddHandler Dataman.CommunicationError, AddressOf Dataman_CommunicationError
        Dataman.Payment()

        If Not stateobj Is Nothing Then
            _Errors = CType(stateobj, String())
        Else
            _Errors = Nothing
        End If
    End Sub

    Public Overrides Sub LeaveState()
        RemoveHandler Dataman.CommunicationError, AddressOf Dataman_CommunicationError
        RemoveHandler Dataman.PaymentAccepted, AddressOf Dataman_PaymentAccepted
    End Sub

#Region "Event Handler"


    Private Sub Dataman_PaymentAccepted(ByVal sender As Object, ByVal e As EventArgs)
        If My.Settings.GateHostAddress <> "" Then
            For Each roomInfo As PMHost.RoomInfo In Dataman.RoomInfoList
                GateClient.PostExit(roomInfo.RoomNumber, roomInfo.RoomNumber)
            Next
        End If
        WinCon.HideProgressWindow()
        If (_Errors Is Nothing) Then
            Dim transaction As TransactionData = Dataman.TransactionData
            If transaction.CreditTran Is Nothing Then
                TransitState(ControlState.Completed)
            Else

                If Not (transaction.CreditOffline) AndAlso transaction.CreditTran.SignRequired Then
                    TransitState(ControlState.SignRequired)
                Else
                    TransitState(ControlState.Completed)
                End If

            End If
        Else
            TransitState(ControlState.Error, _Errors)
        End If
    End Sub

    Private Sub Dataman_CommunicationError(ByVal sender As Object, ByVal e As DataManager.CommunicationErrorEventArgs)
        WinCon.HideProgressWindow()

        TransitState(ControlState.Error, ErrorCodeManager.GetAppErrorCode(e.ErrorCode))
    End Sub

#End Region

End Class
