''' <summary>
''' Declares PowerFail and PowerOk events that derived classes raise through the protected helpers;
''' ShutdownTerminal does nothing here.
''' </summary>
Public Class PowerControl

    Public Event PowerFail()
    Public Event PowerOk()

    Sub ShutdownTerminal()
    End Sub

    Protected Sub RaisePowerFail()
        RaiseEvent PowerFail()
    End Sub

    Protected Sub RaisePowerOk()
        RaiseEvent PowerOk()
    End Sub

End Class
