' Shows the room number from DataManager's summary room info when the control loads, leaving the
' text unchanged if there is no room info.
Imports SELNOTIA.Device
Imports System.Windows
Imports System.Windows.Controls

Public Class RoomNumberControl

    Private Sub RoomNumberControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim rm As PMHost.RoomInfo = DataManager.GetInstance.SummaryRoomInfo
        If rm IsNot Nothing Then
            Dim roomnumeric As Integer
            ' Numeric room numbers pass through Integer, so "0305" shows as "305". Values that
            ' fail to parse are shown as stored.
            If Integer.TryParse(rm.RoomNumber, roomnumeric) Then
                Me.RoomNumberText.Text = roomnumeric.ToString()
            Else
                Me.RoomNumberText.Text = rm.RoomNumber
            End If
        End If
    End Sub
End Class
