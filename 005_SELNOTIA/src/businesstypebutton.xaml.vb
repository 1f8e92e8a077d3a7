' Clickable tile for one business type that decides its own image and enabled state once, in the
' constructor. A type outside its business hours gets the "_outside" image. A type with no vacant
' room gets the "_occupied" image. Any exception during these checks is logged and also gives the
' occupied image. Disabled tiles swallow clicks; enabled ones raise Click with themselves as
' sender, so the listener can read GetBusinessTypeNumber.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging

Public Class BusinessTypeButton
    Inherits UserControl

    Private BusinessTypeNumber As Integer
    Private _Dataman As DataManager = DataManager.GetInstance

    Private _Disabled As Boolean

    Public Event Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

    Public Sub New(ByVal typenum As Integer)
        InitializeComponent()
        BusinessTypeNumber = typenum
        Try
            ' Hours are checked before occupancy, so a closed type shows "_outside" even when all
            ' its rooms are taken.
            If Not CheckOpen(typenum) Then
                _Disabled = True
                ButtonImage.Source = New BitmapImage(New System.Uri("pack://application:,,,/res/obj_ci_business_" + typenum.ToString("D1") + "_outside.png"))
            ElseIf CheckOccupied(typenum) Then
                _Disabled = True
                ButtonImage.Source = New BitmapImage(New System.Uri("pack://application:,,,/res/obj_ci_business_" + typenum.ToString("D1") + "_occupied.png"))
            Else
                ButtonImage.Source = New BitmapImage(New System.Uri("pack://application:,,,/res/obj_ci_business_" + typenum.ToString("D1") + ".png"))
            End If
        Catch ex As Exception
            Logger.WriteTrace("ERROR", "BusinessTypeButton {0}: {1}", typenum, ex.ToString())
            _Disabled = True
            ButtonImage.Source = New BitmapImage(New System.Uri("pack://application:,,,/res/obj_ci_business_" + typenum.ToString("D1") + "_occupied.png"))
        End Try
    End Sub

    Private Function CheckOccupied(ByVal b As Integer) As Boolean
        ' Returns False at the first room of this type whose status is Vacant; a type with no
        ' configured rooms skips the loop and counts as occupied.
        For Each rc As RoomConfig In RoomConfig.GetAll.Where(Function(x) x.BusinessType = b)
            Dim roomstat = _Dataman.RoomList.FirstOrDefault(Function(c) c.Number = CType(rc.Number, Integer))
            If roomstat.Status = RoomStatus.Vacant Then
                Return False
            End If
        Next
        Return True
    End Function

    Private Function CheckOpen(ByVal b As Integer) As Boolean
        Dim businesstimes As CheckinConfigEx = CheckinConfigEx.GetCheckinConfig(b)
        ' Open24hours bypasses the time window entirely.
        If businesstimes.Open24hours Then
            Return True
        End If
        Dim time As Integer = DataManager.GetInstance.GetBusinessTime
        ' Both bounds are inclusive, so a business time exactly equal to BusinessHoursTo still
        ' counts as open.
        Return time >= businesstimes.BusinessHoursFrom AndAlso time <= businesstimes.BusinessHoursTo
    End Function

    Public Function GetBusinessTypeNumber() As Integer
        Return BusinessTypeNumber
    End Function

    Private Sub Button_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Disabled state is fixed at construction, so an occupied or closed tile stays unclickable
        ' for its whole lifetime.
        If _Disabled Then
            Return
        End If
        RaiseEvent Click(Me, New RoutedEventArgs())
    End Sub
End Class
