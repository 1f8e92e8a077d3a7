Option Strict On
Option Explicit On


Partial Public Class RTAbnormalBalanceFixWindow
    
    '''<summary>
    '''Collect_1 フィールド。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。
    '''</remarks>
    Friend WithEvents Collect_1 As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''CollectMessage コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。
    '''</remarks>
    Friend WithEvents CollectMessage As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''AllCollectButton コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。
    '''</remarks>
    Friend WithEvents AllCollectButton As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''Collect_2 フィールド。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。
    '''</remarks>
    Friend WithEvents Collect_2 As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''StopAndPlayButtonImage コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。
    '''</remarks>
    Friend WithEvents StopAndPlayButtonImage As Global.System.Windows.Controls.Image
    
    '''<summary>
    '''CollectCompButton コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。
    '''</remarks>
    Friend WithEvents CollectCompButton As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''Collect_3 フィールド。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。
    '''</remarks>
    Friend WithEvents Collect_3 As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''InsertCashBackButton コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。
    '''</remarks>
    Friend WithEvents InsertCashBackButton As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''DispenseExcess フィールド。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。
    '''</remarks>
    Friend WithEvents DispenseExcess As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''DispenseExcessNextButton コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をデザイナー ファイルからコード ファイルに移動します。
    '''</remarks>
    Friend WithEvents DispenseExcessNextButton As Global.System.Windows.Controls.Button
End Class
