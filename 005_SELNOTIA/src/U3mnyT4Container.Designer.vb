<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class U3mnyT4Container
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

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(U3mnyT4Container))
        Me.AxU3MnyTD1 = New AxU3MNYTDLib.AxU3MnyTD()
        CType(Me.AxU3MnyTD1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AxU3MnyTD1
        '
        Me.AxU3MnyTD1.Enabled = True
        Me.AxU3MnyTD1.Location = New System.Drawing.Point(0, 0)
        Me.AxU3MnyTD1.Name = "AxU3MnyTD1"
        Me.AxU3MnyTD1.OcxState = CType(resources.GetObject("AxU3MnyTD1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxU3MnyTD1.Size = New System.Drawing.Size(16, 15)
        Me.AxU3MnyTD1.TabIndex = 0
        '
        'U3mnyT4Container
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.AxU3MnyTD1)
        Me.Margin = New System.Windows.Forms.Padding(0)
        Me.Name = "U3mnyT4Container"
        Me.Size = New System.Drawing.Size(1, 1)
        CType(Me.AxU3MnyTD1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents AxU3MnyTD1 As AxU3MNYTDLib.AxU3MnyTD

End Class
