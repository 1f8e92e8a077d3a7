#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF projects.
    ''' </summary>
    ''' <remarks></remarks>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' Each provider's GetInstance result is handed out by the matching property below, so
        ''' callers never construct these objects themselves.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        ''' <summary>
        ''' Backs My.Windows, which holds at most one instance of each screen class.
        ''' </summary>
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)
        ''' <summary>
        ''' Returns information about the current application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As Global.SELNOTIA.Application
            Get
                ' Application.Current is Nothing until the WPF Application object exists, and
                ' CType of Nothing yields Nothing. A current application of any class other than
                ' SELNOTIA.Application makes this cast throw InvalidCastException.
                Return CType(Global.System.Windows.Application.Current, Global.SELNOTIA.Application)
            End Get
        End Property
        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                ' Hands out the provider's Computer object instead of creating a new one on each
                ' access.
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns information for the current Web user.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                ' The User object reflects the identity the process is running under. The "Web
                ' user" wording in the summary does not describe a desktop terminal.
                Return s_User.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns the collection of forms in this WPF project.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                ' All screen properties in MyWindows are reached through this one object.
                Return s_Windows.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns application log object
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                ' Log writes through the listeners configured for the application. Callers share
                ' the provider's object, not a fresh log per call.
                Return s_Log.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Provides access to WPF forms in this project.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        <Global.Microsoft.VisualBasic.MyGroupCollection("System.Windows.Window", "Create__Instance__", "Dispose__Instance__", "My.MyWpfExtenstionModule.Windows")> _
        Friend NotInheritable Class MyWindows

            ''' <summary>
            ''' The MyGroupCollection attribute on this class names Create__Instance__ and
            ''' Dispose__Instance__ as strings, so renaming either method breaks the generated link
            ''' to the screen properties. This method returns the existing window when there is one,
            ''' and otherwise constructs one with the parameterless constructor.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                ' Nothing means the window has not been built yet, or its field was cleared
                ' through the property setter.
                If instance Is Nothing Then
                    ' The table belongs to the current thread only, so windows being built on
                    ' different threads never see each other's entries.
                    If s_WindowBeingCreated IsNot Nothing Then
                        ' If the type is already recorded on this thread, the caller is
                        ' re-entering the property, typically from inside T's own constructor.
                        ' Throwing here replaces what would otherwise be endless recursion.
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        ' A ThreadStatic field starts as Nothing on every thread, so the table is
                        ' created on first use per thread and not in a field initializer.
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable()
                    End If
                    ' The type must be recorded before New T() runs. Otherwise a constructor that
                    ' touches its own My.Windows property would reach New T() again and recurse
                    ' until the stack overflows. Add throws on a duplicate key, but the
                    ' ContainsKey check above means Add only ever sees a type not yet present.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    ' The New constraint on T is what allows this call, so every screen class
                    ' needs a public parameterless constructor.
                    Try
                        Return New T()
                    Finally
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    ' Every later Get returns this same object, which keeps one shared window per
                    ' class.
                    Return instance
                End If
            End Function

            ''' <summary>
            ''' This only clears the caller's field, passed ByRef. It does not call Close on the
            ''' window or release anything the window holds, so a shown window stays open after its
            ''' property is set to Nothing.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                instance = Nothing
            End Sub

            ''' <summary>
            ''' Hidden from the editor so that only the screen properties appear in IntelliSense on
            ''' My.Windows.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' Hidden from IntelliSense on My.Windows. The result matches Object.Equals.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function
            ''' <summary>
            ''' Hidden from IntelliSense, and it returns the base hash code, which stays consistent
            ''' with the Equals above.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function
            ''' <summary>
            ''' Shadows Object.GetType only to hide it from the editor.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                ' Because MyWindows is NotInheritable, this gives the same Type as the runtime
                ' type of any instance.
                Return GetType(MyWindows)
            End Function
            ''' <summary>
            ''' Hidden from IntelliSense. The text matches Object.ToString.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function

            ''' <summary>
            ''' ThreadStatic gives each thread its own table of window types currently being
            ''' constructed. A field initializer would run on only one thread, which is why this
            ''' field has none.
            ''' </summary>
            <Global.System.ThreadStatic()> Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable
        End Class
    End Module
End Namespace

#End If
