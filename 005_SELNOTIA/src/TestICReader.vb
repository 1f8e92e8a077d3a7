''' <summary>
''' Simulates an IC card reader for testing: a background thread polls a shared flag every 100 ms,
''' and when DoTest has set it and Start has activated this reader, it calls RaiseCardRead with the
''' next row of TestData. Rows are used in turn and wrap around, and each event reports TYPE_TECOES.
''' </summary>
Public Class TestICReader
    Inherits ICReader

    Private _Worker As New System.Threading.Thread(AddressOf WorkerProc)
    Private _Active As Boolean
    Private _Index As Integer

    Private Shared TestFlag As New System.Threading.AutoResetEvent(False)
    Private Shared TestData(,) As String = {
        {"11223344556677", "1"},
        {"77665544332211", "2"}
    }

    Public Overrides ReadOnly Property SupportedCardTypes As String
        Get
            Return String.Join(",", {
            ICReader.TYPE_TypeA,
            ICReader.TYPE_TECOES
        })
        End Get
    End Property

    Public Sub New()
        _Worker.IsBackground = True
        _Worker.Start()
    End Sub

    Public Overrides Sub Start()
        _Active = True
    End Sub

    Public Overrides Sub [Stop]()
        _Active = False
    End Sub

    Private Sub WorkerProc()
        While True
            ' WaitOne with zero timeout consumes the signal before _Active is checked, so a DoTest
            ' made while stopped is discarded.
            If TestFlag.WaitOne(0, False) AndAlso _Active Then
                WindowController.GetInstance().Invoke(
                    Sub()
                        PostTestData()
                    End Sub
                )
            End If
            System.Threading.Thread.Sleep(100)
        End While
    End Sub

    Private Sub PostTestData()
        Dim Index As Integer = _Index
        ' With two rows the index goes 0, 1, 0, so calls alternate between the two card IDs.
        _Index = (_Index + 1) Mod TestData.GetLength(0)

        Dim Args As New CardReadEventArgs
        Args.CardID = TestData(Index, 0)
        Args.CardTypes = New String() {ICReader.TYPE_TECOES}
        Args.CardData = New String() {TestData(Index, 1)}

        RaiseCardRead(Args)
    End Sub

    Public Shared Sub DoTest()
        TestFlag.Set()
    End Sub
End Class
