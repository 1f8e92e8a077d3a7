''' <summary>
''' OPOSプリンタコントロールを載せるコンテナ (FujitsuPrinter が使う)。各メソッドとプロパティは
''' コントロールにそのまま渡す。
''' </summary>
Public Class PrinterContainer

    Public Function Open(ByVal deviceName As String) As Integer
        Return AxOPOSPrinter1.Open(deviceName)
    End Function

    Public Function ClaimDevice(ByVal timeout As Integer) As Integer
        Return AxOPOSPrinter1.ClaimDevice(timeout)
    End Function

    Public Function Close() As Integer
        Return AxOPOSPrinter1.Close()
    End Function

    Public Function PrintNormal(ByVal station As Integer, ByVal data As String) As Integer
        Return AxOPOSPrinter1.PrintNormal(station, data)
    End Function

    Public Function PrintBitmap(ByVal station As Integer, ByVal fileName As String, ByVal width As Integer, ByVal alignment As Integer) As Integer
        Return AxOPOSPrinter1.PrintBitmap(station, fileName, width, alignment)
    End Function

    Public Function PrintBarcode(ByVal station As Integer, ByVal data As String, ByVal symbology As Integer, ByVal height As Integer, ByVal width As Integer, ByVal alignment As Integer, ByVal textposition As Integer) As Integer
        Return AxOPOSPrinter1.PrintBarCode(station, data, symbology, height, width, alignment, textposition)
    End Function

    Public ReadOnly Property Claimed() As Boolean
        Get
            Return AxOPOSPrinter1.Claimed
        End Get
    End Property

    Public Property DeviceEnabled() As Boolean
        Get
            Return AxOPOSPrinter1.DeviceEnabled
        End Get
        Set(ByVal vNewValue As Boolean)
            AxOPOSPrinter1.DeviceEnabled = vNewValue
        End Set
    End Property

    Public ReadOnly Property ResultCode() As Integer
        Get
            Return AxOPOSPrinter1.ResultCode
        End Get
    End Property

    Public ReadOnly Property ResultCodeExtended() As Integer
        Get
            Return AxOPOSPrinter1.ResultCodeExtended
        End Get
    End Property

    Public Property RecLetterQuality() As Boolean
        Get
            Return AxOPOSPrinter1.RecLetterQuality
        End Get
        Set(ByVal vNewValue As Boolean)
            AxOPOSPrinter1.RecLetterQuality = vNewValue
        End Set
    End Property
End Class
