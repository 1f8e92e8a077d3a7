' Drives a touch-screen dialog where a customer chooses how many points to put toward a bill:
' none, the maximum allowed, or an amount typed on a ten-key pad. On load, it reads the room
' summary from the DataManager singleton and works out a cap. Radio selection and key presses
' update InputCodeText, which the XAML binds to through DataContext. Enter opens a confirmation
' modal, and its OK writes the choice back to DataManager before handing control to the
' WindowController with "Enter". Display refreshes and cancels are also routed through that
' controller.
Imports System.Windows
Imports System.Windows.Input

Public Class UsePointWindow
    Inherits System.Windows.Window
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "プロパティ"
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler _
                    Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private _WinCon As WindowController

    ''' <summary>
    ''' Set on the first OK so that later OK presses on this window do nothing; only that handler
    ''' assigns it.
    ''' </summary>
    Private _Waiting As Boolean = False

    ''' <summary>
    ''' Decides which layout UpdateView applies: the expanded one with the input grid, or the
    ''' compact one.
    ''' </summary>
    Public _PointInputCheck As Boolean

    Public _UsablePoint As Integer

    Public _TotalAmount As Integer

    ''' <summary>
    ''' The smaller of usable points and the bill total. It caps ten-key input and is the amount
    ''' used by the all-points option.
    ''' </summary>
    Public _MaxUsable As Integer

    Public _Input As String = "0"

    Public Property InputCodeText As String
        Get
            Return _Input
        End Get
        Set(value As String)
            If _Input <> value Then
                _Input = value
            End If
            ' Raises the notification even when the value is unchanged, so the bound display is
            ' refreshed on every assignment.
            RaisePropertyChanged("InputCodeText")
        End Set
    End Property

    'NotifyPropertyChanged  
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        'イベントが null（イベントハンドラが 1 つも追加されていない）場合を回避  
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

#End Region

#Region "コンストラクタ"
    Public Sub New(wincon As WindowController)
        InitializeComponent()
        ' Binding to itself lets the XAML read InputCodeText and hear its change notifications.
        DataContext = Me
        _WinCon = wincon
    End Sub
#End Region

#Region "ロード/クローズ"

    Private Sub UsePointWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded 'ロード

        Dim RoomInfo As PMHost.RoomInfo = DataManager.GetInstance.SummaryRoomInfo

        _UsablePoint = RoomInfo.PointUsable
        ' Points already applied are added back so the total reflects the full charge: with
        ' BilledAmount 1,700 and PointUse 300, the total is 2,000.
        _TotalAmount = If(RoomInfo.PointUse > 0, RoomInfo.BilledAmount + RoomInfo.PointUse, RoomInfo.BilledAmount)
        ' Takes the minimum. With 5,000 usable points and a 2,000 total, the cap is 2,000.
        _MaxUsable = If(_UsablePoint < _TotalAmount, _UsablePoint, _TotalAmount)
        TotalAmountText.Text = _TotalAmount.ToString("N0")
        UsablePointText.Text = _UsablePoint.ToString("N0")
        InputPointMessageText.Text = $"ポイントを指定して使う({RoomInfo.PointAvailable.ToString("N0")}pt所有)"
        ' Resets the typed amount on every load before Clear also hides the active delete button.
        InputCodeText = "0"
        Clear()
        _PointInputCheck = False
        UpdateView()

        ' These handlers are attached on load and detached in the Closed handler, so each
        ' subscription is paired with a removal.
        AddHandler Modal.ModalButtonClick, AddressOf Modal_ButtonClick
        AddHandler TenKey.TenKeyButtonClick, AddressOf TenKeyInput

    End Sub

    Private Sub UsePointWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed 'クローズ

        RemoveHandler Modal.ModalButtonClick, AddressOf Modal_ButtonClick
        RemoveHandler TenKey.TenKeyButtonClick, AddressOf TenKeyInput

    End Sub
#End Region

