' Exposes application-wide objects under the My namespace for a WPF program, and keeps one lazily
' built default instance for each listed window class. The module compiles only when the _MyType
' conditional constant is not "Empty". Computer, User, Log and the MyWindows holder are each read
' through their provider's GetInstance, and Application casts the current WPF Application to
' SELNOTIA.Application. Inside MyWindows, each window property passes its backing field through
' Create__Instance__, which builds the window on the first read and stores it back, so later reads
' return the same object. Assigning Nothing clears the field through Dispose__Instance__, and the
' next read builds a new window; assigning any other window throws. A per-thread table of window
' types under construction stops a window's own constructor from re-entering its property.
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF projects.
    ''' </summary>
    ''' <remarks></remarks>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' Fields of a Module are implicitly Shared, so there is one provider of each kind for the
        ''' whole program. Each field holds a provider, not the object itself. Every property below
        ''' calls GetInstance on each read, so when an object is created, and whether it is reused,
        ''' is decided by ThreadSafeObjectProvider and not by this module.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        ''' <summary>
        ''' This provider returns the MyWindows holder. The default-window references kept below are
        ''' instance fields of that holder, so they are reached only through the object this
        ''' provider hands out.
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
                ' Nothing is cached in this getter: each read of Computer calls GetInstance again,
                ' and any reuse of one Computer object across reads comes from the provider.
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns information for the current Web user.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                ' Returns the Microsoft.VisualBasic.ApplicationServices.User object from s_User,
                ' fetched anew on every read in the same way as Computer.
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
                ' DebuggerHidden on this getter keeps the debugger from stepping into it, and
                ' breakpoints placed inside it do not stop. Callers get the MyWindows holder whose
                ' properties hand out the default windows.
                Return s_Windows.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns application log object
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                ' The Log object is fetched from s_Log on each read, like the other services in
                ' this module.
                Return s_Log.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Provides access to WPF forms in this project.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Friend NotInheritable Class MyWindows

            ''' <summary>
            ''' The screen properties below call Create__Instance__ and Dispose__Instance__ by
            ''' name, so renaming either method breaks them. This method returns the existing window when there is one,
            ''' and otherwise constructs one with the parameterless constructor.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                ' A field that already holds a window skips everything and goes to the final Else.
                ' So the construction guard below runs only on the first read of a property, or on
                ' the first read after that property was set to Nothing.
                If instance Is Nothing Then
                    ' s_WindowBeingCreated is thread-static and starts as Nothing on every thread.
                    ' It is created here on the first construction a thread performs and is never
                    ' set back to Nothing, so later calls on that thread reuse the same table.
                    If s_WindowBeingCreated IsNot Nothing Then
                        ' Worked case: MainWindow's constructor reads My.Windows.MainWindow. The
                        ' getter's field is still Nothing, because the assignment in the getter
                        ' runs only after New returns. The getter therefore enters
                        ' Create__Instance__ again, finds GetType(MainWindow) already in the
                        ' table, and throws. Without this check, the getter and the constructor
                        ' would call each other until the stack overflowed.
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable()
                    End If
                    ' The key is added before the constructor runs, and only for this T. A
                    ' constructor may still read a different type's property: while A's
                    ' constructor builds B, the table holds both A and B. Only the re-entry of a
                    ' type that is already being built is refused. The ContainsKey test above
                    ' means this Add never meets a duplicate key.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    ' Try/Finally removes the key even when the constructor throws. The exception
                    ' still reaches the caller and the field stays Nothing, so a later read
                    ' retries the construction instead of tripping the re-entry check.
                    Try
                        ' New T() is allowed by the New constraint, so every window type listed in
                        ' this class must have a public parameterless constructor. The Window
                        ' constraint also limits the list to classes derived from
                        ' System.Windows.Window.
                        Return New T()
                    Finally
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    ' The stored window is returned even if it has already been closed. Only
                    ' assigning Nothing through the property makes a later read build a fresh one.
                    Return instance
                End If
            End Function

            ''' <summary>
            ''' ByRef lets this method clear the caller's backing field itself rather than a copy of
            ''' the reference. It neither closes nor disposes the window; it only drops this
            ''' reference. A window that is still on screen stays open, and the next read of the
            ''' property constructs a second, separate instance.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                instance = Nothing
            End Sub

            ''' <summary>
            ''' Plain constructor. MyBase.New runs Object's constructor, and no window is created
            ''' until a property is read.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' Behaves exactly as Object.Equals does. The override exists only to carry the
            ''' EditorBrowsable attribute, which marks the member as hidden from editor member
            ''' lists.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function
            ''' <summary>
            ''' Returns Object's hash code unchanged; as with Equals, only the attribute differs
            ''' from the inherited member.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function
            ''' <summary>
            ''' Overloads with the same signature hides Object.GetType for code that calls it
            ''' through a MyWindows-typed reference inside this assembly. MyWindows is
            ''' NotInheritable, so GetType(MyWindows) is always the runtime type, and the result
            ''' matches what Object.GetType would return. Calls made through an Object reference
            ''' still reach Object.GetType.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                Return GetType(MyWindows)
            End Function
            ''' <summary>
            ''' Returns Object's text for the instance. The override only adds the hiding attribute.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function

            ''' <summary>
            ''' Each thread gets its own table, so two threads building the same window type at once
            ''' do not see each other's entries. The field has no initializer because a Shared
            ''' initializer would run on one thread only and leave other threads with Nothing.
            ''' Creation is therefore done lazily in Create__Instance__. Keys are window Type
            ''' objects and values are always Nothing; only whether a key is present matters.
            ''' </summary>
            <Global.System.ThreadStatic()> Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable

            ''' <summary>
            ''' Public backing field for the default BookingWarning, Nothing until the property is
            ''' first read. Because the field is Public, code can write it directly and bypass the
            ''' setter's rule that only Nothing may be assigned.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_BookingWarning As BookingWarning
            Public Property BookingWarning() As BookingWarning
                Get
                    ' First read: m_BookingWarning is Nothing, so Create__Instance__ adds
                    ' GetType(BookingWarning) to the table, runs New BookingWarning(), removes the
                    ' key and returns the window, which is stored here. A second read finds the
                    ' field set and gets that same object back.
                    m_BookingWarning = Create__Instance__(m_BookingWarning)
                    Return m_BookingWarning
                End Get
                Set(ByVal value As BookingWarning)
                    ' Reference comparison with Is. Passing the window the field already holds
                    ' returns without any change, and so does assigning Nothing when the field is
                    ' already Nothing, which never reaches Dispose__Instance__.
                    If value Is m_BookingWarning Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_BookingWarning)
                        Return
                    End If
                    ' Reached for any other non-Nothing value, for example a separately built New
                    ' BookingWarning(). The default instance can be replaced only by clearing it
                    ' with Nothing and then reading the property again.
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Holds the default CashDifferenceInput once it has been built; it follows the same
            ''' life cycle as every other window field in this class.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_CashDifferenceInput As CashDifferenceInput
            Public Property CashDifferenceInput() As CashDifferenceInput
                Get
                    ' The result is written back on every read, even when Create__Instance__
                    ' returned the same object. Storing the same reference again changes nothing.
                    m_CashDifferenceInput = Create__Instance__(m_CashDifferenceInput)
                    Return m_CashDifferenceInput
                End Get
                Set(ByVal value As CashDifferenceInput)
                    If value Is m_CashDifferenceInput Then Return
                    If value Is Nothing Then
                        ' Passes the field ByRef, so Dispose__Instance__ sets
                        ' m_CashDifferenceInput itself to Nothing. The CashDifferenceInput object
                        ' keeps running if it is still shown.
                        Dispose__Instance__(m_CashDifferenceInput)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default CashDifferenceWithdrawal instance. It stays Nothing if the constructor
            ''' threw, because the assignment in the getter never happened.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_CashDifferenceWithdrawal As CashDifferenceWithdrawal
            Public Property CashDifferenceWithdrawal() As CashDifferenceWithdrawal
                Get
                    ' If CashDifferenceWithdrawal's constructor reads
                    ' My.Windows.CashDifferenceWithdrawal, this line throws
                    ' InvalidOperationException instead of recursing.
                    m_CashDifferenceWithdrawal = Create__Instance__(m_CashDifferenceWithdrawal)
                    Return m_CashDifferenceWithdrawal
                End Get
                Set(ByVal value As CashDifferenceWithdrawal)
                    If value Is m_CashDifferenceWithdrawal Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_CashDifferenceWithdrawal)
                        Return
                    End If
                    ' The ArgumentException carries the fixed message shown here, whatever window
                    ' was passed in.
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default ClerkInputWindow instance, shared by every caller that reads it through the
            ''' same MyWindows holder.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_ClerkInputWindow As ClerkInputWindow
            Public Property ClerkInputWindow() As ClerkInputWindow
                Get
                    ' Reading this property while a different window's constructor runs is
                    ' allowed: the table then holds both types until each constructor finishes.
                    m_ClerkInputWindow = Create__Instance__(m_ClerkInputWindow)
                    Return m_ClerkInputWindow
                End Get
                Set(ByVal value As ClerkInputWindow)
                    If value Is m_ClerkInputWindow Then Return
                    If value Is Nothing Then
                        ' After this line, the next read of ClerkInputWindow builds a new
                        ' ClerkInputWindow with its parameterless constructor.
                        Dispose__Instance__(m_ClerkInputWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default ConfigWindow instance. It is built on demand, not when MyWindows is
            ''' constructed.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_ConfigWindow As ConfigWindow
            Public Property ConfigWindow() As ConfigWindow
                Get
                    ' Returns the stored ConfigWindow unchanged once it exists; the construction
                    ' guard runs only while the field is Nothing.
                    m_ConfigWindow = Create__Instance__(m_ConfigWindow)
                    Return m_ConfigWindow
                End Get
                Set(ByVal value As ConfigWindow)
                    ' Assigning the same ConfigWindow back to this property does nothing.
                    If value Is m_ConfigWindow Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_ConfigWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default ConfirmWindow instance, reachable both through the field and through the
            ''' property below.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_ConfirmWindow As ConfirmWindow
            Public Property ConfirmWindow() As ConfirmWindow
                Get
                    ' If ConfirmWindow's constructor throws, the exception leaves this getter
                    ' before the assignment, the field stays Nothing, and the table key has
                    ' already been removed, so the next read tries again.
                    m_ConfirmWindow = Create__Instance__(m_ConfirmWindow)
                    Return m_ConfirmWindow
                End Get
                Set(ByVal value As ConfirmWindow)
                    If value Is m_ConfirmWindow Then Return
                    If value Is Nothing Then
                        ' Clearing only forgets the reference. A ConfirmWindow still open from an
                        ' earlier read stays open beside any new one built later.
                        Dispose__Instance__(m_ConfirmWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default CreditResultCheckWindow instance, Nothing until first read or after being
            ''' cleared.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_CreditResultCheckWindow As CreditResultCheckWindow
            Public Property CreditResultCheckWindow() As CreditResultCheckWindow
                Get
                    ' Each thread keeps its own construction table, but this field itself is
                    ' shared by the holder object and is not per thread.
                    m_CreditResultCheckWindow = Create__Instance__(m_CreditResultCheckWindow)
                    Return m_CreditResultCheckWindow
                End Get
                Set(ByVal value As CreditResultCheckWindow)
                    ' A value equal by reference to the stored window, Nothing included when
                    ' nothing is stored, ends the setter here.
                    If value Is m_CreditResultCheckWindow Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_CreditResultCheckWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default DailyClosingWindow instance, built the first time the property is read.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_DailyClosingWindow As DailyClosingWindow
            Public Property DailyClosingWindow() As DailyClosingWindow
                Get
                    ' Type inference picks T as DailyClosingWindow from the field's type, so the
                    ' table key and the constructor are both DailyClosingWindow's.
                    m_DailyClosingWindow = Create__Instance__(m_DailyClosingWindow)
                    Return m_DailyClosingWindow
                End Get
                Set(ByVal value As DailyClosingWindow)
                    If value Is m_DailyClosingWindow Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_DailyClosingWindow)
                        Return
                    End If
                    ' Assigning a DailyClosingWindow other than the stored one raises
                    ' ArgumentException, and the field keeps its old value.
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default DepositHistoryWindow instance.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_DepositHistoryWindow As DepositHistoryWindow
            Public Property DepositHistoryWindow() As DepositHistoryWindow
                Get
                    ' After the DepositHistoryWindow has been closed, this getter still returns
                    ' the closed object until the property is set to Nothing.
                    m_DepositHistoryWindow = Create__Instance__(m_DepositHistoryWindow)
                    Return m_DepositHistoryWindow
                End Get
                Set(ByVal value As DepositHistoryWindow)
                    If value Is m_DepositHistoryWindow Then Return
                    If value Is Nothing Then
                        ' Drops the stored DepositHistoryWindow so the following read constructs a
                        ' fresh one.
                        Dispose__Instance__(m_DepositHistoryWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default DiagWindow instance, held on the MyWindows object.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_DiagWindow As DiagWindow
            Public Property DiagWindow() As DiagWindow
                Get
                    ' First read builds DiagWindow under the re-entry guard; later reads return
                    ' the stored window directly.
                    m_DiagWindow = Create__Instance__(m_DiagWindow)
                    Return m_DiagWindow
                End Get
                Set(ByVal value As DiagWindow)
                    If value Is m_DiagWindow Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_DiagWindow)
                        Return
                    End If
                    ' Only Nothing is accepted as a new value; anything else that is not the
                    ' current window lands here.
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default DummyWindow instance, created lazily like every other window field in this
            ''' class.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_DummyWindow As DummyWindow
            Public Property DummyWindow() As DummyWindow
                Get
                    ' A DummyWindow constructor that reads another window's property gets that
                    ' window built first; reading its own property throws.
                    m_DummyWindow = Create__Instance__(m_DummyWindow)
                    Return m_DummyWindow
                End Get
                Set(ByVal value As DummyWindow)
                    If value Is m_DummyWindow Then Return
                    If value Is Nothing Then
                        ' Sets m_DummyWindow to Nothing through the ByRef parameter of
                        ' Dispose__Instance__.
                        Dispose__Instance__(m_DummyWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default ErrorGuidanceWindow instance.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_ErrorGuidanceWindow As ErrorGuidanceWindow
            Public Property ErrorGuidanceWindow() As ErrorGuidanceWindow
                Get
                    ' On the first read the window is constructed, but it is not shown; displaying
                    ' it is left to the caller.
                    m_ErrorGuidanceWindow = Create__Instance__(m_ErrorGuidanceWindow)
                    Return m_ErrorGuidanceWindow
                End Get
                Set(ByVal value As ErrorGuidanceWindow)
                    ' Repeated assignment of the current ErrorGuidanceWindow is ignored.
                    If value Is m_ErrorGuidanceWindow Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_ErrorGuidanceWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default HistoryWindow instance, Nothing until first needed.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_HistoryWindow As HistoryWindow
            Public Property HistoryWindow() As HistoryWindow
                Get
                    ' The key GetType(HistoryWindow) is in this thread's table only while
                    ' HistoryWindow's constructor is running.
                    m_HistoryWindow = Create__Instance__(m_HistoryWindow)
                    Return m_HistoryWindow
                End Get
                Set(ByVal value As HistoryWindow)
                    If value Is m_HistoryWindow Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_HistoryWindow)
                        Return
                    End If
                    ' Replacing the default HistoryWindow with a different instance is refused
                    ' with ArgumentException.
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default InitWindow instance.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_InitWindow As InitWindow
            Public Property InitWindow() As InitWindow
                Get
                    ' Returns the one stored InitWindow on every read until the property is set to
                    ' Nothing.
                    m_InitWindow = Create__Instance__(m_InitWindow)
                    Return m_InitWindow
                End Get
                Set(ByVal value As InitWindow)
                    If value Is m_InitWindow Then Return
                    If value Is Nothing Then
                        ' Only the reference is cleared; nothing is closed or released by this
                        ' call.
                        Dispose__Instance__(m_InitWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default MaintenanceWindow instance.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_MaintenanceWindow As MaintenanceWindow
            Public Property MaintenanceWindow() As MaintenanceWindow
                Get
                    ' Lazily builds MaintenanceWindow with its parameterless constructor on the
                    ' first read.
                    m_MaintenanceWindow = Create__Instance__(m_MaintenanceWindow)
                    Return m_MaintenanceWindow
                End Get
                Set(ByVal value As MaintenanceWindow)
                    If value Is m_MaintenanceWindow Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_MaintenanceWindow)
                        Return
                    End If
                    ' Any non-Nothing MaintenanceWindow other than the stored one throws here.
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default MainWindow instance. This field is separate from Application.MainWindow, and
            ''' this code does not connect the two.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_MainWindow As MainWindow
            Public Property MainWindow() As MainWindow
                Get
                    ' Worked case: with m_MainWindow Nothing, this read constructs MainWindow. If
                    ' MainWindow's constructor read My.Windows.MainWindow, the inner call would
                    ' find GetType(MainWindow) in the table and throw InvalidOperationException.
                    m_MainWindow = Create__Instance__(m_MainWindow)
                    Return m_MainWindow
                End Get
                Set(ByVal value As MainWindow)
                    If value Is m_MainWindow Then Return
                    If value Is Nothing Then
                        ' Clears the default MainWindow reference. A MainWindow already shown
                        ' stays on screen.
                        Dispose__Instance__(m_MainWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default MessageWindow instance, reused by every read of the property.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_MessageWindow As MessageWindow
            Public Property MessageWindow() As MessageWindow
                Get
                    ' Because one instance is kept, values left on a MessageWindow by one caller
                    ' are still there for the next caller that reads the property.
                    m_MessageWindow = Create__Instance__(m_MessageWindow)
                    Return m_MessageWindow
                End Get
                Set(ByVal value As MessageWindow)
                    If value Is m_MessageWindow Then Return
                    If value Is Nothing Then
                        ' Assigning Nothing is the only way, short of writing the Public field, to
                        ' make the next read build a new MessageWindow.
                        Dispose__Instance__(m_MessageWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default MoneyCollectWindow instance.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_MoneyCollectWindow As MoneyCollectWindow
            Public Property MoneyCollectWindow() As MoneyCollectWindow
                Get
                    ' Construction happens under the per-thread guard; a constructor exception
                    ' propagates to the reader and nothing is stored.
                    m_MoneyCollectWindow = Create__Instance__(m_MoneyCollectWindow)
                    Return m_MoneyCollectWindow
                End Get
                Set(ByVal value As MoneyCollectWindow)
                    If value Is m_MoneyCollectWindow Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_MoneyCollectWindow)
                        Return
                    End If
                    ' Assigning a MoneyCollectWindow other than the stored one fails with
                    ' ArgumentException.
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default MoneyConfigWindow instance.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_MoneyConfigWindow As MoneyConfigWindow
            Public Property MoneyConfigWindow() As MoneyConfigWindow
                Get
                    ' Each read after the first skips construction and hands back the stored
                    ' MoneyConfigWindow.
                    m_MoneyConfigWindow = Create__Instance__(m_MoneyConfigWindow)
                    Return m_MoneyConfigWindow
                End Get
                Set(ByVal value As MoneyConfigWindow)
                    ' Setting the property to the window it already holds is a no-op.
                    If value Is m_MoneyConfigWindow Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_MoneyConfigWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default MoneyDepositInputWindow instance.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_MoneyDepositInputWindow As MoneyDepositInputWindow
            Public Property MoneyDepositInputWindow() As MoneyDepositInputWindow
                Get
                    ' While MoneyDepositInputWindow's constructor runs, reading MoneyDepositWindow
                    ' from it is allowed, because the table refuses only a type that is already in
                    ' it.
                    m_MoneyDepositInputWindow = Create__Instance__(m_MoneyDepositInputWindow)
                    Return m_MoneyDepositInputWindow
                End Get
                Set(ByVal value As MoneyDepositInputWindow)
                    If value Is m_MoneyDepositInputWindow Then Return
                    If value Is Nothing Then
                        ' Clears m_MoneyDepositInputWindow in place through the ByRef argument.
                        Dispose__Instance__(m_MoneyDepositInputWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default MoneyDepositWindow instance.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_MoneyDepositWindow As MoneyDepositWindow
            Public Property MoneyDepositWindow() As MoneyDepositWindow
                Get
                    ' Built on the first read; later reads return this exact object until the
                    ' property is cleared.
                    m_MoneyDepositWindow = Create__Instance__(m_MoneyDepositWindow)
                    Return m_MoneyDepositWindow
                End Get
                Set(ByVal value As MoneyDepositWindow)
                    If value Is m_MoneyDepositWindow Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_MoneyDepositWindow)
                        Return
                    End If
                    ' A different MoneyDepositWindow cannot be installed through the property;
                    ' only Nothing is accepted.
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default MoneyLogWindow instance.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_MoneyLogWindow As MoneyLogWindow
            Public Property MoneyLogWindow() As MoneyLogWindow
                Get
                    ' Returns the stored window whether or not it is currently shown or already
                    ' closed.
                    m_MoneyLogWindow = Create__Instance__(m_MoneyLogWindow)
                    Return m_MoneyLogWindow
                End Get
                Set(ByVal value As MoneyLogWindow)
                    If value Is m_MoneyLogWindow Then Return
                    If value Is Nothing Then
                        ' The next read after this clear constructs a new MoneyLogWindow.
                        Dispose__Instance__(m_MoneyLogWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default MoneyManagementWindow instance.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_MoneyManagementWindow As MoneyManagementWindow
            Public Property MoneyManagementWindow() As MoneyManagementWindow
                Get
                    ' If this read happens inside MoneyManagementWindow's own constructor,
                    ' InvalidOperationException is thrown instead of recursing.
                    m_MoneyManagementWindow = Create__Instance__(m_MoneyManagementWindow)
                    Return m_MoneyManagementWindow
                End Get
                Set(ByVal value As MoneyManagementWindow)
                    ' A Nothing assignment with nothing stored returns here before any clearing.
                    If value Is m_MoneyManagementWindow Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_MoneyManagementWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default MoneyUnitTestWindow instance.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_MoneyUnitTestWindow As MoneyUnitTestWindow
            Public Property MoneyUnitTestWindow() As MoneyUnitTestWindow
                Get
                    ' Lazily constructs MoneyUnitTestWindow on first read and keeps it in the
                    ' field.
                    m_MoneyUnitTestWindow = Create__Instance__(m_MoneyUnitTestWindow)
                    Return m_MoneyUnitTestWindow
                End Get
                Set(ByVal value As MoneyUnitTestWindow)
                    If value Is m_MoneyUnitTestWindow Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_MoneyUnitTestWindow)
                        Return
                    End If
                    ' Values other than Nothing or the current window raise ArgumentException with
                    ' the fixed message.
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default NotifyCoinCloseWindow instance.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_NotifyCoinCloseWindow As NotifyCoinCloseWindow
            Public Property NotifyCoinCloseWindow() As NotifyCoinCloseWindow
                Get
                    ' The construction table is per thread, so a read on another thread does not
                    ' see this thread's pending construction.
                    m_NotifyCoinCloseWindow = Create__Instance__(m_NotifyCoinCloseWindow)
                    Return m_NotifyCoinCloseWindow
                End Get
                Set(ByVal value As NotifyCoinCloseWindow)
                    If value Is m_NotifyCoinCloseWindow Then Return
                    If value Is Nothing Then
                        ' Forgets the stored NotifyCoinCloseWindow; a fresh one is built on the
                        ' next read.
                        Dispose__Instance__(m_NotifyCoinCloseWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default NotifyCoinOpenWindow instance.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_NotifyCoinOpenWindow As NotifyCoinOpenWindow
            Public Property NotifyCoinOpenWindow() As NotifyCoinOpenWindow
                Get
                    ' Returns the stored NotifyCoinOpenWindow, or builds it if the field is
                    ' Nothing.
                    m_NotifyCoinOpenWindow = Create__Instance__(m_NotifyCoinOpenWindow)
                    Return m_NotifyCoinOpenWindow
                End Get
                Set(ByVal value As NotifyCoinOpenWindow)
                    If value Is m_NotifyCoinOpenWindow Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_NotifyCoinOpenWindow)
                        Return
                    End If
                    ' Rejects any window other than the current one; the field is left unchanged.
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default PinTestWindow instance.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_PinTestWindow As PinTestWindow
            Public Property PinTestWindow() As PinTestWindow
                Get
                    ' First read constructs PinTestWindow under the re-entry guard and stores it.
                    m_PinTestWindow = Create__Instance__(m_PinTestWindow)
                    Return m_PinTestWindow
                End Get
                Set(ByVal value As PinTestWindow)
                    If value Is m_PinTestWindow Then Return
                    If value Is Nothing Then
                        ' Clears the field; any PinTestWindow still open is left as it is.
                        Dispose__Instance__(m_PinTestWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default PinWindow instance.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_PinWindow As PinWindow
            Public Property PinWindow() As PinWindow
                Get
                    ' Every later read returns the same PinWindow, so state set on it persists
                    ' between uses until the property is cleared.
                    m_PinWindow = Create__Instance__(m_PinWindow)
                    Return m_PinWindow
                End Get
                Set(ByVal value As PinWindow)
                    ' Same-reference assignment, including Nothing over Nothing, changes nothing.
                    If value Is m_PinWindow Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_PinWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default PrinterTestWindow instance.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_PrinterTestWindow As PrinterTestWindow
            Public Property PrinterTestWindow() As PrinterTestWindow
                Get
                    ' Built lazily with PrinterTestWindow's parameterless constructor.
                    m_PrinterTestWindow = Create__Instance__(m_PrinterTestWindow)
                    Return m_PrinterTestWindow
                End Get
                Set(ByVal value As PrinterTestWindow)
                    If value Is m_PrinterTestWindow Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_PrinterTestWindow)
                        Return
                    End If
                    ' Only Nothing may replace the stored PrinterTestWindow.
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default ProgressWindow instance.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_ProgressWindow As ProgressWindow
            Public Property ProgressWindow() As ProgressWindow
                Get
                    ' A closed ProgressWindow is still returned here until the property is set to
                    ' Nothing.
                    m_ProgressWindow = Create__Instance__(m_ProgressWindow)
                    Return m_ProgressWindow
                End Get
                Set(ByVal value As ProgressWindow)
                    If value Is m_ProgressWindow Then Return
                    If value Is Nothing Then
                        ' After clearing, the next read constructs a new ProgressWindow.
                        Dispose__Instance__(m_ProgressWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default RoomMapWindow instance.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_RoomMapWindow As RoomMapWindow
            Public Property RoomMapWindow() As RoomMapWindow
                Get
                    ' Reading RoomWindow from RoomMapWindow's constructor is allowed; reading
                    ' RoomMapWindow itself from there throws.
                    m_RoomMapWindow = Create__Instance__(m_RoomMapWindow)
                    Return m_RoomMapWindow
                End Get
                Set(ByVal value As RoomMapWindow)
                    ' Assigning the current RoomMapWindow again is ignored.
                    If value Is m_RoomMapWindow Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_RoomMapWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default RoomWindow instance.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_RoomWindow As RoomWindow
            Public Property RoomWindow() As RoomWindow
                Get
                    ' Returns the stored RoomWindow, building it first when the field is Nothing.
                    m_RoomWindow = Create__Instance__(m_RoomWindow)
                    Return m_RoomWindow
                End Get
                Set(ByVal value As RoomWindow)
                    If value Is m_RoomWindow Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_RoomWindow)
                        Return
                    End If
                    ' A RoomWindow other than the stored one is refused with ArgumentException.
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default RTAbnormalBalanceFixWindow instance.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_RTAbnormalBalanceFixWindow As RTAbnormalBalanceFixWindow
            Public Property RTAbnormalBalanceFixWindow() As RTAbnormalBalanceFixWindow
                Get
                    ' Lazily built on first read and kept in the field afterwards.
                    m_RTAbnormalBalanceFixWindow = Create__Instance__(m_RTAbnormalBalanceFixWindow)
                    Return m_RTAbnormalBalanceFixWindow
                End Get
                Set(ByVal value As RTAbnormalBalanceFixWindow)
                    If value Is m_RTAbnormalBalanceFixWindow Then Return
                    If value Is Nothing Then
                        ' Clears the stored RTAbnormalBalanceFixWindow reference through the ByRef
                        ' parameter.
                        Dispose__Instance__(m_RTAbnormalBalanceFixWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default S1000AbnormalBalanceFixWindow instance.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_S1000AbnormalBalanceFixWindow As S1000AbnormalBalanceFixWindow
            Public Property S1000AbnormalBalanceFixWindow() As S1000AbnormalBalanceFixWindow
                Get
                    ' The table key for this construction is
                    ' GetType(S1000AbnormalBalanceFixWindow), which is distinct from
                    ' RTAbnormalBalanceFixWindow's key, so each can be built while the other's
                    ' constructor runs.
                    m_S1000AbnormalBalanceFixWindow = Create__Instance__(m_S1000AbnormalBalanceFixWindow)
                    Return m_S1000AbnormalBalanceFixWindow
                End Get
                Set(ByVal value As S1000AbnormalBalanceFixWindow)
                    If value Is m_S1000AbnormalBalanceFixWindow Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_S1000AbnormalBalanceFixWindow)
                        Return
                    End If
                    ' Only Nothing can replace the stored window; other values throw.
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default SalesReportWindow instance.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_SalesReportWindow As SalesReportWindow
            Public Property SalesReportWindow() As SalesReportWindow
                Get
                    ' Returns one shared SalesReportWindow for every read until it is cleared.
                    m_SalesReportWindow = Create__Instance__(m_SalesReportWindow)
                    Return m_SalesReportWindow
                End Get
                Set(ByVal value As SalesReportWindow)
                    If value Is m_SalesReportWindow Then Return
                    If value Is Nothing Then
                        ' The next read after this line builds a new SalesReportWindow.
                        Dispose__Instance__(m_SalesReportWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default ScannerTestWindow instance.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_ScannerTestWindow As ScannerTestWindow
            Public Property ScannerTestWindow() As ScannerTestWindow
                Get
                    ' First read constructs ScannerTestWindow; a constructor exception leaves the
                    ' field Nothing.
                    m_ScannerTestWindow = Create__Instance__(m_ScannerTestWindow)
                    Return m_ScannerTestWindow
                End Get
                Set(ByVal value As ScannerTestWindow)
                    ' No-op when the assigned value is the stored window.
                    If value Is m_ScannerTestWindow Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_ScannerTestWindow)
                        Return
                    End If
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default SelectUnitOpenWindow instance.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_SelectUnitOpenWindow As SelectUnitOpenWindow
            Public Property SelectUnitOpenWindow() As SelectUnitOpenWindow
                Get
                    ' Built on demand under the per-thread guard, then returned unchanged on later
                    ' reads.
                    m_SelectUnitOpenWindow = Create__Instance__(m_SelectUnitOpenWindow)
                    Return m_SelectUnitOpenWindow
                End Get
                Set(ByVal value As SelectUnitOpenWindow)
                    If value Is m_SelectUnitOpenWindow Then Return
                    If value Is Nothing Then
                        Dispose__Instance__(m_SelectUnitOpenWindow)
                        Return
                    End If
                    ' Any SelectUnitOpenWindow other than the stored one is rejected.
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' Default StatDispTestWindow instance, following the same read, clear and reject rules
            ''' as the fields above.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_StatDispTestWindow As StatDispTestWindow
            Public Property StatDispTestWindow() As StatDispTestWindow
                Get
                    ' Lazily constructs StatDispTestWindow on the first read and stores it.
                    m_StatDispTestWindow = Create__Instance__(m_StatDispTestWindow)
                    Return m_StatDispTestWindow
                End Get
                Set(ByVal value As StatDispTestWindow)
                    If value Is m_StatDispTestWindow Then Return
                    If value Is Nothing Then
                        ' Clears the reference only; the next read constructs a new
                        ' StatDispTestWindow.
                        Dispose__Instance__(m_StatDispTestWindow)
                        Return
                    End If
                    ' Assigning a different StatDispTestWindow throws ArgumentException, and the
                    ' stored window is kept.
                    Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
        End Class
    End Module
End Namespace

#End If
