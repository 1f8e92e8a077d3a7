<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class NecICReaderContainer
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

    Friend WithEvents AxTyRwMifOcx1 As AxTYRWMIFOCXLib.AxTyRwMifOcx

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディター を使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(NecICReaderContainer))
        Me.AxTyRwMifOcx1 = New AxTYRWMIFOCXLib.AxTyRwMifOcx()
        CType(Me.AxTyRwMifOcx1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AxTyRwMifOcx1
        '
        Me.AxTyRwMifOcx1.Enabled = True
        Me.AxTyRwMifOcx1.Location = New System.Drawing.Point(0, 0)
        Me.AxTyRwMifOcx1.Name = "AxTyRwMifOcx1"
        Me.AxTyRwMifOcx1.OcxState = CType(resources.GetObject("AxTyRwMifOcx1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxTyRwMifOcx1.Size = New System.Drawing.Size(75, 23)
        Me.AxTyRwMifOcx1.TabIndex = 0
        '
        'NecICReaderContainer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.AxTyRwMifOcx1)
        Me.Name = "NecICReaderContainer"
        CType(Me.AxTyRwMifOcx1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
