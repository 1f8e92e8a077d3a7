''' <summary>
''' ALMEX端末用のダミーコントロール。ActiveXは持たず、ウィンドウハンドル (Handle) を
''' almexemv.dll の EmvInitial/EmvFinal に渡すためだけに画面に置かれる。
''' </summary>
Public Class DUMMYCatContainer
    Inherits System.Windows.Forms.UserControl

End Class
