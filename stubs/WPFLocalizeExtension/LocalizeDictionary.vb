' 代替: WPFLocalizeExtension の WPFLocalizeExtension.Engine.LocalizeDictionary と XAML 名前空間の対応づけ。
' 今の言語 (Culture) を持ち、"アセンブリ.辞書" のリソースからその言語の文字列を引く。言語を変えると
' XAML で Loc を付けたプロパティを新しい言語の文字列に置き換える。
Imports System.Globalization
Imports System.Reflection
Imports System.Resources
Imports System.Threading
Imports System.Windows
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://wpflocalizeextension.codeplex.com", "WPFLocalizeExtension.Engine")>
<Assembly: XmlnsDefinition("http://wpflocalizeextension.codeplex.com", "WPFLocalizeExtension.Extensions")>
<Assembly: XmlnsDefinition("http://wpflocalizeextension.codeplex.com", "WPFLocalizeExtension.Providers")>

Namespace Engine

    Public Class LocalizeDictionary

        ''' <summary>
        ''' This stub holds only a culture, a resource-manager cache and a list of targets. It has
        ''' none of the library's events or missing-key handling.
        ''' </summary>
        Public Shared ReadOnly Property Instance As New LocalizeDictionary

        ' デザイナ用の言語 (実行時は使わない)
        Public Shared ReadOnly DesignCultureProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("DesignCulture", GetType(String), GetType(LocalizeDictionary))

        ''' <summary>
        ''' Only stored and read back here: nothing in this stub uses the design culture, whereas
        ''' the library uses it to choose the language shown in the designer.
        ''' </summary>
        Public Shared Function GetDesignCulture(ByVal obj As DependencyObject) As String
            Return CStr(obj.GetValue(DesignCultureProperty))
        End Function

        Public Shared Sub SetDesignCulture(ByVal obj As DependencyObject, ByVal value As String)
            obj.SetValue(DesignCultureProperty, value)
        End Sub

        Private _Culture As CultureInfo
        Private ReadOnly _Managers As New Dictionary(Of String, ResourceManager)
        Private ReadOnly _Targets As New List(Of Extensions.LocExtension)

        Public Property SetCurrentThreadCulture As Boolean

        Public Property Culture As CultureInfo
            Get
                Return If(_Culture, CultureInfo.CurrentUICulture)
            End Get
            Set(ByVal value As CultureInfo)
                _Culture = value
                If SetCurrentThreadCulture Then
                    Thread.CurrentThread.CurrentCulture = value
                    Thread.CurrentThread.CurrentUICulture = value
                End If
                ' 表示中の文字列を新しい言語で置き換える (画面が閉じたものは外す)
                SyncLock _Targets
                    _Targets.RemoveAll(Function(ext) Not ext.Update())
                End SyncLock
            End Set
        End Property

        Friend Sub AddTarget(ByVal ext As Extensions.LocExtension)
            SyncLock _Targets
                _Targets.Add(ext)
            End SyncLock
        End Sub

        ''' <summary>
        ''' アセンブリ assemblyName の辞書 dictionary (リソース名が ".dictionary.resources" で終わるもの) から
        ''' 今の言語の key を引く。見つからなければ Nothing。
        ''' </summary>
        Friend Function GetString(ByVal assemblyName As String, ByVal dictionary As String, ByVal key As String) As String
            If String.IsNullOrEmpty(assemblyName) OrElse String.IsNullOrEmpty(dictionary) Then Return Nothing
            Dim name = assemblyName & "." & dictionary
            Dim rm As ResourceManager = Nothing
            SyncLock _Managers
                If Not _Managers.TryGetValue(name, rm) Then
                    Dim asm = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(Function(a) a.GetName().Name = assemblyName)
                    If asm Is Nothing Then
                        Try
                            asm = Assembly.Load(assemblyName)
                        Catch ex As Exception
                        End Try
                    End If
                    If asm IsNot Nothing Then
                        Dim res = asm.GetManifestResourceNames().FirstOrDefault(Function(n) n.EndsWith("." & dictionary & ".resources"))
                        If res IsNot Nothing Then name = res.Substring(0, res.Length - ".resources".Length)
                        rm = New ResourceManager(name, asm)
                    End If
                    _Managers(assemblyName & "." & dictionary) = rm
                End If
            End SyncLock
            If rm Is Nothing Then Return Nothing
            ' 辞書が読めないとき (リソースがない、アセンブリの属性が読めないなど) は見つからないのと同じ
            Try
                Return rm.GetString(key, Culture)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
