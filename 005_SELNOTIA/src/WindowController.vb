' Manages every window of this WPF application through one instance: Initialize wraps a base
' window, and each Show or Hide call is posted to that window's Dispatcher, so callers on any
' thread return at once. Each window created here first gets image and property overrides from an
' embedded XML definition chosen by the SystemType setting. On Loaded it gets a localization pass
' that rewrites /res/ image paths to a language subfolder. Windows opened through ShowWindow are
' tracked by type, and HideWindow normally only queues a close that the next Show drains, so the
' replacement is up before the old window goes. Key handlers collect typed or Alt-code input and
' raise an Admin action, and button clicks and actions are relayed to listeners as events.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports WPFLocalizeExtension.Engine

Public Class WindowController

    ''' <summary>
    ''' Supplies the Dispatcher for all UI work; unlike the other windows, its plain KeyDown is
    ''' handled rather than PreviewKeyDown.
    ''' </summary>
    Private WithEvents _BaseWin As Window
    Private WithEvents _ProWin As New ProgressWindow
    Private WithEvents _PayWin As PaymentWindow
    Private WithEvents _CredWin As CreditcardWindow
    Private WithEvents _ErrWin As ErrorWindow
    Private WithEvents _RoomErrWin As RoomErrorWindow
    Private WithEvents _ErrMobWin As MobileErrorWindow
    Private WithEvents _ComWin As CompletedWindow
    Private WithEvents _ChkWin As CheckWindow
    Private WithEvents _ExcWin As ExchangeWindow
    Private WithEvents _CreditErrWin As CreditErrorWindow
    Private WithEvents _SignRequiredWin As SignRequiredWindow
    Private WithEvents _RevenueStampAffixWin As RevenueStampAffixWindow

    ''' <summary>
    ''' Holds at most one window per type, the last one ShowWindow created; it is read and written
    ''' only inside Dispatcher callbacks, so all access stays on the UI thread.
    ''' </summary>
    Private _WindowDic As Dictionary(Of Type, Window) = New Dictionary(Of Type, Window)
    ''' <summary>
    ''' Set by Initialize; GetInstance returns Nothing before that, and SetUILanguage dereferences
    ''' it, so Initialize must run first.
    ''' </summary>
    Public Shared Instance As WindowController
    ''' <summary>
    ''' Non-generic queue of Type values shared by all callers; every access locks SyncRoot because
    ''' HideWindow may be called off the UI thread.
    ''' </summary>
    Public Shared HideWindowQueue As Queue = New Queue
    Public Event ButtonClicked(sender As Object, e As ButtonClickedEventArgs)
    Public Event WindowAction(sender As Object, e As WindowActionEventArgs)
    Public Event KeyEvent(sender As Object, e As KeyEventArgs)

    ''' <summary>
    ''' Root for loose image files, with backslashes turned to forward slashes, e.g. C:\App becomes
    ''' C:/App.
    ''' </summary>
    Private Shared AppDir As String = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location).Replace("\", "/")
    ''' <summary>
    ''' Stays Nothing when the resource is missing or no Definition matches, which makes
    ''' ApplyOverrides a no-op.
    ''' </summary>
    Private Shared OverrideConfig As System.Xml.Linq.XElement
    ''' <summary>
    ''' Language subfolder under /res/; Nothing means images are taken straight from /res/.
    ''' </summary>
    Private Shared CurrentLanguage As String

    Public Class ButtonClickedEventArgs
        Inherits EventArgs
        Public WindowName As String
        Public ButtonName As String
    End Class

    Public Class WindowActionEventArgs
        Inherits EventArgs
        Public ActionName As String
    End Class

    Public Shared Function GetInstance() As WindowController
        Return Instance
    End Function

    Public Shared Sub Initialize(basewin As Window)
        Instance = New WindowController(basewin)
    End Sub

    Private Sub New(basewin As Window)

        _BaseWin = basewin

        ' A single shared handler: it localizes the window once, detaches itself from that window
        ' only, then registers ten Util.ExeTimer callbacks at 100, 200 … 1000 ms, each of which
        ' calls Activate if the window is visible but not active.
        _Localization = New RoutedEventHandler(
        Sub(s, e)
            Dim w = DirectCast(s, Window)
            ApplyLocalization(w)
            RemoveHandler w.Loaded, _Localization
            For ms As Integer = 100 To 1000 Step 100
                Util.ExeTimer(ms, Sub()
                                      If (w.IsVisible AndAlso Not w.IsActive) Then
                                          Logger.WriteTrace("DEBUG", "{0}: Deactivated {1}ms", w.Title, ms)
                                          w.Activate()
                                      End If
                                  End Sub)
            Next
        End Sub)

        ' Any failure is only traced; an exception before the AddHandler line also leaves the base
        ' window without the localization handler.
        Try
            Dim manifest = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceNames()
            Dim xmlsrc As String = "SELNOTIA.UIOverrides.xml"

            If (manifest.Contains(xmlsrc)) Then
                Dim doc As New Xml.XmlTextReader(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(xmlsrc))
                Dim xdoc = Xml.Linq.XDocument.Load(doc)
                ' Picks the first Definition whose SysType attribute equals the setting; with no
                ' match the result is Nothing.
                OverrideConfig = Xml.XPath.Extensions.XPathSelectElement(xdoc, "/UIOverrides/Definition[@SysType='" & My.Settings.SystemType & "']")
            End If

            ' The base window exists before the controller, so it gets its overrides here rather
            ' than through a Show method.
            ApplyOverrides(basewin)
            AddHandler basewin.Loaded, _Localization
        Catch ex As Exception
            Logger.WriteTrace("DEBUG", ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Posted rather than invoked, so a caller on a worker thread is not blocked by shutdown.
    ''' </summary>
    Public Sub CloseApplication()
        _BaseWin.Dispatcher.BeginInvoke(Sub()
                                            Application.Current.Shutdown()
                                        End Sub)
    End Sub
#Region "Progress Window"
    ''' <summary>
    ''' Every Show method follows this order: build a fresh instance (the old reference is dropped,
    ''' not closed), apply overrides before Show so the Loaded localization sees the overridden
    ''' images, then drain the hide queue so queued windows close only after this one is up.
    ''' </summary>
    Public Sub ShowProgressWindow()
        _BaseWin.Dispatcher.BeginInvoke(
            Sub()
                _ProWin = New ProgressWindow()
                ApplyOverrides(_ProWin)
                AddHandler _ProWin.Loaded, _Localization
                _ProWin.Show()
                ExecHideQueue()
            End Sub)
    End Sub

    ''' <summary>
    ''' Closes whatever instance the field currently holds, which is the constructor-created one if
    ''' ShowProgressWindow never ran.
    ''' </summary>
    Public Sub HideProgressWindow()
        _BaseWin.Dispatcher.BeginInvoke(
            Sub()
                _ProWin.Close()
            End Sub)
    End Sub
#End Region
#Region "Payment Window"
    Public Sub ShowPaymentWindow()
        _BaseWin.Dispatcher.BeginInvoke(
            Sub()
                _PayWin = New PaymentWindow(Me)
                ApplyOverrides(_PayWin)
                AddHandler _PayWin.Loaded, _Localization
                _PayWin.Show()
                ExecHideQueue()
            End Sub)
    End Sub

    Public Sub HidePaymentWindow()
        _BaseWin.Dispatcher.BeginInvoke(
            Sub()

                ' The field stays non-null after the window closes, so the open-window list is
                ' checked too; chk is true if any PaymentWindow is open.
                Dim chk = Application.Current.Windows.OfType(Of PaymentWindow).Any
                Logger.WriteTrace("DEBUG", "PaymentWindow is Open={0}", chk)
                If _PayWin IsNot Nothing AndAlso chk Then
                    Logger.WriteTrace("DEBUG", "PaymentWindow Hide")
                    _PayWin.Close()
                End If

            End Sub)
    End Sub
#End Region

    ''' <summary>
    ''' ErrorCode and AdditionalInformation are set before Show, so they are in place when Loaded
    ''' fires.
    ''' </summary>
    Public Sub ShowErrorWindow(code As String, addinfo As String)
        _BaseWin.Dispatcher.BeginInvoke(
            Sub()
                _ErrWin = New ErrorWindow(Me)
                ApplyOverrides(_ErrWin)
                AddHandler _ErrWin.Loaded, _Localization
                _ErrWin.ErrorCode = code
                _ErrWin.AdditionalInformation = addinfo
                _ErrWin.Show()
                ExecHideQueue()
            End Sub)
    End Sub

    Public Sub HideErrorWindow()
        _BaseWin.Dispatcher.BeginInvoke(
            Sub()
                ' The IsVisible check turns a second Hide, or a Hide after the user closed the
                ' window, into a no-op.
                If _ErrWin IsNot Nothing AndAlso _ErrWin.IsVisible Then
                    _ErrWin.Close()
                End If
            End Sub)
    End Sub

    Public Sub ShowRoomErrorWindow(code As String)
        _BaseWin.Dispatcher.BeginInvoke(
            Sub()
                ' Unlike the other error windows, this one receives its code through the
                ' constructor.
                _RoomErrWin = New RoomErrorWindow(Me, code)
                ApplyOverrides(_RoomErrWin)
                AddHandler _RoomErrWin.Loaded, _Localization
                _RoomErrWin.Show()
                ExecHideQueue()
            End Sub)
    End Sub

    Public Sub HideRoomErrorWindow()
        _BaseWin.Dispatcher.BeginInvoke(
            Sub()
                If _RoomErrWin IsNot Nothing AndAlso _RoomErrWin.IsVisible Then
                    _RoomErrWin.Close()
                End If
            End Sub)
    End Sub

    Public Sub ShowCreditErrorWindow(code As String)
        _BaseWin.Dispatcher.BeginInvoke(
            Sub()
                _CreditErrWin = New CreditErrorWindow(Me)
                ApplyOverrides(_CreditErrWin)
                AddHandler _CreditErrWin.Loaded, _Localization
                _CreditErrWin.ErrorCode = code
                _CreditErrWin.Show()
                ExecHideQueue()
            End Sub)
    End Sub

    Public Sub HideCreditErrorWindow()
        _BaseWin.Dispatcher.BeginInvoke(
            Sub()
                If _CreditErrWin IsNot Nothing AndAlso _CreditErrWin.IsVisible Then
                    _CreditErrWin.Close()
                End If
            End Sub)
    End Sub

    Public Sub ShowSignRequiredWindow()
        _BaseWin.Dispatcher.BeginInvoke(
            Sub()
                _SignRequiredWin = New SignRequiredWindow(Me)
                ApplyOverrides(_SignRequiredWin)
                AddHandler _SignRequiredWin.Loaded, _Localization
                _SignRequiredWin.Show()
                ExecHideQueue()
            End Sub)
    End Sub

    Public Sub HideSignRequiredWindow()
        _BaseWin.Dispatcher.BeginInvoke(
            Sub()
                If _SignRequiredWin IsNot Nothing AndAlso _SignRequiredWin.IsVisible Then
                    _SignRequiredWin.Close()
                End If
            End Sub)
    End Sub

    Public Sub ShowRevenueStampAffixWindow()
        _BaseWin.Dispatcher.BeginInvoke(
            Sub()
                _RevenueStampAffixWin = New RevenueStampAffixWindow(Me)
                ApplyOverrides(_RevenueStampAffixWin)
                AddHandler _RevenueStampAffixWin.Loaded, _Localization
                _RevenueStampAffixWin.Show()
                ExecHideQueue()
            End Sub)
    End Sub

    Public Sub HideRevenueStampAffixWindow()
        _BaseWin.Dispatcher.BeginInvoke(
            Sub()
                If _RevenueStampAffixWin IsNot Nothing AndAlso _RevenueStampAffixWin.IsVisible Then
                    _RevenueStampAffixWin.Close()
                End If
            End Sub)
    End Sub

    ''' <summary>
    ''' All four display settings are assigned before Show; dtype and allowretry are passed straight
    ''' through.
    ''' </summary>
    Public Sub ShowMobileErrorWindow(code As String, addinfo As String, dtype As MobileErrorWindow.ErrorDispType, allowretry As Boolean)
        _BaseWin.Dispatcher.BeginInvoke(
            Sub()
                _ErrMobWin = New MobileErrorWindow(Me)
                ApplyOverrides(_ErrMobWin)
                AddHandler _ErrMobWin.Loaded, _Localization
                _ErrMobWin.ErrorCode = code
                _ErrMobWin.AdditionalInformation = addinfo
                _ErrMobWin.AllowRetry = allowretry
                _ErrMobWin.DisplayType = dtype
                _ErrMobWin.Show()
                ExecHideQueue()
            End Sub)
    End Sub

    Public Sub HideMobileErrorWindow()
        _BaseWin.Dispatcher.BeginInvoke(
            Sub()
                If _ErrMobWin IsNot Nothing AndAlso _ErrMobWin.IsVisible Then
                    _ErrMobWin.Close()
                End If
            End Sub)
    End Sub

    Public Sub ShowCompletedWindow()
        _BaseWin.Dispatcher.BeginInvoke(
            Sub()
                _ComWin = New CompletedWindow(Me)
                ApplyOverrides(_ComWin)
                AddHandler _ComWin.Loaded, _Localization
                _ComWin.Show()
                ExecHideQueue()
            End Sub)
    End Sub

    Public Sub HideCompletedWindow()
        _BaseWin.Dispatcher.BeginInvoke(
            Sub()
                If _ComWin IsNot Nothing AndAlso _ComWin.IsVisible Then
                    _ComWin.Close()
                End If
            End Sub)
    End Sub

    Public Sub ShowCheckWindow()
        _BaseWin.Dispatcher.BeginInvoke(
            Sub()
                _ChkWin = New CheckWindow(Me)
                ApplyOverrides(_ChkWin)
                AddHandler _ChkWin.Loaded, _Localization
                _ChkWin.Show()
                ExecHideQueue()
            End Sub)
    End Sub

    Public Sub HideCheckWindow()
        _BaseWin.Dispatcher.BeginInvoke(
            Sub()
                If _ChkWin IsNot Nothing AndAlso _ChkWin.IsVisible Then
                    _ChkWin.Close()
                End If
            End Sub)
    End Sub

    Public Sub ShowWindow(type As Type)
        ShowWindow(type, Nothing)
    End Sub

    ''' <summary>
    ''' props is an n×2 array of property name and string value, e.g. {{"ErrorCode","E1"}}; each
    ''' value goes through Convert.ChangeType to the property's type, and unknown names or failed
    ''' conversions are silently skipped.
    ''' </summary>
    Public Sub ShowWindow(type As Type, props As String(,))
        _BaseWin.Dispatcher.BeginInvoke(
            Async Sub()
                Dim w As Window = Nothing
                ' A tracked window that is no longer visible is discarded and its dictionary entry
                ' overwritten by a new instance.
                If _WindowDic.ContainsKey(type) Then
                    w = _WindowDic(type)
                    If Not w.IsVisible Then
                        w = Nothing
                    End If
                End If
                If w Is Nothing Then
                    ' The type needs a constructor that takes this controller as its only
                    ' argument.
                    w = DirectCast(Activator.CreateInstance(type, Me), Window)
                    ApplyOverrides(w)
                    AddHandler w.Loaded, _Localization
                    _WindowDic(type) = w
                End If
                ' Any array that does not have exactly two columns is ignored entirely.
                If props IsNot Nothing AndAlso props.GetLength(1) = 2 Then
                    For i As Integer = 0 To props.GetLength(0) - 1
                        Try
                            Dim p = w.GetType().GetProperty(props(i, 0))
                            If p IsNot Nothing Then p.SetValue(w, Convert.ChangeType(props(i, 1), p.PropertyType), Nothing)
                        Catch ex As Exception
                        End Try
                    Next
                End If
                ' A reused window gets only the property updates; overrides and the Loaded handler
                ' were applied when it was first created.
                w.Show()
                ' Wait one more tick before allowing to close another window...
                Await Task.Delay(100)
                ' If this same type is in the queue, the drain closes the window just shown and
                ' removes it from the dictionary.
                ExecHideQueue()
            End Sub)
    End Sub

    ''' <summary>
    ''' With noshow, the window closes at once; otherwise the type is only queued, and nothing
    ''' closes until a Show method drains the queue. Every Show method except ShowExchangeWindow
    ''' does this.
    ''' </summary>
    Public Sub HideWindow(type As Type, Optional noshow As Boolean = False)
        If noshow Then
            _BaseWin.Dispatcher.BeginInvoke(
                Sub()
                    If _WindowDic.ContainsKey(type) Then
                        _WindowDic(type).Close()
                        _WindowDic.Remove(type)
                    End If
                End Sub)
        Else
            SyncLock HideWindowQueue.SyncRoot
                HideWindowQueue.Enqueue(type)
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Empties the queue under its lock and posts one close per type; only windows tracked in
    ''' _WindowDic are affected, and a type with no entry is dropped silently.
    ''' </summary>
    Private Sub ExecHideQueue()
        SyncLock HideWindowQueue.SyncRoot
            While HideWindowQueue.Count > 0
                Dim t = HideWindowQueue.Dequeue
                _BaseWin.Dispatcher.BeginInvoke(
                    Sub()
                        Dim wt = DirectCast(t, Type)
                        If _WindowDic.ContainsKey(wt) Then
                            _WindowDic(wt).Close()
                            _WindowDic.Remove(wt)
                        End If
                    End Sub)
            End While
        End SyncLock
    End Sub

    Public Sub ShowExchangeWindow()
        _BaseWin.Dispatcher.BeginInvoke(
            Sub()
                _ExcWin = New ExchangeWindow(Me)
                ApplyOverrides(_ExcWin)
                AddHandler _ExcWin.Loaded, _Localization
                _ExcWin.Show()
            End Sub)
    End Sub

    Public Sub HideExchangeWindow()
        _BaseWin.Dispatcher.BeginInvoke(
            Sub()
                If _ExcWin IsNot Nothing AndAlso _ExcWin.IsVisible Then
                    _ExcWin.Close()
                End If
            End Sub)
    End Sub

    ''' <summary>
    ''' Synchronous: the caller blocks until the delegate has run on the UI thread.
    ''' </summary>
    Public Sub Invoke(method As [Delegate])
        _BaseWin.Dispatcher.Invoke(method)
    End Sub

    ''' <summary>
    ''' Raised on the caller's thread, with the window's runtime type name as WindowName.
    ''' </summary>
    Public Sub NotifyClick(window As Window, name As String)
        Logger.WriteTrace("WINCON", "NotifyClick {0}", name)
        RaiseEvent ButtonClicked(Me, New ButtonClickedEventArgs() With {.WindowName = window.GetType.Name, .ButtonName = name})
    End Sub

    ''' <summary>
    ''' Marshals onto the UI thread so WindowAction handlers always run there, and waits for them.
    ''' </summary>
    Public Sub NotifyAction(name As String)
        Invoke(Sub()
                   Logger.WriteTrace("WINCON", "NotifyAction {0}", name)
                   RaiseEvent WindowAction(Me, New WindowActionEventArgs() With {.ActionName = name})
               End Sub
        )
    End Sub

    ''' <summary>
    ''' Key-sequence state shared by both key handlers; a gap of one second or more between keys
    ''' resets all of it.
    ''' </summary>
    Dim _InputKey As New Text.StringBuilder
    Dim _LastKeyInput As Date
    Dim _AltInput As Boolean = False
    ''' <summary>
    ''' Alt-code counters: 1 idle, 2 after the first numpad digit, 3 after the second; 0 after a
    ''' non-matching key, which blocks progress until the next key-up with no system key or the
    ''' timeout.
    ''' </summary>
    Dim _AltNineCounter As Integer = 1
    Dim _AltEnterCounter As Integer = 1

    ''' <summary>
    ''' Handles ordinary typing; while an Alt sequence is in progress (_AltInput), keys are only
    ''' timestamped, not buffered.
    ''' </summary>
    Private Sub Window_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles _BaseWin.KeyDown, _ProWin.PreviewKeyDown, _PayWin.PreviewKeyDown, _CredWin.PreviewKeyDown, _ErrWin.PreviewKeyDown, _ErrMobWin.PreviewKeyDown, _ComWin.PreviewKeyDown, _CreditErrWin.PreviewKeyDown, _SignRequiredWin.PreviewKeyDown, _RevenueStampAffixWin.PreviewKeyDown

        If (Date.Now - _LastKeyInput).TotalSeconds >= 1 Then
            _InputKey.Length = 0
            _AltInput = False
            _AltNineCounter = 1
            _AltEnterCounter = 1
        End If

        If Not _AltInput Then
            ' Enter always clears the buffer; only an exact "9999" raises the Admin action.
            If e.Key = Key.Enter Then
                Dim x = _InputKey.ToString()
                _InputKey.Length = 0
                If x = "9999" Then
                    NotifyAction("Admin")
                End If
            Else
                ' A sequence must start with a digit or letter; other keys are ignored while the
                ' buffer is empty, and the early Return also skips the timestamp, so they do not
                ' extend the timeout.
                If _InputKey.Length = 0 AndAlso Not (e.Key >= Key.D0 AndAlso e.Key <= Key.D9) AndAlso Not (e.Key >= Key.NumPad0 AndAlso e.Key <= Key.NumPad9) AndAlso Not (e.Key >= Key.A AndAlso e.Key <= Key.Z) Then
                    Return
                End If
                If e.Key >= Key.D0 AndAlso e.Key <= Key.D9 Then
                    ' Top-row and numpad digits map to the same character, e.g. Key.D7 - Key.D0 =
                    ' 7 gives "7"; letters append their enum name, e.g. "A".
                    _InputKey.Append("0123456789".Chars(e.Key - Key.D0))
                ElseIf e.Key >= Key.NumPad0 AndAlso e.Key <= Key.NumPad9 Then
                    _InputKey.Append("0123456789".Chars(e.Key - Key.NumPad0))
                Else
                    ' Once the buffer is non-empty, any other key appends its enum name, e.g.
                    ' LeftShift gives "99LeftShift", which can no longer match.
                    _InputKey.Append(e.Key.ToString())
                End If
            End If
        End If

        _LastKeyInput = Date.Now

    End Sub

    ''' <summary>
    ''' Decodes Alt plus numpad sequences on key-up; a non-None SystemKey marks the key as pressed
    ''' with Alt and switches KeyDown's buffering off.
    ''' </summary>
    Private Sub Window_KeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles _ProWin.KeyUp, _PayWin.KeyUp, _CredWin.KeyUp, _ErrWin.KeyUp, _ErrMobWin.KeyUp, _ComWin.KeyUp, _CreditErrWin.KeyUp, _SignRequiredWin.KeyUp, _RevenueStampAffixWin.KeyUp

        If (Date.Now - _LastKeyInput).TotalSeconds >= 1 Then
            _InputKey.Length = 0
            _AltInput = False
            _AltNineCounter = 1
            _AltEnterCounter = 1
        End If

        If e.SystemKey <> Key.None AndAlso Not _AltInput Then
            _AltInput = True
            Logger.WriteTrace("WinCon", "_AltInput=True")
        End If

        Dim altNine As Boolean = False
        Dim altEnter As Boolean = False
        'Alt+Enter is DIY.(KeyboardWindow)
        If e.SystemKey = Key.None Then
            ' A finished sequence takes effect on the next key-up whose SystemKey is None: NumPad5
            ' then NumPad7 counts as a typed "9", NumPad1 then NumPad3 as Enter. Four "9"
            ' sequences followed by the Enter sequence leave "9999" and raise Admin.
            If _AltNineCounter = 3 Then
                altNine = True
                Logger.WriteTrace("WinCon", "AltMode Input None _AltNineCounter=3->1 9Press")
            ElseIf _AltEnterCounter = 3 Then
                altEnter = True
                Logger.WriteTrace("WinCon", "AltMode Input None _AltEnterCounter=3->1 EnterPress")
            End If
            _AltNineCounter = 1
            _AltEnterCounter = 1
        ElseIf e.SystemKey = Key.NumPad5 AndAlso _AltNineCounter = 1 Then
            _AltNineCounter = 2
            Logger.WriteTrace("WinCon", "AltMode Input NumPad5 _AltNineCounter=1->2")
        ElseIf e.SystemKey = Key.NumPad7 AndAlso _AltNineCounter = 2 Then
            _AltNineCounter = 3
            Logger.WriteTrace("WinCon", "AltMode Input NumPad7 _AltNineCounter=2->3")
        ElseIf e.SystemKey = Key.NumPad1 AndAlso _AltEnterCounter = 1 Then
            _AltEnterCounter = 2
            Logger.WriteTrace("WinCon", "AltMode Input NumPad1 _AltEnterCounter=1->2")
        ElseIf e.SystemKey = Key.NumPad3 AndAlso _AltEnterCounter = 2 Then
            _AltEnterCounter = 3
            Logger.WriteTrace("WinCon", "AltMode Input NumPad3 _AltEnterCounter=2->3")
        Else
            ' Resets both counters to 0, so a stray key in mid-sequence cancels both sequences.
            _AltNineCounter = 0
            _AltEnterCounter = 0
        End If

        ' In normal mode, KeyDown has already consumed and cleared the buffer on Enter, so this
        ' comparison sees an empty string and Admin is not raised twice.
        If e.Key = Key.Enter OrElse altEnter Then
            Logger.WriteTrace("WinCon", "_AltInput=False")
            _AltInput = False
            _AltNineCounter = 1
            _AltEnterCounter = 1
            Dim x = _InputKey.ToString()
            _InputKey.Length = 0
            If x = "9999" Then
                NotifyAction("Admin")
            End If
        ElseIf altNine Then
            _InputKey.Append("9")
            Logger.WriteTrace("DEBUG", "WinCon _InputKey={0}", _InputKey)
        End If
        _LastKeyInput = Date.Now

    End Sub

    ''' <summary>
    ''' Overrides are matched by the window's type name: ImageOverride entries swap an Image's
    ''' source, and PropertyOverride entries set a dependency property from a typed string.
    ''' </summary>
    Private Sub ApplyOverrides(window As Window)
        If OverrideConfig IsNot Nothing Then
            Dim wname = window.GetType().Name

            For Each e In From x In Xml.XPath.Extensions.XPathSelectElements(OverrideConfig, "Window[@Name='" & wname & "']/ImageOverride")

                Dim ctlPath = e.Attribute("Path").Value
                Dim filename = e.Attribute("Filename").Value

                Dim src = window.FindName(ctlPath)

                If TypeOf (src) Is Image Then
                    Try
                        If CurrentLanguage IsNot Nothing Then
                            ' Inserts the language folder, e.g. "/res/btn.png" with "en" becomes
                            ' "/res/en/btn.png".
                            filename = filename.Replace("/res/", "/res/" & CurrentLanguage & "/")
                        End If
                        ' A non-pack filename is treated as app-relative: its first character is
                        ' dropped before combining it with AppDir. If that file is missing, the
                        ' override is skipped and the XAML image stays.
                        If Not filename.StartsWith("pack:") Then
                            If File.Exists(Path.Combine(AppDir, filename.Substring(1))) Then
                                filename = "file:///" & Path.Combine(AppDir, filename.Substring(1))
                            Else
                                Continue For
                            End If
                        End If
                        Dim bm = New BitmapImage(New Uri(filename))
                        DirectCast(src, Image).Source = bm
                    Catch ex As Exception
                        Logger.WriteTrace("DEBUG", ex.ToString)
                    End Try
                End If
            Next

            For Each e In From x In Xml.XPath.Extensions.XPathSelectElements(OverrideConfig, "Window[@Name='" & wname & "']/PropertyOverride")
                Try
                    Dim path = e.Attribute("Path").Value
                    Dim prop = e.Attribute("Property").Value
                    Dim value = e.Attribute("Value").Value
                    Dim type = e.Attribute("Type").Value

                    ' Type is a full type name looked up across the loaded assemblies; an unknown
                    ' name leaves t as Nothing, and the resulting exception is only traced.
                    Dim t = FindType(type)
                    Dim cv As Object
                    If t.IsEnum Then
                        cv = [Enum].Parse(t, value)
                    Else
                        cv = Convert.ChangeType(value, t)
                    End If
                    Dim vis = window.FindName(path)

                    ' Only Control targets are supported; an element such as a TextBlock, which is
                    ' not a Control, is traced as "cannot find".
                    If TypeOf (vis) Is Control Then
                        Dim ctl = CType(vis, Control)
                        ' Only dependency properties are found this way; a plain CLR property or a
                        ' wrong name yields Nothing and is skipped silently.
                        Dim dpd = DependencyPropertyDescriptor.FromName(prop, ctl.GetType, ctl.GetType)

                        If dpd IsNot Nothing Then
                            dpd.SetValue(ctl, cv)
                        End If

                    Else
                        Logger.WriteTrace("DEBUG", "cannot find '" & path & "' on " & wname)
                    End If
                Catch ex As Exception
                    Logger.WriteTrace("DEBUG", ex.ToString)
                End Try
            Next

        End If
    End Sub

    ''' <summary>
    ''' Only successful lookups are cached, so a missing type rescans every assembly on each
    ''' request.
    ''' </summary>
    Private _TypeCache As New Dictionary(Of String, Type)

    Private Function FindType(name As String) As Type
        If _TypeCache.ContainsKey(name) Then
            Return _TypeCache(name)
        Else
            For Each asm In AppDomain.CurrentDomain.GetAssemblies()
                Dim t = asm.GetType(name)
                If t IsNot Nothing Then
                    _TypeCache(name) = t
                    Return t
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Walks the window's visual tree, which exists only once the window is loaded, hence the
    ''' Loaded hook. Each image path is pointed at the current language folder, a loose file beside
    ''' the application being preferred over a pack resource.
    ''' </summary>
    Private Sub ApplyLocalization(window As Window)

        ' Matches "/res/" plus an optional letters-and-hyphens folder; "/res/en/a.png" matches
        ' "/res/en/", while "/res/a.png" matches only "/res/". Any letters-only folder right after
        ' /res/ is taken as a language folder.
        Dim langreg As New System.Text.RegularExpressions.Regex("/res/([a-zA-Z\-]+/)?")

        Dim replacement = "/res/"
        If CurrentLanguage IsNot Nothing Then
            replacement &= CurrentLanguage & "/"
        End If

        For Each img As Image In GetDescendantsFromVisual(Of Image)(window)
            Dim img_src As ImageSource = img.Source
            Dim img_uristr As String = Nothing

            If TypeOf (img_src) Is BitmapFrame Then
                ' For a BitmapFrame, the string to rewrite comes from its Decoder's ToString.
                img_uristr = CType(img_src, BitmapFrame).Decoder.ToString
            ElseIf TypeOf (img_src) Is BitmapImage Then
                img_uristr = CType(img_src, BitmapImage).UriSource.ToString
            End If

            If img_uristr IsNot Nothing Then
                Dim m As Text.RegularExpressions.Match = langreg.Match(img_uristr)
                If m.Success Then
                    ' The matched text is used as a pattern, so every occurrence in the string is
                    ' replaced, not only the first.
                    Dim t = Text.RegularExpressions.Regex.Replace(img_uristr, m.Value, replacement)
                    ' An unchanged string means the image already uses the current language, so it
                    ' is left alone.
                    If img_uristr <> t Then
                        Try
                            ' For pack URIs, the file under AppDir is tried first with the
                            ' application prefix stripped; on success, Continue For skips the pack
                            ' load.
                            If t.StartsWith("pack:") Then
                                Dim p = Path.Combine(AppDir, t.Replace("pack://application:,,,/", ""))
                                If File.Exists(p) Then
                                    img.Source = New BitmapImage(New Uri(New Uri("file:///"), p))
                                    Continue For
                                End If
                            End If
                            ' A relative t resolves against the application pack root; any failure
                            ' keeps the existing image.
                            Dim bm = New BitmapImage(New Uri(New Uri("pack://application:,,,/"), t))
                            img.Source = bm
                        Catch ex As System.Exception
                        End Try
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns a local file path, not a URI, when a language-specific file exists under AppDir;
    ''' otherwise it returns the input unchanged. In VB, Nothing equals "", so the default language
    ''' returns early.
    ''' </summary>
    Public Shared Function GetTranslatedUri(defaulturi As String) As String
        Dim langreg As New System.Text.RegularExpressions.Regex("/res/([a-zA-Z\-]+/)?")
        Dim replacement = "/res/"
        If (CurrentLanguage = "") Then
            Return defaulturi
        End If
        replacement &= CurrentLanguage & "/"
        Dim m As Text.RegularExpressions.Match = langreg.Match(defaulturi)

        If m.Success Then
            Dim t = Text.RegularExpressions.Regex.Replace(defaulturi, m.Value, replacement)
            If defaulturi <> t Then
                If t.StartsWith("pack:") Then
                    ' Both the application and siteoforigin pack prefixes are stripped before the
                    ' file check.
                    Dim p = Path.Combine(AppDir, t.Replace("pack://application:,,,/", "").Replace("pack://siteoforigin:,,,/", ""))
                    If File.Exists(p) Then
                        Return p
                    End If
                End If
            End If
        End If

        Return defaulturi
    End Function

    Public Shared Function GetAbsoluteUri(uri As Uri) As Uri
        Dim str = uri.OriginalString
        Return New Uri(Path.Combine(AppDir, str.Replace("pack://application:,,,/", "").Replace("pack://siteoforigin:,,,/", "")))
    End Function

    Private Function GetDescendantsFromVisual(Of T As DependencyObject)(obj As DependencyObject) As IEnumerable(Of T)
        Return Descendants(obj).OfType(Of T)()
    End Function

    ''' <summary>
    ''' LogicalTreeHelper may return non-DependencyObject children such as strings; the type checks
    ''' yield only T and recurse only into DependencyObjects.
    ''' </summary>
    Private Iterator Function GetChildrenFromLogical(Of T As DependencyObject)(parent As DependencyObject) As IEnumerable(Of T)
        For Each child In LogicalTreeHelper.GetChildren(parent)
            If child IsNot Nothing Then
                If TypeOf child Is T Then
                    Yield CType(child, T)
                End If
                If TypeOf child Is DependencyObject Then
                    For Each grandchild As T In GetChildrenFromLogical(Of T)(CType(child, DependencyObject))
                        Yield grandchild
                    Next
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns direct visual children only, unlike GetDescendantsFromVisual.
    ''' </summary>
    Private Function GetChildrenFromVisual(Of T As DependencyObject)(obj As DependencyObject) As IEnumerable(Of T)
        Return Children(obj).OfType(Of T)()
    End Function

    ''' <summary>
    ''' Assigned in the constructor, before any Show method can attach it.
    ''' </summary>
    Private _Localization As RoutedEventHandler

    ''' <summary>
    ''' Depth-first pre-order: each child is yielded before its own descendants.
    ''' </summary>
    Private Iterator Function Descendants(obj As DependencyObject) As IEnumerable(Of DependencyObject)
        If (obj IsNot Nothing) Then
            For Each child In Children(obj)
                Yield child
                For Each c In Descendants(child)
                    Yield c
                Next
            Next
        End If
    End Function

    Private Iterator Function Children(obj As DependencyObject) As IEnumerable(Of DependencyObject)
        If (obj IsNot Nothing) Then
            Dim count As Integer = VisualTreeHelper.GetChildrenCount(obj)
            If count <> 0 Then
                For i = 0 To count - 1
                    Dim child = VisualTreeHelper.GetChild(obj, i)
                    If (child IsNot Nothing) Then
                        Yield child
                    End If
                Next
            End If
        End If
    End Function

    ''' <summary>
    ''' An invalid culture name returns silently with nothing changed. The localization dictionary
    ''' gets the culture as given, before the Chinese alias mapping below.
    ''' </summary>
    Public Shared Sub SetUILanguage(lang As String, window As Window)
        Dim cu As CultureInfo
        Try
            cu = New CultureInfo(lang)
        Catch ex As Exception
            Return
        End Try

        LocalizeDictionary.Instance.SetCurrentThreadCulture = True
        LocalizeDictionary.Instance.Culture = cu

        ' Cultures whose parent is zh-CHS or zh-CHT are replaced by zh-Hans or zh-Hant, so the
        ' folder lookup uses those tags.
        If (cu.Parent.Name = "zh-CHS") Then
            cu = New CultureInfo("zh-Hans")
        ElseIf (cu.Parent.Name = "zh-CHT") Then
            cu = New CultureInfo("zh-Hant")
        End If

        ' ja-JP always selects the default images. Otherwise the full tag's folder is preferred,
        ' then the two-letter one: "en-US" with only res\en present gives "en". The paths are
        ' relative to the current directory, not AppDir.
        If (cu.IetfLanguageTag = "ja-JP") Then
            CurrentLanguage = Nothing
        ElseIf IO.Directory.Exists(".\res\" + cu.IetfLanguageTag) Then
            CurrentLanguage = cu.IetfLanguageTag
        ElseIf IO.Directory.Exists(".\res\" + cu.TwoLetterISOLanguageName) Then
            CurrentLanguage = cu.TwoLetterISOLanguageName
        Else
            CurrentLanguage = Nothing
        End If
        ' Nothing <> "" is False in VB, so the default language is logged as "default".
        Logger.WriteTrace("WINCON", "Language set to " & If(CurrentLanguage <> "", CurrentLanguage, "default"))

        ' Only the given window is relocalized here; other open windows keep their images until
        ' they are loaded again.
        Instance.ApplyLocalization(window)

    End Sub

    ''' <summary>
    ''' Returns an empty string for the default language.
    ''' </summary>
    Public Shared Function GetUILanguage() As String
        Return If(CurrentLanguage, "")
    End Function


    ''' <summary>
    ''' Switches both cultures of the calling thread to ja-JP; disposing the result, e.g. in a Using
    ''' block, restores them.
    ''' </summary>
    Public Shared Function EnsureDefaultCulture() As IDisposable
        Dim bk As New CultureLockObject()
        System.Threading.Thread.CurrentThread.CurrentUICulture = New CultureInfo("ja-JP")
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Threading.Thread.CurrentThread.CurrentUICulture
        Return bk
    End Function

    Public Class CultureLockObject
        Implements IDisposable

        ''' <summary>
        ''' Only the UI culture is saved, so Dispose restores both CurrentUICulture and
        ''' CurrentCulture to it.
        ''' </summary>
        Private _PrevCulture As CultureInfo

        Public Sub New()
            _PrevCulture = System.Threading.Thread.CurrentThread.CurrentUICulture
        End Sub

        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Runs its effect once. It sets the culture of whichever thread calls Dispose, so
            ' dispose on the thread that created the object.
            If Not Me.disposedValue Then
                If disposing Then
                    System.Threading.Thread.CurrentThread.CurrentUICulture = _PrevCulture
                    System.Threading.Thread.CurrentThread.CurrentCulture = _PrevCulture
                End If
            End If
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

End Class
