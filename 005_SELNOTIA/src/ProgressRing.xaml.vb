Imports System.Windows
Imports System.Windows.Media

Public Class ProgressRingControl
    Inherits System.Windows.Controls.UserControl

    Public Sub New()
        Me.New(Colors.Black)
    End Sub

    ''' <summary>
    ''' SetColor must run before InitializeComponent so that the "FilledColor" and "UnfilledColor"
    ''' resources already exist when the XAML is loaded. Once loaded, the ring is collapsed if the
    ''' HideProgressRing setting is on.
    ''' </summary>
    Public Sub New(ByVal c As Windows.Media.Color)
        SetColor(c)
        Me.InitializeComponent()
        If My.Settings.HideProgressRing Then
            ProgressRing.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Both colors keep the RGB of c. The filled one gets alpha 100 out of 255, and the unfilled
    ''' one is fully transparent. Resources.Add throws on a duplicate key, so this runs only once
    ''' per instance.
    ''' </summary>
    Private Sub SetColor(ByVal c As Windows.Media.Color)
        Dim filled As Windows.Media.Color = c
        filled.A = 100
        Dim unfilled As Windows.Media.Color = c
        unfilled.A = 0
        Me.Resources.Add("FilledColor", filled)
        Me.Resources.Add("UnfilledColor", unfilled)
    End Sub

End Class
