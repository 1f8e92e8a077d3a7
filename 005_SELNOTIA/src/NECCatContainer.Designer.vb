<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class NECCatContainer
    Inherits System.Windows.Forms.UserControl

    'UserControl はコンポーネント一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(NECCatContainer))
        Me.AxCardSettle1 = New AxCARDSETTLELib.AxCardSettle()
        CType(Me.AxCardSettle1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AxCardSettle1
        '
        Me.AxCardSettle1.Enabled = True
        Me.AxCardSettle1.Location = New System.Drawing.Point(0, 0)
        Me.AxCardSettle1.Name = "AxCardSettle1"
        Me.AxCardSettle1.OcxState = CType(resources.GetObject("AxCardSettle1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxCardSettle1.Size = New System.Drawing.Size(32, 32)
        Me.AxCardSettle1.TabIndex = 0
        '
        'NECCatContainer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.AxCardSettle1)
        Me.Name = "NECCatContainer"
        CType(Me.AxCardSettle1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents AxCardSettle1 As AxCARDSETTLELib.AxCardSettle

End Class
