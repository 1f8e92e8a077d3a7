''' <summary>
''' Empty code-behind for the WPF application class, adding no members.
''' </summary>
Class Application

End Class
