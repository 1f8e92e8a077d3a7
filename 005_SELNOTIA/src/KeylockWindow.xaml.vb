' Code-behind for the keylock warning window; the constructor loads the XAML and keeps the given
' WindowController.
Imports System.Windows.Threading
Imports SELNOTIA.DeviceManager

''' <summary>
''' Interaction logic for KeylockWindow.xaml
''' </summary>
Partial Public Class KeylockWindow

    Private _WinCon As WindowController

    Public Sub New(wincon As WindowController)
        Me.InitializeComponent()
        _WinCon = wincon
    End Sub


End Class
