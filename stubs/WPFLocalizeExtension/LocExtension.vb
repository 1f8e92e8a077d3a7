' 代替: WPFLocalizeExtension の WPFLocalizeExtension.Extensions.LocExtension ({l:Loc キー}) と LocTextExtension。
' キーは "アセンブリ:辞書:キー"、"辞書:キー" または "キー"。省いた部分は XAML のルート要素の
' ResxLocalizationProvider.DefaultAssembly / DefaultDictionary から取る。見つからなければキーそのものを表示する。
Imports System.Windows
Imports System.Windows.Markup
Imports System.Xaml
Imports WPFLocalizeExtension.Engine
Imports WPFLocalizeExtension.Providers

Namespace Extensions

    <MarkupExtensionReturnType(GetType(Object))>
    Public Class LocExtension
        Inherits MarkupExtension

        Private _Assembly As String
        Private _Dictionary As String
        Private _Key As String
        Private _Target As WeakReference(Of DependencyObject)
        Private _Property As DependencyProperty

        ''' <summary>
        ''' Only this key constructor exists here. The library's LocExtension also has a
        ''' parameterless constructor and a settable Key property, so markup written as Key=… cannot
        ''' be read by this stub.
        ''' </summary>
        Public Sub New(ByVal key As String)
            Dim parts = key.Split(":"c)
            _Key = parts(parts.Length - 1)
            If parts.Length >= 2 Then _Dictionary = parts(parts.Length - 2)
            If parts.Length >= 3 Then _Assembly = parts(parts.Length - 3)
        End Sub

        Public Overrides Function ProvideValue(ByVal serviceProvider As IServiceProvider) As Object
            Dim root = TryCast(serviceProvider.GetService(GetType(IRootObjectProvider)), IRootObjectProvider)
            Dim rootObject = If(root Is Nothing, Nothing, TryCast(root.RootObject, DependencyObject))
            If rootObject IsNot Nothing Then
                If _Assembly Is Nothing Then _Assembly = ResxLocalizationProvider.GetDefaultAssembly(rootObject)
                If _Dictionary Is Nothing Then _Dictionary = ResxLocalizationProvider.GetDefaultDictionary(rootObject)
            End If
            Dim target = TryCast(serviceProvider.GetService(GetType(IProvideValueTarget)), IProvideValueTarget)
            If target IsNot Nothing Then
                Dim d = TryCast(target.TargetObject, DependencyObject)
                ' テンプレートの中など、まだ対象の要素がないときは後で評価させる
                If d Is Nothing AndAlso target.TargetObject IsNot Nothing AndAlso TypeOf target.TargetProperty Is DependencyProperty Then Return Me
                If d IsNot Nothing AndAlso TypeOf target.TargetProperty Is DependencyProperty Then
                    _Target = New WeakReference(Of DependencyObject)(d)
                    _Property = DirectCast(target.TargetProperty, DependencyProperty)
                    LocalizeDictionary.Instance.AddTarget(Me)
                End If
            End If
            Return If(Resolve(), _Key)
        End Function

        Friend Function Resolve() As String
            Return LocalizeDictionary.Instance.GetString(_Assembly, _Dictionary, _Key)
        End Function

        ' 言語が変わったとき、対象のプロパティを引き直す。対象がもうなければ False
        Friend Function Update() As Boolean
            Dim d As DependencyObject = Nothing
            If _Target Is Nothing OrElse Not _Target.TryGetTarget(d) Then Return False
            Dim value = If(Resolve(), _Key)
            If d.CheckAccess() Then
                d.SetValue(_Property, value)
            Else
                d.Dispatcher.Invoke(Sub() d.SetValue(_Property, value))
            End If
            Return True
        End Function

    End Class

    ''' <summary>
    ''' This class adds nothing to LocExtension here. The library's LocTextExtension also offers
    ''' prefix, suffix and format-segment properties, and this stub has none of them.
    ''' </summary>
    Public Class LocTextExtension
        Inherits LocExtension

        Public Sub New(ByVal key As String)
            MyBase.New(key)
        End Sub

        ''' <summary>
        ''' 今の言語の文字列を resolvedValue に入れる。見つからなければ False で、resolvedValue はそのまま。
        ''' </summary>
        Public Function ResolveLocalizedValue(Of T)(ByRef resolvedValue As T) As Boolean
            Dim value = Resolve()
            If value Is Nothing Then Return False
            resolvedValue = CType(CObj(value), T)
            Return True
        End Function

    End Class

End Namespace
