<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class PrinterContainer
    Inherits System.Windows.Forms.UserControl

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.AxOPOSPrinter1 = New AxOPOSPRINTERLib.AxOPOSPrinter()
        CType(Me.AxOPOSPrinter1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AxOPOSPrinter1
        '
        Me.AxOPOSPrinter1.Enabled = True
        Me.AxOPOSPrinter1.Location = New System.Drawing.Point(0, 0)
        Me.AxOPOSPrinter1.Name = "AxOPOSPrinter1"
        Me.AxOPOSPrinter1.Size = New System.Drawing.Size(28, 28)
        Me.AxOPOSPrinter1.TabIndex = 0
        '
        'PrinterContainer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.AxOPOSPrinter1)
        Me.Name = "PrinterContainer"
        CType(Me.AxOPOSPrinter1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents AxOPOSPrinter1 As AxOPOSPRINTERLib.AxOPOSPrinter
End Class
