''' <summary>
''' Identifies which kind of installation the application is configured as. Each Is property
''' compares the SystemType setting with one of the six string constants, so at most one property is
''' true, and none is true when the setting holds any other value.
''' </summary>
Public Class SystemType
    Public Const Karaoke = "KARAOKE"
    Public Const Netcafe = "NETCAFE"
    Public Const Sparesort = "SPARESORT"
    Public Const StandAlone = "STANDALONE"
    Public Const Hotel = "HOTEL"
    Public Const Insyoku = "INSYOKU"
    ''' <summary>
    ''' Each getter reads My.Settings on every access instead of caching, so a changed setting shows
    ''' up on the next read.
    ''' </summary>
    Public Shared ReadOnly Property IsKARAOKE As Boolean
        Get
            Return My.Settings.SystemType = Karaoke
        End Get
    End Property
    Public Shared ReadOnly Property IsNETCAFE As Boolean
        Get
            Return My.Settings.SystemType = Netcafe
        End Get
    End Property
    Public Shared ReadOnly Property IsSPARESORT As Boolean
        Get
            Return My.Settings.SystemType = Sparesort
        End Get
    End Property
    Public Shared ReadOnly Property IsHOTEL As Boolean
        Get
            Return My.Settings.SystemType = Hotel
        End Get
    End Property
    Public Shared ReadOnly Property IsINSYOKU As Boolean
        Get
            Return My.Settings.SystemType = Insyoku
        End Get
    End Property
    Public Shared ReadOnly Property IsSTANDALONE As Boolean
        Get
            Return My.Settings.SystemType = StandAlone
        End Get
    End Property
End Class
