' A room tile that shows an image, a status overlay and a booking mark, and re-raises its inner
' button's click as its own Click event. ImagePath and RoomStatus are dependency properties whose
' change callbacks update the image and the overlay. The _UpdateRequired flag starts True so the
' first render applies both. UpdateStatus clears the flag, after which later renders skip the
' refresh.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Class RoomButton
    Public Event Click(sender As Object, e As RoutedEventArgs)

    ''' <summary>
    ''' Each change to the path reloads the image straight away.
    ''' </summary>
    Public Shared ReadOnly ImagePathProperty As DependencyProperty =
        DependencyProperty.Register("ImagePath", GetType(String), GetType(RoomButton), New FrameworkPropertyMetadata(AddressOf OnImagePathChanged))

    ''' <summary>
    ''' Each change to the status sets the update flag and redraws the overlay.
    ''' </summary>
    Public Shared ReadOnly RoomStatusProperty As DependencyProperty =
        DependencyProperty.Register("RoomStatus", GetType(Integer), GetType(RoomButton), New FrameworkPropertyMetadata(AddressOf OnStatusChanged))

    Public Property ImagePath As String
        Get
            Return CStr(GetValue(ImagePathProperty))
        End Get
        Set(value As String)
            SetValue(ImagePathProperty, value)
        End Set
    End Property

    Public Property RoomStatus As Integer
        Get
            Return CInt(GetValue(RoomStatusProperty))
        End Get
        Set(value As Integer)
            SetValue(RoomStatusProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' RoomNo has no visual effect inside this control.
    ''' </summary>
    Public Property RoomNo As Integer
    Private _Booking As Boolean
    ''' <summary>
    ''' Setting Booking to False hides the mark but keeps its layout space.
    ''' </summary>
    Public Property Booking As Boolean
        Get
            Return _Booking
        End Get
        Set(value As Boolean)
            _Booking = value
            If value Then
                BookingMark.Visibility = Visibility.Visible
            Else
                BookingMark.Visibility = Visibility.Hidden
            End If
        End Set
    End Property

    Private _UpdateRequired As Boolean = True

    Public Shared Sub OnImagePathChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim RoomButton = TryCast(d, RoomButton)
        If RoomButton IsNot Nothing Then
            RoomButton.UpdateImagePath()
        End If
    End Sub

    Private Sub UpdateImagePath()
        ' An empty or Nothing path clears the image, and so does a malformed URI or a failed load.
        If ImagePath <> "" Then
            Try
                ButtonImage.Source = New BitmapImage(New Uri(ImagePath))
            Catch ex As Exception
                ButtonImage.Source = Nothing
            End Try
        Else
            ButtonImage.Source = Nothing
        End If
    End Sub

    Public Shared Sub OnStatusChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim RoomButton = TryCast(d, RoomButton)
        If RoomButton IsNot Nothing Then
            ' The flag must be set first, because UpdateStatus does nothing while it is False.
            RoomButton._UpdateRequired = True
            RoomButton.UpdateStatus()
        End If
    End Sub

    Protected Overrides Sub OnRender(drawingContext As DrawingContext)
        ' After the first refresh clears the flag, later renders draw without reloading the image.
        If _UpdateRequired Then
            UpdateImagePath()
            UpdateStatus()
        End If
        MyBase.OnRender(drawingContext)
    End Sub

    Private Sub UpdateStatus()
        If _UpdateRequired Then
            ' A status of 0 hides the whole overlay. A status of 2 shows StatLabel2, and any other
            ' value, such as 1 or -1, shows StatLabel1.
            If RoomStatus = 0 Then
                GrayBox.Visibility = Visibility.Hidden
                StatLabel1.Visibility = Visibility.Hidden
                StatLabel2.Visibility = Visibility.Hidden
            Else
                GrayBox.Visibility = Visibility.Visible
                If RoomStatus = 2 Then
                    StatLabel2.Visibility = Visibility.Visible
                    StatLabel1.Visibility = Visibility.Hidden
                Else
                    StatLabel2.Visibility = Visibility.Hidden
                    StatLabel1.Visibility = Visibility.Visible
                End If
            End If
            _UpdateRequired = False
        End If
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs) Handles Button.Click
        ' The click is re-raised with this control, not the inner button, as the sender.
        RaiseEvent Click(Me, e)
    End Sub
End Class
