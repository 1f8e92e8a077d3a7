' Routes the ten digit buttons to one handler that raises TenKeyButtonClick with the digit as
' text. Its nested TenKeyButtonEventArgs is a different type from SmallTenKeyControl's, so one
' handler signature cannot serve both events.
Partial Public Class TenKeyControl
    Inherits System.Windows.Controls.UserControl
    Public Event TenKeyButtonClick As EventHandler(Of TenKeyButtonEventArgs)
    Public Sub New()

        ' この呼び出しは、InitializeComponent() メソッドで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
    End Sub
    Private Sub TenKeyButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles Num1.ButtonClick, Num2.ButtonClick, Num3.ButtonClick, Num4.ButtonClick, Num5.ButtonClick, Num6.ButtonClick, Num7.ButtonClick, Num8.ButtonClick, Num9.ButtonClick, Num0.ButtonClick
        ' Strips "Num" from the clicked ImageButton2's name, so Num0 gives "0". The result is only
        ' as correct as the button names.
        Dim tenKeyInput As String = CType(sender, ImageButton2).Name.Replace("Num", "")
        RaiseEvent TenKeyButtonClick(Me, New TenKeyButtonEventArgs(tenKeyInput))
    End Sub

    Public Class TenKeyButtonEventArgs
        Inherits System.EventArgs
        Public Property Input As String
        Public Sub New(ByVal i As String)
            Me.Input = i
        End Sub
    End Class
End Class
