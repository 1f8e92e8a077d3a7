Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.NotifyIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.TrayMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.PMHostToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator
        Me.ExitMenu = New System.Windows.Forms.ToolStripMenuItem
        Me.CancelMenu = New System.Windows.Forms.ToolStripMenuItem
        Me.VersionInfoMenu = New System.Windows.Forms.ToolStripMenuItem
        Me.TrayMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'NotifyIcon
        '
        Me.NotifyIcon.Icon = CType(resources.GetObject("NotifyIcon.Icon"), System.Drawing.Icon)
        Me.NotifyIcon.Text = "PMHost"
        Me.NotifyIcon.Visible = True
        '
        'TrayMenu
        '
        Me.TrayMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.PMHostToolStripMenuItem, Me.ToolStripMenuItem1, Me.ExitMenu, Me.CancelMenu, Me.VersionInfoMenu})
        Me.TrayMenu.Name = "TrayMenu"
        Me.TrayMenu.Size = New System.Drawing.Size(181, 120)
        '
        'PMHostToolStripMenuItem
        '
        Me.PMHostToolStripMenuItem.Enabled = False
        Me.PMHostToolStripMenuItem.Name = "PMHostToolStripMenuItem"
        Me.PMHostToolStripMenuItem.Size = New System.Drawing.Size(180, 22)
        Me.PMHostToolStripMenuItem.Text = "PMHost"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(177, 6)
        '
        'ExitMenu
        '
        Me.ExitMenu.Name = "ExitMenu"
        Me.ExitMenu.Size = New System.Drawing.Size(180, 22)
        Me.ExitMenu.Text = "終了"
        '
        'CancelMenu
        '
        Me.CancelMenu.Name = "CancelMenu"
        Me.CancelMenu.Size = New System.Drawing.Size(180, 22)
        Me.CancelMenu.Text = "キャンセル"
        '
        'VersionInfoMenu
        '
        Me.VersionInfoMenu.Name = "VersionInfo"
        Me.VersionInfoMenu.Size = New System.Drawing.Size(180, 22)
        Me.VersionInfoMenu.Text = "バージョン情報"
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(10, 10)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "MainForm"
        Me.Text = "PMHost"
        Me.TrayMenu.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents NotifyIcon As System.Windows.Forms.NotifyIcon
    Friend WithEvents TrayMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents PMHostToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ExitMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CancelMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents VersionInfoMenu As System.Windows.Forms.ToolStripMenuItem

End Class