#Region "ヘッダフッダ"
    'お会計中断
    Private Sub PaymentCancelButton_ButtonClick(sender As Object, e As RoutedEventArgs) Handles PaymentCancelButton.ButtonClick
        Modal.ModalType = ModalControl.ModalTypes.PaymentCancel
        Modal.UpdateModalType()
        Modal.Visibility = Windows.Visibility.Visible
    End Sub

    'お会計
    Private Sub EnterButton_ButtonClick(sender As Object, e As RoutedEventArgs) Handles EnterButton.ButtonClick
        Modal.ModalType = ModalControl.ModalTypes.UsePointOK
        ' The same branch order is repeated in the OK handler, so the confirmation text matches
        ' what is finally stored.
        If NotUse.IsChecked Then
            Modal.TitleText = "ポイントを使用しません。" & vbCrLf & "よろしいですか？"
        ElseIf AllUse.IsChecked Then
            Modal.TitleText = _MaxUsable.ToString() & "pt使用します。" & vbCrLf & "よろしいですか？"
        ElseIf InputPoint.IsChecked Then
            ' The text only ever holds digits built by TenKeyInput or "0" from Clear. An explicit
            ' entry of 0 is treated the same as choosing not to use points.
            If Integer.Parse(InputCodeText) = 0 Then
                Modal.TitleText = "ポイントを使用しません。" & vbCrLf & "よろしいですか？"
            Else
                Modal.TitleText = InputCodeText & "pt使用します。" & vbCrLf & "よろしいですか？"
            End If
        End If
        Modal.MessageText = ""
        Modal.UpdateModalType()
        Modal.Visibility = Windows.Visibility.Visible
    End Sub

#End Region

#Region "オペレーション"

    Private Sub DeleteButton_ButtonClick(sender As Object, e As RoutedEventArgs) Handles DeleteButton.ButtonClick
        Clear()
        '表示更新
        _WinCon.NotifyClick(Me, "Dummy")
    End Sub

#End Region

#Region "モーダル"
    ''' <summary>
    ''' The modal is hidden first whatever was pressed. Any button other than PaymentCancel or OK
    ''' only triggers a display refresh.
    ''' </summary>
    Private Sub Modal_ButtonClick(sender As Object, e As ModalControl.ModalButtonEventArgs)
        Modal.Visibility = Windows.Visibility.Collapsed
        If e.ButtonType = "PaymentCancel" Then

            _WinCon.NotifyClick(Me, "PaymentCancel")

        ElseIf e.ButtonType = "OK" Then
            ' After the first OK, the progress overlay is shown and further OK presses are
            ' ignored.
            If Not _Waiting Then
                _Waiting = True
                Progress.Visibility = Windows.Visibility.Visible

                Dim DMGR As DataManager = DataManager.GetInstance

                If NotUse.IsChecked Then
                    DMGR.UsePoint = False
                    DMGR.UsePointInput = 0
                ElseIf AllUse.IsChecked Then
                    DMGR.UsePoint = True
                    DMGR.UsePointInput = _MaxUsable
                ElseIf InputPoint.IsChecked Then
                    If Integer.Parse(InputCodeText) = 0 Then
                        DMGR.UsePoint = False
                        DMGR.UsePointInput = 0
                    Else
                        DMGR.UsePoint = True
                        ' The stored amount is at most _MaxUsable, because TenKeyInput never lets
                        ' the text exceed it.
                        DMGR.UsePointInput = Integer.Parse(InputCodeText)
                    End If
                End If

                _WinCon.NotifyClick(Me, "Enter")
                Exit Sub
            End If
        Else
            '表示更新
            _WinCon.NotifyClick(Me, "Dummy")
        End If
    End Sub
#End Region

