Partial Public Class TenKeyControl
    
    '''<summary>
    '''DummyRow1 ロール
    '''</summary>
    '''<remarks>自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。</remarks>
    Friend WithEvents DummyRow1 As Global.System.Windows.Controls.RowDefinition
    
    '''<summary>
    '''DummyRow2 ロール
    '''</summary>
    '''<remarks>自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。</remarks>
    Friend WithEvents DummyRow2 As Global.System.Windows.Controls.RowDefinition
    
    '''<summary>
    '''DummyRow3 ロール
    '''</summary>
    '''<remarks>自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。</remarks>
    Friend WithEvents DummyRow3 As Global.System.Windows.Controls.RowDefinition
    
    '''<summary>
    '''Num1 ロール
    '''</summary>
    '''<remarks>自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。</remarks>
    Friend WithEvents Num1 As Global.SELNOTIA.ImageButton2
    
    '''<summary>
    '''Num2 ロール
    '''</summary>
    '''<remarks>自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。</remarks>
    Friend WithEvents Num2 As Global.SELNOTIA.ImageButton2
    
    '''<summary>
    '''Num3 ロール
    '''</summary>
    '''<remarks>自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。</remarks>
    Friend WithEvents Num3 As Global.SELNOTIA.ImageButton2
    
    '''<summary>
    '''Num4 ロール
    '''</summary>
    '''<remarks>自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。</remarks>
    Friend WithEvents Num4 As Global.SELNOTIA.ImageButton2
    
    '''<summary>
    '''Num5 ロール
    '''</summary>
    '''<remarks>自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。</remarks>
    Friend WithEvents Num5 As Global.SELNOTIA.ImageButton2
    
    '''<summary>
    '''Num6 ロール
    '''</summary>
    '''<remarks>自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。</remarks>
    Friend WithEvents Num6 As Global.SELNOTIA.ImageButton2
    
    '''<summary>
    '''Num7 ロール
    '''</summary>
    '''<remarks>自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。</remarks>
    Friend WithEvents Num7 As Global.SELNOTIA.ImageButton2
    
    '''<summary>
    '''Num8 ロール
    '''</summary>
    '''<remarks>自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。</remarks>
    Friend WithEvents Num8 As Global.SELNOTIA.ImageButton2
    
    '''<summary>
    '''Num9 ロール
    '''</summary>
    '''<remarks>自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。</remarks>
    Friend WithEvents Num9 As Global.SELNOTIA.ImageButton2
    
    '''<summary>
    '''Num0 ロール
    '''</summary>
    '''<remarks>自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。</remarks>
    Friend WithEvents Num0 As Global.SELNOTIA.ImageButton2
End Class
