' Turns presses of the ten digit buttons Num0 to Num9 into one TenKeyButtonClick event, so a host
' subscribes once rather than to each button. The nested TenKeyButtonEventArgs carries the pressed
' digit as text in Input.
Partial Public Class SmallTenKeyControl
    Inherits System.Windows.Controls.UserControl

    Public Event TenKeyButtonClick As EventHandler(Of TenKeyButtonEventArgs)
    Public Sub New()

        ' この呼び出しは、InitializeComponent() メソッドで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
    End Sub

    Private Sub SmallTenkeyControl_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
    End Sub

    Private Sub SmallTenkeyControl_Unloaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Unloaded
    End Sub

    Private Sub TenKeyButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles Num1.ButtonClick, Num2.ButtonClick, Num3.ButtonClick, Num4.ButtonClick, Num5.ButtonClick, Num6.ButtonClick, Num7.ButtonClick, Num8.ButtonClick, Num9.ButtonClick, Num0.ButtonClick
        ' The digit comes from the button's name, so a button named Num7 yields "7". Renaming a
        ' button changes what is reported, and a sender that is not an ImageButton2 makes the cast
        ' throw.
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
