' Runs the WPF application as a single instance and sends every unhandled exception to the trace
' log. Main holds a named semaphore for the whole run, so a second launch quits before any window
' opens. The Startup handler adds task and AppDomain exception hooks beside the dispatcher one.
Imports System.Windows

Partial Public Class Application
    Inherits System.Windows.Application

    <STAThread>
    Public Shared Sub Main()
        Dim createdNew As Boolean
        ' createdNew comes back False when another process already holds a semaphore of this name,
        ' and that is what ends a second launch. Using keeps this handle open until Run returns,
        ' so the guard lasts for the application's lifetime.
        Using New System.Threading.Semaphore(1, 1, "SELNOTIA", createdNew)
            If Not createdNew Then Exit Sub
            Dim selnotiaApp As New Application With {.StartupUri = New Uri("UI\MainWindow.xaml", UriKind.Relative)}
            selnotiaApp.InitializeComponent()
            selnotiaApp.Run()
        End Using
    End Sub

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        AddHandler System.Threading.Tasks.TaskScheduler.UnobservedTaskException, AddressOf TaskScheduler_UnobservedTaskException
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CurrentDomain_UnhandledException
    End Sub

    Private Sub Application_DispatcherUnhandledException(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        ' The handler only logs. e.Handled stays False, so WPF still treats the exception as
        ' unhandled after it is written.
        Logger.WriteTrace("SELNOTIA", e.Exception.ToString())
    End Sub

    Private Sub TaskScheduler_UnobservedTaskException(sender As Object, e As System.Threading.Tasks.UnobservedTaskExceptionEventArgs)
        Logger.WriteTrace("SELNOTIA", e.Exception.ToString())
    End Sub

    Private Sub CurrentDomain_UnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
        Logger.WriteTrace("SELNOTIA", e.ExceptionObject.ToString())
    End Sub

    Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <DebuggerHidden>
        Get
            ' Builds a fresh AssemblyInfo from the executing assembly on every read.
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
