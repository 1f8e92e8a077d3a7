' Provides the WPF controls for a payment screen: a modal dialog, a template selector for order
' lists, and a progress control. The modal reads its integer ModalType when it loads and uses it
' to choose which panels are visible. When one of its buttons is clicked, it turns that same
' ModalType into a button name, logs it and raises ModalButtonClick with the name. The template
' selector gives the last item of its ListView a separate template.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports SELNOTIA.ColorConverterSpace
''' <summary>
''' Setting DataContext to the control itself lets bindings in the control's XAML that have no
''' explicit source resolve against TitleText, MessageText, CouponName and ModalType.
''' </summary>
Public Class ModalControl
    Inherits UserControl
    Public Shared ReadOnly TitleTextProperty As DependencyProperty =
        DependencyProperty.Register("TitleText", GetType(String), GetType(ModalControl), New PropertyMetadata(Nothing))
    Public Shared ReadOnly MessageTextProperty As DependencyProperty =
        DependencyProperty.Register("MessageText", GetType(String), GetType(ModalControl), New PropertyMetadata(Nothing))
    ''' <summary>
    ''' The layout and the button names are driven only by this value. Setting it does not relayout
    ''' the dialog by itself; UpdateModalType must run again.
    ''' </summary>
    Public Shared ReadOnly ModalTypeProperty As DependencyProperty =
        DependencyProperty.Register("ModalType", GetType(Integer), GetType(ModalControl), New PropertyMetadata(Nothing))
    Public Shared ReadOnly CouponNameProperty As DependencyProperty =
        DependencyProperty.Register("CouponName", GetType(String), GetType(ModalControl), New PropertyMetadata(Nothing))
    Public Sub New()
        InitializeComponent()
        DataContext = Me
    End Sub
    Public Property TitleText As String
        Get
            Return GetValue(TitleTextProperty)
        End Get
        Set(ByVal value As String)
            SetValue(TitleTextProperty, value)
        End Set
    End Property
    Public Property MessageText As String
        Get
            Return GetValue(MessageTextProperty)
        End Get
        Set(ByVal value As String)
            SetValue(MessageTextProperty, value)
        End Set
    End Property
    Public Property CouponName As String
        Get
            Return GetValue(CouponNameProperty)
        End Get
        Set(ByVal value As String)
            SetValue(CouponNameProperty, value)
        End Set
    End Property
    Public Property ModalType As Integer
        Get
            Return GetValue(ModalTypeProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(ModalTypeProperty, value)
        End Set
    End Property
    Public Event ModalButtonClick As EventHandler(Of ModalButtonEventArgs)
    ''' <summary>
    ''' Layout is applied once, on Loaded, so the caller should set ModalType before the control is
    ''' shown.
    ''' </summary>
    Private Sub ModalControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdateModalType()
    End Sub
    ''' <summary>
    ''' Each case sets the visibility of the same seven elements, so the outcome never depends on
    ''' the previous type. Only case 1 and the default case assign TitleText and MessageText. Every
    ''' other case keeps whatever text the caller set.
    ''' </summary>
    Public Sub UpdateModalType()
        Select Case ModalType
            Case 1
                TitleText = "お支払いは完了していません"
                ' Two CR LF pairs split this message into three lines. The default case below uses
                ' one pair, so its message has two lines.
                MessageText = "本当にお支払いを中止しますか？" + Chr(13) + Chr(10) + "受付・会計画面に戻りますが" + Chr(13) + Chr(10) + "よろしいですか？"
                Grid1.Visibility = Visibility.Visible
                Grid4.Visibility = Visibility.Collapsed
                Grid5.Visibility = Visibility.Collapsed
                Grid6.Visibility = Visibility.Collapsed
                CloseButton.Visibility() = Visibility.Collapsed
                Message.Visibility = Visibility.Visible
                CouponBorder.Visibility = Visibility.Collapsed
            Case 2
                Grid1.Visibility = Visibility.Collapsed
                Grid4.Visibility = Visibility.Collapsed
                Grid5.Visibility = Visibility.Collapsed
                Grid6.Visibility = Visibility.Collapsed
                CloseButton.Visibility() = Visibility.Visible
                Message.Visibility = Visibility.Visible
                CouponBorder.Visibility = Visibility.Collapsed
            Case 3
                Grid1.Visibility = Visibility.Collapsed
                Grid4.Visibility = Visibility.Collapsed
                Grid5.Visibility = Visibility.Collapsed
                Grid6.Visibility = Visibility.Collapsed
                CloseButton.Visibility() = Visibility.Collapsed
                Message.Visibility = Visibility.Visible
                CouponBorder.Visibility = Visibility.Collapsed
            Case 4
                Grid1.Visibility = Visibility.Collapsed
                Grid4.Visibility = Visibility.Visible
                Grid5.Visibility = Visibility.Collapsed
                Grid6.Visibility = Visibility.Collapsed
                CloseButton.Visibility() = Visibility.Collapsed
                Message.Visibility = Visibility.Visible
                CouponBorder.Visibility = Visibility.Collapsed
            ' Case 5 is the only case that hides Message and shows CouponBorder. Case 7 shows the
            ' same Grid5 buttons but keeps Message instead.
            Case 5
                Grid1.Visibility = Visibility.Collapsed
                Grid4.Visibility = Visibility.Collapsed
                Grid5.Visibility = Visibility.Visible
                Grid6.Visibility = Visibility.Collapsed
                CloseButton.Visibility() = Visibility.Collapsed
                Message.Visibility = Visibility.Collapsed
                CouponBorder.Visibility = Visibility.Visible
            Case 6
                Grid1.Visibility = Visibility.Collapsed
                Grid4.Visibility = Visibility.Collapsed
                Grid5.Visibility = Visibility.Collapsed
                Grid6.Visibility = Visibility.Visible
                CloseButton.Visibility() = Visibility.Collapsed
                Message.Visibility = Visibility.Visible
                CouponBorder.Visibility = Visibility.Collapsed
            Case 7
                Grid1.Visibility = Visibility.Collapsed
                Grid4.Visibility = Visibility.Collapsed
                Grid5.Visibility = Visibility.Visible
                Grid6.Visibility = Visibility.Collapsed
                CloseButton.Visibility() = Visibility.Collapsed
                Message.Visibility = Visibility.Visible
                CouponBorder.Visibility = Visibility.Collapsed
            ' This runs for 0 and for any number outside 1–7. It also collapses Message, so the
            ' MessageText assigned here is not shown through that element.
            Case Else
                TitleText = "お支払いは完了していません"
                MessageText = "本当にお支払いを中止しますか？" + Chr(13) + Chr(10) + "受付・会計画面に戻りますがよろしいですか？"
                Grid1.Visibility = Visibility.Visible
                Grid4.Visibility = Visibility.Collapsed
                Grid5.Visibility = Visibility.Collapsed
                Grid6.Visibility = Visibility.Collapsed
                CloseButton.Visibility() = Visibility.Collapsed
                Message.Visibility = Visibility.Collapsed
                CouponBorder.Visibility = Visibility.Collapsed
        End Select
    End Sub
    ''' <summary>
    ''' All four first-position buttons share this handler. The name raised depends on ModalType,
    ''' not on which button fired. For types 2, 3 or any other value, the name stays empty.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles Button1_1.ButtonClick, Button4_1.ButtonClick, Button5_1.ButtonClick, Button6_1.ButtonClick
        Dim type As String = ""
        Select Case ModalType
            Case 1
                type = "Continue"
            Case 4
                type = "Fix"
            Case 5, 7
                type = "Cancel"
            Case 6
                type = "Top"
        End Select
        ' The first argument is built as "ModalType" followed by the number, for example
        ' "ModalType5" when ModalType is 5.
        Logger.WriteTrace("ModalType" + ModalType.ToString, "ButtonClick {0}", type)
        RaiseEvent ModalButtonClick(Me, New ModalButtonEventArgs(type))
    End Sub
    ''' <summary>
    ''' This is the second-position counterpart of Button1_Click, with the same ModalType lookup.
    ''' Types 5 and 7 again share a name, and unlisted types raise an empty name.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As RoutedEventArgs) Handles Button1_2.ButtonClick, Button4_2.ButtonClick, Button5_2.ButtonClick, Button6_2.ButtonClick
        Dim type As String = ""
        Select Case ModalType
            Case 1
                type = "PaymentCancel"
            Case 4
                type = "Yes"
            Case 5, 7
                type = "OK"
            Case 6
                type = "CouponClose"
        End Select
        Logger.WriteTrace("ModalType" + ModalType.ToString, "ButtonClick {0}", type)
        RaiseEvent ModalButtonClick(Me, New ModalButtonEventArgs(type))
    End Sub

    ''' <summary>
    ''' Close is raised whatever ModalType is. UpdateModalType makes CloseButton visible only in
    ''' case 2.
    ''' </summary>
    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs) Handles CloseButton.ButtonClick
        Logger.WriteTrace("ModalType" + ModalType.ToString, "ButtonClick Close")
        RaiseEvent ModalButtonClick(Me, New ModalButtonEventArgs("Close"))
    End Sub

    ''' <summary>
    ''' Carries the button name that listeners compare against strings such as "Continue", "Yes" or
    ''' "Close". It may be an empty string.
    ''' </summary>
    Public Class ModalButtonEventArgs
        Inherits EventArgs
        Public Property ButtonType As String
        Public Sub New(type As String)
            Me.ButtonType = type
        End Sub
    End Class

End Class

''' <summary>
''' Lets a ListView style its final row differently from the others. ParentListView must be assigned
''' for this to work; without it every row gets NormalTemplate.
''' </summary>
Public Class OrderItemTemplateSelector
    Inherits DataTemplateSelector

    Public Property NormalTemplate As DataTemplate
    Public Property LastTemplate As DataTemplate
    Public Property ParentListView As ListView
    ''' <summary>
    ''' The position comes from IndexOf, which returns the first equal entry. If the last item also
    ''' appears earlier in the list, its row gets NormalTemplate. With 3 items, index 2 equals Count
    ''' − 1, so that row gets LastTemplate.
    ''' </summary>
    Public Overrides Function SelectTemplate(ByVal item As Object, ByVal container As DependencyObject) As DataTemplate
        If ParentListView Is Nothing = True Then
            Return NormalTemplate
        End If

        'そのリストのデータのIndexを取得
        'IndexとそのリストのItem数と比較をする
        '等しければ最後のデータであるので最後のデータ用のテンプレートを返す
        '等しくなければ通常テンプレートを返す
        If ParentListView.Items.IndexOf(item) = ParentListView.Items.Count - 1 Then
            ' This branch is also taken when the list is empty and the item is not found, because
            ' IndexOf returns −1 and Count − 1 is also −1.
            Return LastTemplate
        Else
            Return NormalTemplate
        End If

    End Function

End Class
''' <summary>
''' A user control whose code only loads its XAML. It adds no properties or events.
''' </summary>
Public Class ProgressControl
    Inherits UserControl

    Public Sub New()

        ' この呼び出しは、デザイナで必要です。
        InitializeComponent()

    End Sub

End Class