#Region "テンキー入力"

    Private Sub TenKeyInput(sender As Object, e As SmallTenKeyControl.TenKeyButtonEventArgs)
        ' Appends a digit, but clamps to the cap. With a cap of 1,500 and text "150", pressing 3
        ' gives 1503, so the text becomes "1500".
        If Not InputCodeText = "0" Then
            If _MaxUsable < Integer.Parse(InputCodeText & e.Input) Then
                InputCodeText = _MaxUsable.ToString
            Else
                InputCodeText &= e.Input
            End If
        Else
            ' While the text is "0", pressing 0 changes nothing, so no leading zeros can build up.
            ' The first non-zero key replaces the text and enables the delete button.
            If Not e.Input = "0" Then
                DeleteButton.Visibility = Windows.Visibility.Visible
                DisabledDeleteButton.Visibility = Windows.Visibility.Collapsed

                If _MaxUsable < Integer.Parse(e.Input) Then
                    InputCodeText = _MaxUsable.ToString
                Else
                    InputCodeText = e.Input
                End If
            End If
        End If
        '表示更新
        _WinCon.NotifyClick(Me, "Dummy")
    End Sub


#End Region


#Region "ポップアップ系"

    Private Sub InputPoint_Checked(sender As Object, e As RoutedEventArgs) Handles InputPoint.Checked
        _PointInputCheck = True
        UpdateView()
        _WinCon.NotifyClick(Me, "Dummy")

    End Sub
    Private Sub InputPoint_Unchecked(sender As Object, e As RoutedEventArgs) Handles InputPoint.Unchecked
        ' Unchecking discards the typed amount, so returning to this option starts again from 0.
        Clear()
        _PointInputCheck = False
        UpdateView()
    End Sub


    ''' <summary>
    ''' Shows or collapses the input grid and resizes the two rows to match. The larger heights are
    ''' used when the pad is visible.
    ''' </summary>
    Private Sub UpdateView()
        If _PointInputCheck Then
            PointInputGrid.Visibility = Windows.Visibility.Visible
            PointGridRow.Height = New GridLength(1236)
            EnterGridRow.Height = New GridLength(230)
        Else
            PointInputGrid.Visibility = Windows.Visibility.Collapsed
            PointGridRow.Height = New GridLength(550)
            EnterGridRow.Height = New GridLength(182)
        End If
    End Sub


    ''' <summary>
    ''' Restores the initial input state: the amount is "0" and only the disabled delete button is
    ''' shown.
    ''' </summary>
    Private Sub Clear()
        InputCodeText = "0"
        DeleteButton.Visibility = Windows.Visibility.Collapsed
        DisabledDeleteButton.Visibility = Windows.Visibility.Visible
    End Sub

#End Region

#Region "イベント"

    Private Sub NotUse_Checked(sender As Object, e As RoutedEventArgs) Handles NotUse.Checked
        ' Guards the case where this runs before the constructor has stored the controller, as it
        ' would if the box were checked during InitializeComponent.
        If _WinCon IsNot Nothing Then
            _WinCon.NotifyClick(Me, "Dummy")
        End If

    End Sub

    Private Sub AllUse_Checked(sender As Object, e As RoutedEventArgs) Handles AllUse.Checked
        _WinCon.NotifyClick(Me, "Dummy")

    End Sub

    ''' <summary>
    ''' The large buttons only check the matching radio button, and that radio button's Checked
    ''' handler does the rest.
    ''' </summary>
    Private Sub NotUseButton_Click(sender As Object, e As RoutedEventArgs) Handles NotUseButton.Click
        NotUse.IsChecked = True
    End Sub

    Private Sub AllUseButton_Click(sender As Object, e As RoutedEventArgs) Handles AllUseButton.Click
        AllUse.IsChecked = True

    End Sub

    Private Sub InputPointButton_Click(sender As Object, e As RoutedEventArgs) Handles InputPointButton.Click
        InputPoint.IsChecked = True
    End Sub

    ''' <summary>
    ''' Marking the event handled stops WPF from shifting the whole window when a touch scroll
    ''' reaches the end of its content.
    ''' </summary>
    Private Sub ScrollViewer_ManipulationBoundaryFeedback(sender As Object, e As ManipulationBoundaryFeedbackEventArgs)
        e.Handled = True
    End Sub

#End Region


End Class
