''' <summary>
''' Opos共通のStatusUpdateEventのためのクラス
''' </summary>
Public Class OposStatusUpdateEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Typed as Object; receivers must cast it to the status type their device reports.
    ''' </summary>
    Public data As Object

End Class
