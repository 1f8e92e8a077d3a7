''' <summary>
''' Completes an exchange. It shows progress, stops deposits, reads the deposited counts per
''' denomination and asks the money unit to pay out the same value in smaller units. When the
''' withdrawal callback arrives it moves to ExchangeCompleted. _CallbackEnabled stops either
''' callback from acting after LeaveState.
''' </summary>
Public Class ExchangeCompletingState
    Inherits StateBase

    Public Sub New()
        MyBase.New(ControlState.ExchangeCompleting)
    End Sub

    Private _CallbackEnabled As Boolean

    Public Overrides Sub EnterState(stateobj As Object)
        AddHandler MoneyUnit.OnError, AddressOf MoneyUnit_OnError
        AddHandler MoneyUnit.DepositAmountChanged, AddressOf MoneyUnit_DepositAmountChanged
        WinCon.ShowProgressWindow()
        _CallbackEnabled = True
        MoneyUnit.DisallowDeposit(AddressOf DisallowDepositCallback)
    End Sub

    Public Overrides Sub LeaveState()
        _CallbackEnabled = False

        RemoveHandler MoneyUnit.OnError, AddressOf MoneyUnit_OnError
        RemoveHandler MoneyUnit.DepositAmountChanged, AddressOf MoneyUnit_DepositAmountChanged
    End Sub

    Private Sub DisallowDepositCallback()
        ' Accumulators for the first, second, third, fifth and seventh Withdrawal arguments.
        Dim n1, n5, n10, n500, n2000 As Integer

        If _CallbackEnabled Then

            Logger.WriteTrace("DEBUG", "DisallowDepositCallback")

            ' The counts text is split on commas and semicolons into denomination:count entries,
            ' and each entry needs a colon and a numeric count.
            Dim depositcounts() As String = MoneyUnit.GetDepositCounts().Split(","c, ";"c)

            For i = 0 To depositcounts.Length - 1
                Dim mc() As String = depositcounts(i).Split(":"c)
                ' Larger items are re-expressed as multiples of a smaller unit; for example, 500:1
                ' and 1000:2 give n500 = 5 + 20 = 25, and 100:3 adds 30 to n10; denominations not
                ' listed are ignored.
                Select Case mc(0)
                    Case "1"
                        n1 += Int32.Parse(mc(1))
                    Case "5"
                        n5 += Int32.Parse(mc(1))
                    Case "10"
                        n10 += Int32.Parse(mc(1))
                    Case "50"
                        n10 += Int32.Parse(mc(1)) * 5
                    Case "100"
                        n10 += Int32.Parse(mc(1)) * 10
                    Case "500"
                        n500 += Int32.Parse(mc(1)) * 5
                    Case "1000"
                        n500 += Int32.Parse(mc(1)) * 10
                    Case "2000"
                        n2000 += Int32.Parse(mc(1)) * 2
                    Case "5000"
                        n2000 += Int32.Parse(mc(1)) * 5
                    Case "10000"
                        n2000 += Int32.Parse(mc(1)) * 10

                End Select
            Next

            ' Zero is passed for every position this state does not fill.
            MoneyUnit.Withdrawal(n1, n5, n10, 0, n500, 0, n2000, 0, 0, 0, AddressOf FinishDepositCallback)
        End If
    End Sub

    Private Sub FinishDepositCallback()
        If _CallbackEnabled Then
            TransitState(ControlState.ExchangeCompleted, Nothing)
        End If
    End Sub


    Private Sub MoneyUnit_DepositAmountChanged(sender As Object, e As MoneyUnit.MoneyEventArgs)
        Logger.WriteTrace("DEBUG", "DepositAmountChanged2")
    End Sub

    Private Sub MoneyUnit_OnError(sender As Object, e As MoneyUnit.ErrorEventArgs)
        TransitState(ControlState.Error, New String() {e.Code, e.AdditionalInformation})
    End Sub
End Class
