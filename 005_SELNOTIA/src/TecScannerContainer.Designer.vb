<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TecScannerContainer
    Inherits System.Windows.Forms.UserControl

    'UserControl 覆寫 Dispose 以清除元件清單。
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

    '注意:  以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請不要使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TecScannerContainer))
        Me.AxOPOSSCAN1 = New AxOPOSSCANLib.AxOPOSSCAN()
        CType(Me.AxOPOSSCAN1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AxOPOSSCAN1
        '
        Me.AxOPOSSCAN1.Enabled = True
        Me.AxOPOSSCAN1.Location = New System.Drawing.Point(0, 0)
        Me.AxOPOSSCAN1.Name = "AxOPOSSCAN1"
        Me.AxOPOSSCAN1.OcxState = CType(resources.GetObject("AxOPOSSCAN1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxOPOSSCAN1.Size = New System.Drawing.Size(28, 28)
        Me.AxOPOSSCAN1.TabIndex = 0
        '
        'TecScannerContainer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.AxOPOSSCAN1)
        Me.Name = "TecScannerContainer"
        CType(Me.AxOPOSSCAN1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents AxOPOSSCAN1 As AxOPOSSCANLib.AxOPOSSCAN
End Class
