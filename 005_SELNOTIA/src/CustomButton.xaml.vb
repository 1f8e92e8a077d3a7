' A WPF button whose code-behind holds a settable base color and color-math helpers that work on
' the scRGB channels of a Color, each a float from 0 to 1. RGBtoHSL turns a color into hue,
' saturation and lightness. AdjustBrightness runs the same conversion inline, then shifts the
' lightness by a signed amount and clamps it to 0–1.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Public Class CustomButton

    Public Sub New()
        ' Loads the XAML-defined content; named parts of the control exist only after this call.
        Me.InitializeComponent()

    End Sub

    Public Property BaseColor As Color

    Public ReadOnly Property Color1 As Color
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Color2 As Color
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Color3 As Color
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Color4 As Color
        Get
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' The modify value is added straight to lightness, so 0.1 on a lightness of 0.5 gives 0.6,
    ''' while 0.7 would clamp to 1.
    ''' </summary>
    Private Function AdjustBrightness(ByVal c As Color, ByVal modify As Single) As Color
        Dim r As Single = c.ScR
        Dim g As Single = c.ScG
        Dim b As Single = c.ScB
        Dim max, min As Single
        Dim delta As Single

        max = Math.Max(Math.Max(r, g), b)
        min = Math.Min(Math.Min(r, g), b)
        delta = max - min
        Dim l As Single = (min + max) / 2.0F
        Dim h As Single
        Dim s As Double

        ' Saturation divides the channel spread by a denominator that depends on which half of the
        ' lightness range the color falls in.
        If l <= 0.5 Then
            s = delta / (max + min)
        Else
            s = delta / (2.0D - max - min)
        End If

        If r = max Then
            h = (g - b) / delta
        ElseIf g = max Then
            h = 2.0F + (b - r) / delta
        Else
            h = 4.0F + (r - g) / delta
        End If

        l += modify

        If l < 0 Then
            l = 0.0F
        ElseIf l > 1.0 Then
            l = 1.0F
        End If

    End Function

    ''' <summary>
    ''' Example: ScR 0.8, ScG 0.4, ScB 0.2 gives max 0.8, min 0.2, delta 0.6, lightness 0.5,
    ''' saturation 0.6/1.0 = 0.6, hue (0.4-0.2)/0.6 ≈ 0.33, returned as {0.33, 0.6, 0.5}.
    ''' </summary>
    Private Shared Function RGBtoHSL(ByVal c As Color) As Single()
        Dim r As Single = c.ScR
        Dim g As Single = c.ScG
        Dim b As Single = c.ScB
        Dim max, min, delta As Single
        max = Math.Max(Math.Max(r, g), b)
        min = Math.Min(Math.Min(r, g), b)
        delta = max - min
        Dim l As Single = (min + max) / 2.0F
        Dim s As Single = If((l > 0.5), (delta / (2.0F - max - min)), (delta / (max + min)))
        Dim h As Single = 0.0F
        ' Hue is in 60-degree sectors, not degrees: red-dominant colors land in -1 to 1,
        ' green-dominant in 1 to 3 and blue-dominant in 3 to 5.
        If (r = max) Then
            h = (g - b) / delta
        ElseIf (g = max) Then
            h = (2.0F + ((b - r) / delta))
        Else
            h = (4.0F + ((r - g) / delta))
        End If
        Return New Single() {h, s, l}
    End Function

    Private Shared Function HSLtoRGB(hue As Single, saturation As Single, lightness As Single) As Color
    End Function

    Public Event Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
End Class
