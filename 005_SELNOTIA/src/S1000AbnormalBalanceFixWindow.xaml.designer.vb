Option Strict On
Option Explicit On


Partial Public Class S1000AbnormalBalanceFixWindow
    
    '''<summary>
    '''Seisa_1 フィールド。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。
    '''</remarks>
    Friend WithEvents Seisa_1 As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''CollectMessage コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。
    '''</remarks>
    Friend WithEvents CollectMessage As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''SeisaButton コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。
    '''</remarks>
    Friend WithEvents SeisaButton As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''Seisa_2 フィールド。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。
    '''</remarks>
    Friend WithEvents Seisa_2 As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''SeisaCancelButton コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。
    '''</remarks>
    Friend WithEvents SeisaCancelButton As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''Seisa_3 フィールド。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。
    '''</remarks>
    Friend WithEvents Seisa_3 As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''StopAndPlayButtonImage コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。
    '''</remarks>
    Friend WithEvents StopAndPlayButtonImage As Global.System.Windows.Controls.Image
    
    '''<summary>
    '''SeisaCancelButton2 コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。
    '''</remarks>
    Friend WithEvents SeisaCancelButton2 As Global.System.Windows.Controls.Button
End Class
