Partial Public Class MainWindow
    Inherits System.Windows.Window

    Friend WithEvents Clock As Global.SELNOTIA.ClockControl

    Friend WithEvents TopWindowGrid As Global.System.Windows.Controls.Grid

    Friend WithEvents TopBackgroundImage As Global.System.Windows.Controls.Image

    Friend WithEvents CheckinButton As Global.SELNOTIA.ImageButton2

    Friend WithEvents DisabledCheckin As Global.System.Windows.Controls.Image

    Friend WithEvents JoinRoomButton As Global.SELNOTIA.ImageButton2

    Friend WithEvents DisabledJoinRoom As Global.System.Windows.Controls.Image

    Friend WithEvents CheckoutButton As Global.SELNOTIA.ImageButton2

    Friend WithEvents DisabledCheckout As Global.System.Windows.Controls.Image

    Friend WithEvents LeaveRoomButton As Global.SELNOTIA.ImageButton2

    Friend WithEvents DisabledLeaveRoom As Global.System.Windows.Controls.Image

    Friend WithEvents ButtonA As Global.System.Windows.Controls.Button

    Friend WithEvents ButtonB As Global.System.Windows.Controls.Button

    Friend WithEvents Modal As Global.SELNOTIA.ModalControl

    Friend WithEvents CheckoutGrid As Global.System.Windows.Controls.Grid

    Friend WithEvents CheckoutBackgroundImage As Global.System.Windows.Controls.Image

    Friend WithEvents TopButton As Global.SELNOTIA.ImageButton2

    Friend WithEvents CodeArea As Global.System.Windows.Controls.TextBox

    Friend WithEvents MoneyHost As Global.System.Windows.Forms.Integration.WindowsFormsHost

    Friend WithEvents PrinterHost As Global.System.Windows.Forms.Integration.WindowsFormsHost

    Friend WithEvents ScannerHost As Global.System.Windows.Forms.Integration.WindowsFormsHost

    Friend WithEvents CATHost As Global.System.Windows.Forms.Integration.WindowsFormsHost

    Friend WithEvents ICHost As Global.System.Windows.Forms.Integration.WindowsFormsHost

    Friend WithEvents StatusIndicator As Global.System.Windows.Controls.Label

    Friend WithEvents OldWindowGrid As Global.System.Windows.Controls.Grid

    Friend WithEvents BackgroundTop As Global.System.Windows.Controls.Image

    Friend WithEvents ScanBarcode As Global.System.Windows.Controls.Image

    Friend WithEvents TestMode As Global.System.Windows.Controls.Label

    Friend WithEvents BackButton As Global.System.Windows.Controls.Button

    Friend WithEvents SelectBox As Global.System.Windows.Controls.Grid

    Friend WithEvents CheckInBox As Global.System.Windows.Controls.Grid

    Friend WithEvents SuspendBox As Global.System.Windows.Controls.Grid

    Friend WithEvents SuspendMessage As Global.System.Windows.Controls.TextBlock

    Friend WithEvents MaskBox As Global.System.Windows.Controls.Grid

    Friend WithEvents LangButtons As Global.System.Windows.Controls.StackPanel

    Friend WithEvents LangButtonJA As Global.System.Windows.Controls.Button

    Friend WithEvents LangButtonEN As Global.System.Windows.Controls.Button

    Friend WithEvents LangButtonKO As Global.System.Windows.Controls.Button

    Friend WithEvents LangButtonCN As Global.System.Windows.Controls.Button

    Friend WithEvents MoneyExchange As Global.System.Windows.Controls.Button

    Friend WithEvents ManagerLock As Global.System.Windows.Controls.Grid
End Class
