' 代替: WPFLocalizeExtension の WPFLocalizeExtension.Providers.ResxLocalizationProvider。
' XAML のルート要素に付ける、既定のアセンブリ名と辞書名の添付プロパティ。
Imports System.Windows

Namespace Providers

    ''' <summary>
    ''' Only the two default attached properties exist here. The library's class is also a full
    ''' provider with its own lookup.
    ''' </summary>
    Public Class ResxLocalizationProvider

        Public Shared ReadOnly DefaultAssemblyProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("DefaultAssembly", GetType(String), GetType(ResxLocalizationProvider))

        Public Shared ReadOnly DefaultDictionaryProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("DefaultDictionary", GetType(String), GetType(ResxLocalizationProvider))

        Public Shared Function GetDefaultAssembly(ByVal obj As DependencyObject) As String
            Return CStr(obj.GetValue(DefaultAssemblyProperty))
        End Function

        Public Shared Sub SetDefaultAssembly(ByVal obj As DependencyObject, ByVal value As String)
            obj.SetValue(DefaultAssemblyProperty, value)
        End Sub

        Public Shared Function GetDefaultDictionary(ByVal obj As DependencyObject) As String
            Return CStr(obj.GetValue(DefaultDictionaryProperty))
        End Function

        Public Shared Sub SetDefaultDictionary(ByVal obj As DependencyObject, ByVal value As String)
            obj.SetValue(DefaultDictionaryProperty, value)
        End Sub

    End Class

End Namespace
