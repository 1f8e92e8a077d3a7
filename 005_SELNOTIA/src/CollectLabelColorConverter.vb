' Turns a bound string into a brush for WPF bindings: text that begins with FindText gets
' FoundBrush, and any other text gets NormalBrush. Non-string values, or FindText left unset or
' empty, leave the target untouched. Conversion back is not supported.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media
Public Class CollectLabelColorConverter
    Implements IValueConverter

    Public Property FindText As String
    Public Property NormalBrush As Brush = Brushes.White
    Public Property FoundBrush As Brush = Brushes.Red

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is String AndAlso FindText <> "" Then
            Dim val As String = DirectCast(value, String)

            ' StartsWith(String) is case-sensitive and uses the current culture, so FindText "A"
            ' colors "Apple" but not "apple".
            If val.StartsWith(FindText) = True Then
                Return FoundBrush
            Else
                Return NormalBrush
            End If
        Else
            ' DoNothing tells the binding to keep the target's current value.
            Return Binding.DoNothing
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
