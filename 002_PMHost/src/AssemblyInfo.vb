Imports System.Reflection
Imports System.Runtime.InteropServices

' アセンブリに関する一般情報は以下の属性を通して制御されます。
' アセンブリに関連付けられている情報を変更するには、
' これらの属性値を変更します。
<Assembly: AssemblyTitle("PMHost")> 
<Assembly: AssemblyDescription("PMHost Core Library")> 
<Assembly: AssemblyCompany("Valtavo Systems Ltd")> 
<Assembly: AssemblyProduct("PMHost")> 
<Assembly: AssemblyCopyright("Copyright ©  2014-2015 Valtavo Systems Ltd")> 
<Assembly: AssemblyTrademark("")> 

<Assembly: ComVisible(False)> 

' このプロジェクトが COM から参照される場合に、次の GUID が typelib の ID となります
<Assembly: Guid("4e8c8488-e9b7-49be-9e43-9e6b28bf2622")> 

' アセンブリのバージョン情報は次の 4 つの値で構成されています:
'
'      メジャー バージョン
'      マイナー バージョン
'      ビルド番号
'      リビジョン
'
' すべての値を指定するか、下のように '*' を使ってビルドおよびリビジョン番号を 
' 既定値にすることができます:

<Assembly: AssemblyVersion("1.0.3.0")> 
<Assembly: AssemblyFileVersion("1.0.3.0")> 
