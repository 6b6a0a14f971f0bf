<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Mymain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.SVN = New System.Windows.Forms.TabPage()
        Me.Backup = New System.Windows.Forms.TabPage()
        Me.DBPath = New System.Windows.Forms.TextBox()
        Me.SvnProject = New System.Windows.Forms.TextBox()
        Me.TagPath = New System.Windows.Forms.TextBox()
        Me.Svnuser = New System.Windows.Forms.TextBox()
        Me.Svnpassword = New System.Windows.Forms.TextBox()
        Me.LabelDBPath = New System.Windows.Forms.Label()
        Me.LabelSvnProject = New System.Windows.Forms.Label()
        Me.LabelTagPath = New System.Windows.Forms.Label()
        Me.LabelSvnuser = New System.Windows.Forms.Label()
        Me.LabelSvnpassword = New System.Windows.Forms.Label()
        Me.LabelTFSProject = New System.Windows.Forms.Label()
        Me.SvnTrusted = New System.Windows.Forms.CheckBox()
        Me.Svnold = New System.Windows.Forms.CheckBox()
        Me.workitems = New System.Windows.Forms.CheckBox()
        Me.TFSProject = New System.Windows.Forms.TextBox()
        Me.OldRev = New System.Windows.Forms.CheckBox()
        Me.Originaldate = New System.Windows.Forms.CheckBox()
        Me.ShortPath = New System.Windows.Forms.CheckBox()
        Me.ANALYZEBUTTON = New System.Windows.Forms.Button()
        Me.SVN2TFSButton = New System.Windows.Forms.Button()
        Me.CHECKBUTTON = New System.Windows.Forms.Button()
        Me.UNDO_Button = New System.Windows.Forms.Button()
        Me.CancelBUTTON = New System.Windows.Forms.Button()
        Me.Fuser = New System.Windows.Forms.DataGridView()
        Me.RichTextBox1 = New System.Windows.Forms.RichTextBox()
        Me.RichTextBox2 = New System.Windows.Forms.RichTextBox()
        Me.Loldproject = New System.Windows.Forms.Label()
        Me.Cbar = New System.Windows.Forms.Label()
        Me.Pbar1 = New System.Windows.Forms.ProgressBar()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.NumericUpDown1 = New System.Windows.Forms.NumericUpDown()
        Me.LabelBuddy = New System.Windows.Forms.Label()
        Me.LogoPictureBox = New System.Windows.Forms.PictureBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.TabControl1.SuspendLayout()
        Me.SVN.SuspendLayout()
        Me.Backup.SuspendLayout()
        CType(Me.Fuser, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LogoPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.SVN)
        Me.TabControl1.Controls.Add(Me.Backup)
        Me.TabControl1.Location = New System.Drawing.Point(8, 8)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.Size = New System.Drawing.Size(560, 150)
        '
        'SVN
        '
        Me.SVN.Controls.Add(Me.DBPath)
        Me.SVN.Controls.Add(Me.SvnProject)
        Me.SVN.Controls.Add(Me.TagPath)
        Me.SVN.Controls.Add(Me.Svnuser)
        Me.SVN.Controls.Add(Me.Svnpassword)
        Me.SVN.Controls.Add(Me.SvnTrusted)
        Me.SVN.Controls.Add(Me.Svnold)
        Me.SVN.Controls.Add(Me.LabelDBPath)
        Me.SVN.Controls.Add(Me.LabelSvnProject)
        Me.SVN.Controls.Add(Me.LabelTagPath)
        Me.SVN.Controls.Add(Me.LabelSvnuser)
        Me.SVN.Controls.Add(Me.LabelSvnpassword)
        Me.SVN.Location = New System.Drawing.Point(4, 22)
        Me.SVN.Name = "SVN"
        Me.SVN.Size = New System.Drawing.Size(552, 124)
        Me.SVN.Text = "SVN"
        '
        'Backup
        '
        Me.Backup.Controls.Add(Me.workitems)
        Me.Backup.Location = New System.Drawing.Point(4, 22)
        Me.Backup.Name = "Backup"
        Me.Backup.Size = New System.Drawing.Size(552, 124)
        Me.Backup.Text = "Backup"
        '
        'DBPath
        '
        Me.DBPath.Location = New System.Drawing.Point(8, 16)
        Me.DBPath.Name = "DBPath"
        Me.DBPath.Size = New System.Drawing.Size(260, 20)
        Me.ToolTip1.SetToolTip(Me.DBPath, "SVN repository (path or file:// URL)")
        '
        'SvnProject
        '
        Me.SvnProject.Location = New System.Drawing.Point(280, 16)
        Me.SvnProject.Name = "SvnProject"
        Me.SvnProject.Size = New System.Drawing.Size(260, 20)
        Me.ToolTip1.SetToolTip(Me.SvnProject, "SVN project folder")
        '
        'TagPath
        '
        Me.TagPath.Location = New System.Drawing.Point(8, 56)
        Me.TagPath.Name = "TagPath"
        Me.TagPath.Size = New System.Drawing.Size(260, 20)
        Me.ToolTip1.SetToolTip(Me.TagPath, "Tag folder below the SVN project")
        '
        'Svnuser
        '
        Me.Svnuser.Location = New System.Drawing.Point(8, 96)
        Me.Svnuser.Name = "Svnuser"
        Me.Svnuser.Size = New System.Drawing.Size(125, 20)
        Me.ToolTip1.SetToolTip(Me.Svnuser, "SVN user")
        '
        'Svnpassword
        '
        Me.Svnpassword.Location = New System.Drawing.Point(143, 96)
        Me.Svnpassword.Name = "Svnpassword"
        Me.Svnpassword.Size = New System.Drawing.Size(125, 20)
        Me.Svnpassword.UseSystemPasswordChar = True
        Me.ToolTip1.SetToolTip(Me.Svnpassword, "SVN password")
        '
        'SvnTrusted
        '
        Me.SvnTrusted.Location = New System.Drawing.Point(280, 96)
        Me.SvnTrusted.Name = "SvnTrusted"
        Me.SvnTrusted.Size = New System.Drawing.Size(120, 20)
        Me.SvnTrusted.Text = "Svn Trusted"
        '
        'Svnold
        '
        Me.Svnold.Location = New System.Drawing.Point(280, 56)
        Me.Svnold.Name = "Svnold"
        Me.Svnold.Size = New System.Drawing.Size(120, 20)
        Me.Svnold.Text = "Svnold"
        '
        'workitems
        '
        Me.workitems.Location = New System.Drawing.Point(8, 10)
        Me.workitems.Name = "workitems"
        Me.workitems.Size = New System.Drawing.Size(120, 20)
        Me.workitems.Text = "workitems"
        '
        'TFSProject
        '
        Me.TFSProject.Location = New System.Drawing.Point(80, 166)
        Me.TFSProject.Name = "TFSProject"
        Me.TFSProject.Size = New System.Drawing.Size(188, 20)
        Me.ToolTip1.SetToolTip(Me.TFSProject, "TFS team project")
        '
        'LabelDBPath
        '
        Me.LabelDBPath.Location = New System.Drawing.Point(8, 2)
        Me.LabelDBPath.Name = "LabelDBPath"
        Me.LabelDBPath.Size = New System.Drawing.Size(260, 14)
        Me.LabelDBPath.Text = "SVN repository"
        '
        'LabelSvnProject
        '
        Me.LabelSvnProject.Location = New System.Drawing.Point(280, 2)
        Me.LabelSvnProject.Name = "LabelSvnProject"
        Me.LabelSvnProject.Size = New System.Drawing.Size(260, 14)
        Me.LabelSvnProject.Text = "SVN project"
        '
        'LabelTagPath
        '
        Me.LabelTagPath.Location = New System.Drawing.Point(8, 42)
        Me.LabelTagPath.Name = "LabelTagPath"
        Me.LabelTagPath.Size = New System.Drawing.Size(260, 14)
        Me.LabelTagPath.Text = "Tag path"
        '
        'LabelSvnuser
        '
        Me.LabelSvnuser.Location = New System.Drawing.Point(8, 82)
        Me.LabelSvnuser.Name = "LabelSvnuser"
        Me.LabelSvnuser.Size = New System.Drawing.Size(125, 14)
        Me.LabelSvnuser.Text = "SVN user"
        '
        'LabelSvnpassword
        '
        Me.LabelSvnpassword.Location = New System.Drawing.Point(143, 82)
        Me.LabelSvnpassword.Name = "LabelSvnpassword"
        Me.LabelSvnpassword.Size = New System.Drawing.Size(125, 14)
        Me.LabelSvnpassword.Text = "SVN password"
        '
        'LabelTFSProject
        '
        Me.LabelTFSProject.Location = New System.Drawing.Point(8, 169)
        Me.LabelTFSProject.Name = "LabelTFSProject"
        Me.LabelTFSProject.Size = New System.Drawing.Size(70, 14)
        Me.LabelTFSProject.Text = "TFS project"
        '
        'OldRev
        '
        Me.OldRev.Location = New System.Drawing.Point(280, 166)
        Me.OldRev.Name = "OldRev"
        Me.OldRev.Size = New System.Drawing.Size(90, 20)
        Me.OldRev.Text = "OldRev"
        '
        'Originaldate
        '
        Me.Originaldate.Location = New System.Drawing.Point(375, 166)
        Me.Originaldate.Name = "Originaldate"
        Me.Originaldate.Size = New System.Drawing.Size(100, 20)
        Me.Originaldate.Text = "Originaldate"
        '
        'ShortPath
        '
        Me.ShortPath.Location = New System.Drawing.Point(480, 166)
        Me.ShortPath.Name = "ShortPath"
        Me.ShortPath.Size = New System.Drawing.Size(90, 20)
        Me.ShortPath.Text = "ShortPath"
        '
        'ANALYZEBUTTON
        '
        Me.ANALYZEBUTTON.Location = New System.Drawing.Point(8, 194)
        Me.ANALYZEBUTTON.Name = "ANALYZEBUTTON"
        Me.ANALYZEBUTTON.Size = New System.Drawing.Size(100, 26)
        Me.ANALYZEBUTTON.Text = "Analyze"
        '
        'SVN2TFSButton
        '
        Me.SVN2TFSButton.Location = New System.Drawing.Point(116, 194)
        Me.SVN2TFSButton.Name = "SVN2TFSButton"
        Me.SVN2TFSButton.Size = New System.Drawing.Size(100, 26)
        Me.SVN2TFSButton.Text = "SVN2TFS"
        '
        'CHECKBUTTON
        '
        Me.CHECKBUTTON.Location = New System.Drawing.Point(224, 194)
        Me.CHECKBUTTON.Name = "CHECKBUTTON"
        Me.CHECKBUTTON.Size = New System.Drawing.Size(100, 26)
        Me.CHECKBUTTON.Text = "Check"
        '
        'UNDO_Button
        '
        Me.UNDO_Button.Location = New System.Drawing.Point(332, 194)
        Me.UNDO_Button.Name = "UNDO_Button"
        Me.UNDO_Button.Size = New System.Drawing.Size(100, 26)
        Me.UNDO_Button.Text = "Undo"
        '
        'CancelBUTTON
        '
        Me.CancelBUTTON.Location = New System.Drawing.Point(440, 194)
        Me.CancelBUTTON.Name = "CancelBUTTON"
        Me.CancelBUTTON.Size = New System.Drawing.Size(100, 26)
        Me.CancelBUTTON.Text = "Cancel"
        Me.CancelBUTTON.Enabled = False
        '
        'Fuser
        '
        Me.Fuser.Location = New System.Drawing.Point(8, 228)
        Me.Fuser.Name = "Fuser"
        Me.Fuser.AllowUserToAddRows = False
        Me.Fuser.Size = New System.Drawing.Size(560, 110)
        '
        'RichTextBox1
        '
        Me.RichTextBox1.Location = New System.Drawing.Point(8, 346)
        Me.RichTextBox1.Name = "RichTextBox1"
        Me.RichTextBox1.Size = New System.Drawing.Size(278, 150)
        '
        'RichTextBox2
        '
        Me.RichTextBox2.Location = New System.Drawing.Point(290, 346)
        Me.RichTextBox2.Name = "RichTextBox2"
        Me.RichTextBox2.Size = New System.Drawing.Size(278, 150)
        '
        'Loldproject
        '
        Me.Loldproject.Location = New System.Drawing.Point(8, 502)
        Me.Loldproject.Name = "Loldproject"
        Me.Loldproject.Size = New System.Drawing.Size(270, 16)
        Me.Loldproject.Visible = False
        '
        'Cbar
        '
        Me.Cbar.Location = New System.Drawing.Point(290, 502)
        Me.Cbar.Name = "Cbar"
        Me.Cbar.Size = New System.Drawing.Size(278, 16)
        '
        'Pbar1
        '
        Me.Pbar1.Location = New System.Drawing.Point(8, 522)
        Me.Pbar1.Name = "Pbar1"
        Me.Pbar1.Size = New System.Drawing.Size(560, 14)
        Me.Pbar1.Visible = False
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(8, 540)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(400, 14)
        Me.ProgressBar1.Visible = False
        '
        'NumericUpDown1
        '
        Me.NumericUpDown1.Location = New System.Drawing.Point(416, 540)
        Me.NumericUpDown1.Name = "NumericUpDown1"
        Me.NumericUpDown1.Size = New System.Drawing.Size(60, 20)
        '
        'LabelBuddy
        '
        Me.LabelBuddy.Location = New System.Drawing.Point(484, 540)
        Me.LabelBuddy.Name = "LabelBuddy"
        Me.LabelBuddy.Size = New System.Drawing.Size(84, 16)
        '
        'LogoPictureBox
        '
        Me.LogoPictureBox.Location = New System.Drawing.Point(540, 166)
        Me.LogoPictureBox.Name = "LogoPictureBox"
        Me.LogoPictureBox.Size = New System.Drawing.Size(28, 20)
        '
        'Mymain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(576, 564)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.TFSProject)
        Me.Controls.Add(Me.LabelTFSProject)
        Me.Controls.Add(Me.OldRev)
        Me.Controls.Add(Me.Originaldate)
        Me.Controls.Add(Me.ShortPath)
        Me.Controls.Add(Me.ANALYZEBUTTON)
        Me.Controls.Add(Me.SVN2TFSButton)
        Me.Controls.Add(Me.CHECKBUTTON)
        Me.Controls.Add(Me.UNDO_Button)
        Me.Controls.Add(Me.CancelBUTTON)
        Me.Controls.Add(Me.Fuser)
        Me.Controls.Add(Me.RichTextBox1)
        Me.Controls.Add(Me.RichTextBox2)
        Me.Controls.Add(Me.Loldproject)
        Me.Controls.Add(Me.Cbar)
        Me.Controls.Add(Me.Pbar1)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.NumericUpDown1)
        Me.Controls.Add(Me.LabelBuddy)
        Me.Controls.Add(Me.LogoPictureBox)
        Me.Name = "Mymain"
        Me.Text = "Migration Tool"
        Me.TabControl1.ResumeLayout(False)
        Me.SVN.ResumeLayout(False)
        Me.SVN.PerformLayout()
        Me.Backup.ResumeLayout(False)
        Me.Backup.PerformLayout()
        CType(Me.Fuser, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LogoPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents SVN As System.Windows.Forms.TabPage
    Friend WithEvents Backup As System.Windows.Forms.TabPage
    Friend WithEvents DBPath As System.Windows.Forms.TextBox
    Friend WithEvents SvnProject As System.Windows.Forms.TextBox
    Friend WithEvents TagPath As System.Windows.Forms.TextBox
    Friend WithEvents Svnuser As System.Windows.Forms.TextBox
    Friend WithEvents Svnpassword As System.Windows.Forms.TextBox
    Friend WithEvents LabelDBPath As System.Windows.Forms.Label
    Friend WithEvents LabelSvnProject As System.Windows.Forms.Label
    Friend WithEvents LabelTagPath As System.Windows.Forms.Label
    Friend WithEvents LabelSvnuser As System.Windows.Forms.Label
    Friend WithEvents LabelSvnpassword As System.Windows.Forms.Label
    Friend WithEvents LabelTFSProject As System.Windows.Forms.Label
    Friend WithEvents SvnTrusted As System.Windows.Forms.CheckBox
    Friend WithEvents Svnold As System.Windows.Forms.CheckBox
    Friend WithEvents workitems As System.Windows.Forms.CheckBox
    Friend WithEvents TFSProject As System.Windows.Forms.TextBox
    Friend WithEvents OldRev As System.Windows.Forms.CheckBox
    Friend WithEvents Originaldate As System.Windows.Forms.CheckBox
    Friend WithEvents ShortPath As System.Windows.Forms.CheckBox
    Friend WithEvents ANALYZEBUTTON As System.Windows.Forms.Button
    Friend WithEvents SVN2TFSButton As System.Windows.Forms.Button
    Friend WithEvents CHECKBUTTON As System.Windows.Forms.Button
    Friend WithEvents UNDO_Button As System.Windows.Forms.Button
    Friend WithEvents Shadows CancelBUTTON As System.Windows.Forms.Button
    Friend WithEvents Fuser As System.Windows.Forms.DataGridView
    Friend WithEvents RichTextBox1 As System.Windows.Forms.RichTextBox
    Friend WithEvents RichTextBox2 As System.Windows.Forms.RichTextBox
    Friend WithEvents Loldproject As System.Windows.Forms.Label
    Friend WithEvents Cbar As System.Windows.Forms.Label
    Friend WithEvents Pbar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents NumericUpDown1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelBuddy As System.Windows.Forms.Label
    Friend WithEvents LogoPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
End Class
