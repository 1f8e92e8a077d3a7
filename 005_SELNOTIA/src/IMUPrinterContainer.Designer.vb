<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class IMUPrinterContainer
    Inherits System.Windows.Forms.UserControl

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(IMUPrinterContainer))
        Me.AxOPOSPOSPrinter1 = New AxOposPOSPrinter_CCO.AxOPOSPOSPrinter()
        CType(Me.AxOPOSPOSPrinter1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AxOPOSPOSPrinter1
        '
        Me.AxOPOSPOSPrinter1.Enabled = True
        Me.AxOPOSPOSPrinter1.Location = New System.Drawing.Point(0, 0)
        Me.AxOPOSPOSPrinter1.Name = "AxOPOSPOSPrinter1"
        Me.AxOPOSPOSPrinter1.OcxState = CType(resources.GetObject("AxOPOSPOSPrinter1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxOPOSPOSPrinter1.Size = New System.Drawing.Size(192, 192)
        Me.AxOPOSPOSPrinter1.TabIndex = 0
        '
        'IMUPrinterContainer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.AxOPOSPOSPrinter1)
        Me.Name = "IMUPrinterContainer"
        CType(Me.AxOPOSPOSPrinter1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents AxOPOSPOSPrinter1 As AxOposPOSPrinter_CCO.AxOPOSPOSPrinter

End Class
