<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class J_MupsContainer
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(J_MupsContainer))
        Me.AxEVRW1 = New AxJMUPS_EMV_EVRWCOLib.AxEVRW()
        CType(Me.AxEVRW1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AxEVRW1
        '
        Me.AxEVRW1.Enabled = True
        Me.AxEVRW1.Location = New System.Drawing.Point(0, 0)
        Me.AxEVRW1.Name = "AxEVRW1"
        Me.AxEVRW1.OcxState = CType(resources.GetObject("AxEVRW1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxEVRW1.Size = New System.Drawing.Size(28, 28)
        Me.AxEVRW1.TabIndex = 0
        '
        'J_MupsContainer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.AxEVRW1)
        Me.Name = "J_MupsContainer"
        CType(Me.AxEVRW1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents AxEVRW1 As AxJMUPS_EMV_EVRWCOLib.AxEVRW
End Class
