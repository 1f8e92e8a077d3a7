''' <summary>
''' Base class for card readers. Subclasses override Init, Start, Stop, Terminate and GetControl,
''' which do nothing here, and report each card through RaiseCardRead. RaiseCardRead raises CardRead
''' inside WindowController.GetInstance().Invoke, so handlers run wherever that controller's Invoke
''' dispatches them. CardReadEventArgs carries the card ID plus arrays of card types and card data.
''' The TYPE_ constants give the string values used to name card types.
''' </summary>
Public Class ICReader

    Public Const TYPE_TypeA As String = "NFCA"
    Public Const TYPE_Felica As String = "NFCF"
    Public Const TYPE_TECOES As String = "TECOES"

    Public Event CardRead(ByVal sender As Object, ByVal e As CardReadEventArgs)

    Private _SupportedCardTypes As String
    Public Overridable ReadOnly Property SupportedCardTypes As String
        Get
            Return _SupportedCardTypes
        End Get
    End Property

    Public Overridable Sub Init()

    End Sub

    Public Overridable Sub Terminate()

    End Sub

    Public Overridable Sub Start()

    End Sub

    Public Overridable Sub [Stop]()

    End Sub

    Protected Sub RaiseCardRead(ByVal e As CardReadEventArgs)
        WindowController.GetInstance().Invoke(
            Sub() RaiseEvent CardRead(Me, e)
        )
    End Sub

    Public Overridable Function GetControl() As System.Windows.Forms.Control
        Return Nothing
    End Function

    Public Class CardReadEventArgs
        Inherits EventArgs

        Public CardID As String
        Public CardTypes As String()
        Public CardData As String()

    End Class

End Class
