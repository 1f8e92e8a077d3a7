<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class GloryMoneyUnitContainer
    Inherits System.Windows.Forms.UserControl

    'Form 覆寫 Dispose 以清除元件清單。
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

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請不要使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GloryMoneyUnitContainer))
        Me.AxCashChanger1 = New AxOposCashChanger_CCO.AxOPOSCashChanger()
        CType(Me.AxCashChanger1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AxCashChanger1
        '
        Me.AxCashChanger1.Enabled = True
        Me.AxCashChanger1.Location = New System.Drawing.Point(0, 0)
        Me.AxCashChanger1.Name = "AxCashChanger1"
        Me.AxCashChanger1.OcxState = CType(resources.GetObject("AxCashChanger1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxCashChanger1.Size = New System.Drawing.Size(107, 94)
        Me.AxCashChanger1.TabIndex = 0
        '
        'RT300Container
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.AxCashChanger1)
        Me.Name = "RT300Container"
        CType(Me.AxCashChanger1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents AxCashChanger1 As AxOposCashChanger_CCO.AxOPOSCashChanger
End Class
