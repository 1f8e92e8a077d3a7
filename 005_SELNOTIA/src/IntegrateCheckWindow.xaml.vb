' Turns bound integer prices into yen text with digit grouping, and gives blank text for the
' Integer.MinValue marker and for any value that is not an Integer.
Imports System.Windows.Data

Public Class PriceConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) _
        As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim Price As String

        If TypeOf value Is Integer Then
            Dim Number = DirectCast(value, Integer)
            ' Integer.MinValue marks a row that has no price, such as the "利用" row built in
            ' CheckWindow.
            If Number = Integer.MinValue Then
                Price = ""
            Else
                ' For example, 12345 becomes "12,345円" under a culture that groups digits with
                ' commas.
                Price = Number.ToString("#,0") & "円"
            End If
        Else
            Price = ""
        End If

        Return Price
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) _
        As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Returns 0 whatever text it is given.
        Return 0
    End Function
End Class
