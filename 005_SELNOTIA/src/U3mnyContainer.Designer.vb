<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class U3mnyContainer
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(U3mnyContainer))
        Me.AxU3mny1 = New AxU3MNYLib.AxU3mny()
        CType(Me.AxU3mny1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AxU3mny1
        '
        Me.AxU3mny1.Enabled = True
        Me.AxU3mny1.Location = New System.Drawing.Point(0, 0)
        Me.AxU3mny1.Name = "AxU3mny1"
        Me.AxU3mny1.OcxState = CType(resources.GetObject("AxU3mny1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxU3mny1.Size = New System.Drawing.Size(16, 15)
        Me.AxU3mny1.TabIndex = 0
        '
        'U3mnyContainer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.AxU3mny1)
        Me.Margin = New System.Windows.Forms.Padding(0)
        Me.Name = "U3mnyContainer"
        Me.Size = New System.Drawing.Size(1, 1)
        CType(Me.AxU3mny1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents AxU3mny1 As AxU3MNYLib.AxU3mny
End Class
