Namespace Ui.Forms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose, pour nettoyer la liste des composants.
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

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.StatusLabel = New System.Windows.Forms.Label()
        Me.ExitLink = New System.Windows.Forms.LinkLabel()
        Me.HideLink = New System.Windows.Forms.LinkLabel()
        Me.LogoBox = New System.Windows.Forms.PictureBox()
        Me.TrayIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.TrayMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ExitMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        CType(Me.LogoBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TrayMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'StatusLabel
        '
        Me.StatusLabel.AutoSize = True
        Me.StatusLabel.Font = New System.Drawing.Font("Segoe UI", 14.0!)
        Me.StatusLabel.ForeColor = System.Drawing.Color.DimGray
        Me.StatusLabel.Location = New System.Drawing.Point(50, 15)
        Me.StatusLabel.Name = "lblStatus"
        Me.StatusLabel.Size = New System.Drawing.Size(212, 25)
        Me.StatusLabel.TabIndex = 1
        Me.StatusLabel.Text = "Starting Bridge..."
        '
        'ExitLink
        '
        Me.ExitLink.ActiveLinkColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(102, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.ExitLink.AutoSize = True
        Me.ExitLink.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ExitLink.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(102, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.ExitLink.LinkColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(102, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.ExitLink.Location = New System.Drawing.Point(329, 51)
        Me.ExitLink.Name = "lblClose"
        Me.ExitLink.Size = New System.Drawing.Size(35, 20)
        Me.ExitLink.TabIndex = 2
        Me.ExitLink.TabStop = True
        Me.ExitLink.Text = "Close"
        Me.ExitLink.VisitedLinkColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(102, Byte), Integer), CType(CType(204, Byte), Integer))
        '
        'HideLink
        '
        Me.HideLink.ActiveLinkColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(102, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.HideLink.AutoSize = True
        Me.HideLink.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.HideLink.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(102, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.HideLink.LinkColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(102, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.HideLink.Location = New System.Drawing.Point(8, 51)
        Me.HideLink.Name = "lblHide"
        Me.HideLink.Size = New System.Drawing.Size(65, 20)
        Me.HideLink.TabIndex = 3
        Me.HideLink.TabStop = True
        Me.HideLink.Text = "Hide tray"
        Me.HideLink.VisitedLinkColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(102, Byte), Integer), CType(CType(204, Byte), Integer))
        '
        'LogoBox
        '
        Me.LogoBox.Image = Global.CalviTor.RealWeather.NetworkBridge.WindowsUi.My.Resources.Resources.MenuBurgerIcon
        Me.LogoBox.Location = New System.Drawing.Point(12, 12)
        Me.LogoBox.Name = "PictureBoxStatus"
        Me.LogoBox.Size = New System.Drawing.Size(32, 32)
        Me.LogoBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.LogoBox.TabIndex = 0
        Me.LogoBox.TabStop = False
        '
        'TrayIcon
        '
        Me.TrayIcon.BalloonTipText = "The Bridge is running. "
        Me.TrayIcon.BalloonTipTitle = "RealWeather Network Bridge"
        Me.TrayIcon.ContextMenuStrip = Me.TrayMenu
        Me.TrayIcon.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.TrayIcon.Text = "RealWeather Network Bridge"
        '
        'TrayMenu
        '
        Me.TrayMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExitMenuItem})
        Me.TrayMenu.Name = "ContextMenuStrip1"
        Me.TrayMenu.Size = New System.Drawing.Size(105, 28)
        '
        'ExitMenuItem
        '
        Me.ExitMenuItem.Font = New System.Drawing.Font("Segoe UI", 11.0!)
        Me.ExitMenuItem.Name = "ShowToolStripMenuItem"
        Me.ExitMenuItem.Size = New System.Drawing.Size(104, 24)
        Me.ExitMenuItem.Text = "Close"
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(376, 82)
        Me.ControlBox = False
        Me.Controls.Add(Me.HideLink)
        Me.Controls.Add(Me.ExitLink)
        Me.Controls.Add(Me.StatusLabel)
        Me.Controls.Add(Me.LogoBox)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Name = "MainForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "[RealWeather] Network Bridge"
        CType(Me.LogoBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TrayMenu.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LogoBox As PictureBox
    Friend WithEvents StatusLabel As Label
    Friend WithEvents ExitLink As LinkLabel
    Friend WithEvents HideLink As LinkLabel
    Friend WithEvents TrayIcon As NotifyIcon
    Friend WithEvents TrayMenu As ContextMenuStrip
    Friend WithEvents ExitMenuItem As ToolStripMenuItem
End Class
End Namespace
