' Shows an image inside a button and, when a hover image is set, swaps to it while the button is
' pressed by mouse or touch. The normal image comes back when the mouse leaves or the touch lifts.
' The shown image lives in ButtonImage.Source, which the ImageSource setter and the pointer
' handlers share, and a click on the inner button is re-raised as ButtonClick.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class ImageButton2

    Public Shared ReadOnly ImageSourceProperty As DependencyProperty =
            DependencyProperty.Register("ImageSource", GetType(ImageSource), GetType(ImageButton2), New PropertyMetadata(Nothing))

    Public Shared ReadOnly HoverImageSourceProperty As DependencyProperty =
        DependencyProperty.Register("HoverImageSource", GetType(ImageSource), GetType(ImageButton2), New PropertyMetadata(Nothing))

    Public Shared ReadOnly ButtonMarginProperty As DependencyProperty =
        DependencyProperty.Register("ButtonMargin", GetType(Thickness), GetType(ImageButton2), New PropertyMetadata(Nothing))


    Public Sub New()
        Me.InitializeComponent()
        ' Setting DataContext to the control itself lets its markup bind directly to these
        ' dependency properties.
        Me.DataContext = Me

    End Sub

    Public Property ImageSource As ImageSource
        Get
            Return Me.GetValue(ImageSourceProperty)
        End Get

        Set(ByVal value As ImageSource)
            Me.SetValue(ImageSourceProperty, value)
            ' Writing the inner image here shows the normal image at once, without waiting for a
            ' mouse or touch event.
            Me.ButtonImage.Source = value
        End Set
    End Property

    Public Property HoverImageSource As ImageSource
        Get
            Return Me.GetValue(HoverImageSourceProperty)
        End Get

        Set(ByVal value As ImageSource)
            Me.SetValue(HoverImageSourceProperty, value)
        End Set
    End Property

    Public Property ButtonMargin As Thickness
        Get
            Dim obj = Me.GetValue(ButtonMarginProperty)
            If obj Is Nothing Then
                Return Nothing
            End If

            Return obj
        End Get

        Set(ByVal value As Thickness)
            Me.SetValue(ButtonMarginProperty, value)
        End Set
    End Property

    Public Event ButtonClick As RoutedEventHandler

    ''' <summary>
    ''' Forwards the click with this control as sender, so listeners see the ImageButton2 rather
    ''' than the inner button.
    ''' </summary>
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs) Handles Button.Click
        RaiseEvent ButtonClick(Me, e)
    End Sub

    ''' <summary>
    ''' With no hover image set, the pressed look is skipped and the normal image stays. Mouse-up
    ''' does not restore the image; only MouseLeave does, so the pressed image stays until the
    ''' pointer leaves.
    ''' </summary>
    Private Sub Button_PreviewMouseDown(sender As Object, e As Input.MouseEventArgs) Handles Button.PreviewMouseDown
        If Me.HoverImageSource Is Nothing Then
            Exit Sub
        End If
        Me.ButtonImage.Source = Me.HoverImageSource
    End Sub

    Private Sub Button_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles Button.MouseLeave
        If Me.HoverImageSource Is Nothing Then
            Exit Sub
        End If
        Me.ButtonImage.Source = Me.ImageSource
    End Sub

    ''' <summary>
    ''' Touch follows the same pattern: touch-down shows the hover image and touch-up restores the
    ''' normal one.
    ''' </summary>
    Private Sub Button_TouchDown(sender As Object, e As Input.TouchEventArgs) Handles Button.TouchDown
        If Me.HoverImageSource Is Nothing Then
            Exit Sub
        End If
        Me.ButtonImage.Source = Me.HoverImageSource
    End Sub

    Private Sub Button_TouchUp(sender As Object, e As Input.TouchEventArgs) Handles Button.TouchUp
        If Me.HoverImageSource Is Nothing Then
            Exit Sub
        End If
        Me.ButtonImage.Source = Me.ImageSource
    End Sub
End Class
