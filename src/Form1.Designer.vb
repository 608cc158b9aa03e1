<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Btn_Install = New System.Windows.Forms.Button()
        Me.Btn_Uninstall = New System.Windows.Forms.Button()
        Me.PB_Installer = New BrickTrac_Installer.ProgressBarSample.TextProgressBar()
        Me.Txt_VersionHistory = New System.Windows.Forms.RichTextBox()
        Me.Btn_Configure = New System.Windows.Forms.Button()
        Me.lbl_Ver = New System.Windows.Forms.Label()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.BrickTracLogo
        Me.PictureBox1.Location = New System.Drawing.Point(36, 32)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(126, 126)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Calibri", 26.0!, System.Drawing.FontStyle.Bold)
        Me.Label1.Location = New System.Drawing.Point(214, 32)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(529, 42)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Welcome to the BrickTrac Installer!"
        '
        'Btn_Install
        '
        Me.Btn_Install.Font = New System.Drawing.Font("Calibri", 16.0!)
        Me.Btn_Install.Location = New System.Drawing.Point(221, 141)
        Me.Btn_Install.Name = "Btn_Install"
        Me.Btn_Install.Size = New System.Drawing.Size(161, 75)
        Me.Btn_Install.TabIndex = 2
        Me.Btn_Install.Text = "Install / Update BrickTrac"
        Me.Btn_Install.UseVisualStyleBackColor = True
        '
        'Btn_Uninstall
        '
        Me.Btn_Uninstall.Font = New System.Drawing.Font("Calibri", 13.5!)
        Me.Btn_Uninstall.ForeColor = System.Drawing.Color.Red
        Me.Btn_Uninstall.Location = New System.Drawing.Point(221, 222)
        Me.Btn_Uninstall.Name = "Btn_Uninstall"
        Me.Btn_Uninstall.Size = New System.Drawing.Size(161, 53)
        Me.Btn_Uninstall.TabIndex = 3
        Me.Btn_Uninstall.Text = "Uninstall BrickTrac"
        Me.Btn_Uninstall.UseVisualStyleBackColor = True
        '
        'PB_Installer
        '
        Me.PB_Installer.CustomText = ""
        Me.PB_Installer.Location = New System.Drawing.Point(61, 381)
        Me.PB_Installer.Maximum = 60
        Me.PB_Installer.Name = "PB_Installer"
        Me.PB_Installer.ProgressColor = System.Drawing.Color.LightGreen
        Me.PB_Installer.Size = New System.Drawing.Size(675, 23)
        Me.PB_Installer.TabIndex = 4
        Me.PB_Installer.TextColor = System.Drawing.Color.Black
        Me.PB_Installer.TextFont = New System.Drawing.Font("Times New Roman", 11.0!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle))
        Me.PB_Installer.Visible = False
        Me.PB_Installer.VisualMode = BrickTrac_Installer.ProgressBarSample.ProgressBarDisplayMode.CustomText
        '
        'Txt_VersionHistory
        '
        Me.Txt_VersionHistory.Location = New System.Drawing.Point(388, 137)
        Me.Txt_VersionHistory.Name = "Txt_VersionHistory"
        Me.Txt_VersionHistory.ReadOnly = True
        Me.Txt_VersionHistory.Size = New System.Drawing.Size(348, 206)
        Me.Txt_VersionHistory.TabIndex = 7
        Me.Txt_VersionHistory.Text = ""
        '
        'Btn_Configure
        '
        Me.Btn_Configure.Font = New System.Drawing.Font("Calibri", 13.5!)
        Me.Btn_Configure.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.Btn_Configure.Location = New System.Drawing.Point(221, 281)
        Me.Btn_Configure.Name = "Btn_Configure"
        Me.Btn_Configure.Size = New System.Drawing.Size(161, 53)
        Me.Btn_Configure.TabIndex = 9
        Me.Btn_Configure.Text = "Configure BrickTrac"
        Me.Btn_Configure.UseVisualStyleBackColor = True
        '
        'lbl_Ver
        '
        Me.lbl_Ver.Location = New System.Drawing.Point(621, 423)
        Me.lbl_Ver.Name = "lbl_Ver"
        Me.lbl_Ver.Size = New System.Drawing.Size(167, 18)
        Me.lbl_Ver.TabIndex = 10
        Me.lbl_Ver.Text = "v"
        Me.lbl_Ver.TextAlign = System.Drawing.ContentAlignment.BottomRight
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.lbl_Ver)
        Me.Controls.Add(Me.Btn_Configure)
        Me.Controls.Add(Me.Txt_VersionHistory)
        Me.Controls.Add(Me.PB_Installer)
        Me.Controls.Add(Me.Btn_Uninstall)
        Me.Controls.Add(Me.Btn_Install)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.Text = "BrickTrac Installer"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Btn_Install As Button
    Friend WithEvents Btn_Uninstall As Button
    Friend WithEvents PB_Installer As ProgressBarSample.TextProgressBar
    Friend WithEvents Txt_VersionHistory As RichTextBox
    Friend WithEvents Btn_Configure As Button
    Friend WithEvents lbl_Ver As Label
End Class
