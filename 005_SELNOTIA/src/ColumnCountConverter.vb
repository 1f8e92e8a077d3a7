' Multi-value converter that maps a product of two bound numbers to a size keyword: an empty
' string for 1, 2 or 4, "Narmal" for 3, 6 or 9, "Small" for 12, and "Auto" otherwise.
Imports System.Globalization
Imports System.Windows.Data

Public Class ColumnCountConverter
    Implements IMultiValueConverter

    Private Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        ' For example, values 2 and 3 give 6, which yields "Narmal". The CInt calls throw if
        ' either value cannot convert to an integer.
        Dim count = CInt(values(0)) * CInt(values(1))
        Select Case count
            Case 1
                Return "" 'No Column Split
            Case 2, 4
                Return "" 'Use 2 Column
            Case 3, 6, 9
                Return "Narmal" ' Max 3 Column
            Case 12
                Return "Small" ' Max 6 Column
            Case 16 ' Max 4 Column
                Return "Auto"
            Case Else 'Auto Size
                Return "Auto"
        End Select
    End Function

    ''' <summary>
    ''' Only one-way bindings can use this converter.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
