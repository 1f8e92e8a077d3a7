''' <summary>
''' Shared settings read elsewhere: the file-exchange work folder and two port numbers.
''' </summary>
Public Class Config
    Public Shared WorkPath As String = "C:\Magic\SUPERSTAR\KARAOKE\PDA\"
    Public Shared LocalPort As Integer = 49200
    Public Shared RemotePort As Integer = 49200

    Public Sub New()
    End Sub
End Class
