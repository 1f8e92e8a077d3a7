<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TecPosPowerContainer
    Inherits System.Windows.Forms.UserControl

    'UserControl 會覆寫 Dispose 以清除元件清單。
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TecPosPowerContainer))
        Me.AxOposPwr1 = New AxOPOSPWRLib.AxOposPwr()
        CType(Me.AxOposPwr1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AxOposPwr1
        '
        Me.AxOposPwr1.Enabled = True
        Me.AxOposPwr1.Location = New System.Drawing.Point(0, 0)
        Me.AxOposPwr1.Name = "AxOposPwr1"
        Me.AxOposPwr1.OcxState = CType(resources.GetObject("AxOposPwr1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxOposPwr1.Size = New System.Drawing.Size(28, 28)
        Me.AxOposPwr1.TabIndex = 0
        '
        'TecPosPowerContainer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.AxOposPwr1)
        Me.Name = "TecPosPowerContainer"
        CType(Me.AxOposPwr1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents AxOposPwr1 As AxOPOSPWRLib.AxOposPwr
End Class
