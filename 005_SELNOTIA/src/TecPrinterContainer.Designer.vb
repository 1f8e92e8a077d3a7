<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TecPrinterContainer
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TecPrinterContainer))
        Me.AxOPOSPrinter1 = New AxOPOSPRINTERLib.AxOPOSPrinter()
        CType(Me.AxOPOSPrinter1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AxOPOSPrinter1
        '
        Me.AxOPOSPrinter1.Enabled = True
        Me.AxOPOSPrinter1.Location = New System.Drawing.Point(0, 0)
        Me.AxOPOSPrinter1.Name = "AxOPOSPrinter1"
        Me.AxOPOSPrinter1.OcxState = CType(resources.GetObject("AxOPOSPrinter1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxOPOSPrinter1.Size = New System.Drawing.Size(28, 28)
        Me.AxOPOSPrinter1.TabIndex = 0
        '
        'TecPrinterContainer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.AxOPOSPrinter1)
        Me.Name = "TecPrinterContainer"
        CType(Me.AxOPOSPrinter1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents AxOPOSPrinter1 As AxOPOSPRINTERLib.AxOPOSPrinter
End Class
