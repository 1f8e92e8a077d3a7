' Simulates a card payment terminal: each call raises the event a real terminal would report, some
' only after a blocking sleep on the calling thread. EnableCard clears SalesSent. SendSales sets
' SalesSent, records the price that ChargeAmount returns, and then succeeds or fails at random.
' EjectCard reports removal later through a WPF DispatcherTimer, and the transaction detail
' properties return fixed values.
Option Explicit On

Imports System.Management
Public Class NullCatDevice
    Inherits CatDevice


    Private _Amount As Integer

    Public Overrides Sub InitLibrary()

    End Sub

    Public Overrides Sub InitMachine()
        RaiseInitialized(Me, EventArgs.Empty)
    End Sub

    Public Overrides Sub TerminateLibrary()

    End Sub

    Public Overrides Sub CheckCard()
        ' Waits one second, then always reports that a PIN is needed, so callers follow the PIN
        ' path.
        Threading.Thread.Sleep(1000)
        RaiseCardInfo(Me, New CatDevice.CardInfoEventArgs With {.PinRequired = True})
    End Sub

    Public Overrides Sub DisableCard()
        RaiseCardDisabled(Me, EventArgs.Empty)
    End Sub

    Public Overrides Sub EnablePinPad()
        RaisePinPadEnabled(Me, EventArgs.Empty)
    End Sub

    Public Overrides Sub DisablePinPad()
        RaisePinPadDisabled(Me, EventArgs.Empty)
    End Sub

    Public Overrides Sub EjectCard()
        RaiseCardEject(Me, EventArgs.Empty)
        ' A DispatcherTimer ticks on the dispatcher of the thread that created it, so CardRemoved
        ' arrives five seconds after CardEject only if that thread runs a dispatcher loop. The
        ' handler stops the timer, so removal is raised once.
        Dim timer As New System.Windows.Threading.DispatcherTimer
        timer.Interval = New TimeSpan(0, 0, 5)

        AddHandler timer.Tick, Sub(s, e)
                                   RaiseCardRemoved(Me, EventArgs.Empty)
                                   timer.Stop()
                               End Sub

        timer.Start()
    End Sub

    Public Overrides Sub EnableCard()
        SalesSent = False
        RaiseCardEnabled(Me, EventArgs.Empty)

    End Sub

    Public Overrides Function GetControl() As Control
        Return Nothing
    End Function

    Public Overrides Sub SendSales(price As Integer, tax As Integer)
        ' Only price is kept; tax is not used.
        _Amount = price
        SalesSent = True

        Threading.Thread.Sleep(5000)

        ' Rnd returns a value in [0, 1), so about nine calls in ten raise SalesCompleted and the
        ' rest raise an error asking for a PIN retry.
        If Rnd() < 0.9 Then
            RaiseSalesCompleted(Me, New CatDevice.SalesResultEventArgs With {.Succeeded = True})
        Else
            RaiseError(Me, New CatDevice.ErrorEventArgs With {.PinRetryRequied = True})
        End If
    End Sub

    Public Overrides Sub ReadValue()
        RaiseSalesCompleted(Me, New CatDevice.SalesResultEventArgs With {.CancelRequested = False})
    End Sub

    Public Overrides Sub AbortSales()
        ' Raises the same PinAborted event as AbortPinInput, so handlers cannot tell the two calls
        ' apart.
        RaisePinAborted(Me, EventArgs.Empty)
    End Sub

    Public Overrides Sub AutoCancelSales()
        RaiseCancelCompleted(Me, New CatDevice.CancelEventArgs)
    End Sub

    Public Overrides Sub AbortPinInput()
        RaisePinAborted(Me, EventArgs.Empty)
    End Sub

    Public Overrides ReadOnly Property AuthNo As String
        Get
            Return "00000"
        End Get
    End Property

    Public Overrides ReadOnly Property ChargeAmount As Integer
        Get
            ' The last price passed to SendSales; zero until SendSales has been called.
            Return _Amount
        End Get
    End Property

    Public Overrides ReadOnly Property CompanyName As String
        Get
            Return "AAAA"
        End Get
    End Property

    Public Overrides ReadOnly Property Expiration As String
        Get
            Return "0000"
        End Get
    End Property

    Public Overrides ReadOnly Property MemberCode As String
        Get
            Return "0123456789012"
        End Get
    End Property

    Public Overrides ReadOnly Property SequenceNo As String
        Get
            Return "0123456789"
        End Get
    End Property

    Public Overrides ReadOnly Property SlipNo As String
        Get
            Return "9999999"
        End Get
    End Property

    Public Overrides ReadOnly Property TerminalNo As String
        Get
            Return "0123456"
        End Get
    End Property

    Public Overrides ReadOnly Property TransactionType As String
        Get
            Return "売上"
        End Get
    End Property

    Public Overrides ReadOnly Property TrnDate As Date
        Get
            ' Nothing on a Date yields the default Date value, not a null.
            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property KID As String
        Get
            Return "000"
        End Get
    End Property

    Public Overrides ReadOnly Property ProductDiv As String
        Get
            Return "0000"
        End Get
    End Property
End Class
