''' <summary>
''' Forwards OPOS power device calls to the AxOposPwr1 control and returns each OPOS result code
''' unchanged; DirectIO passes pData and pString by reference so values the control writes back
''' reach the caller.
''' </summary>
Public Class TecPosPowerContainer

    Public Function Open(ByVal deviceName As String) As Integer
        Return AxOposPwr1.Open(deviceName)
    End Function

    Public Function ClaimDevice(ByVal timeout As Integer) As Integer
        Return AxOposPwr1.ClaimDevice(timeout)
    End Function

    Public Function ReleaseDevice() As Integer
        Return AxOposPwr1.ReleaseDevice()
    End Function

    Public Function Close() As Integer
        Return AxOposPwr1.Close()
    End Function

    Public Function DirectIO(ByVal command As Integer, ByRef pData As Integer, ByRef pString As String) As Integer
        Return AxOposPwr1.DirectIO(command, pData, pString)
    End Function
End Class
