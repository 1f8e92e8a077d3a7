''' <summary>
''' DummyWindow.xaml에 대한 상호 작용 논리
''' </summary>
Public Class DummyWindow

End Class
