<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ScannerContainer
    Inherits System.Windows.Forms.UserControl

    'UserControl はコンポーネント一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ScannerContainer))
        Me.AxScanner1 = New AxSCANNERLib.AxScanner()
        CType(Me.AxScanner1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AxScanner1
        '
        Me.AxScanner1.Enabled = True
        Me.AxScanner1.Location = New System.Drawing.Point(0, 0)
        Me.AxScanner1.Name = "AxScanner1"
        Me.AxScanner1.OcxState = CType(resources.GetObject("AxScanner1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxScanner1.Size = New System.Drawing.Size(28, 28)
        Me.AxScanner1.TabIndex = 0
        '
        'ScannerContainer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.AxScanner1)
        Me.Name = "ScannerContainer"
        Me.Size = New System.Drawing.Size(10, 10)
        CType(Me.AxScanner1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents AxScanner1 As AxSCANNERLib.AxScanner

End Class
