<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Svnmigration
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
        Me.btnOpenInIE = New System.Windows.Forms.Button
        Me.ToolTabControl = New System.Windows.Forms.TabControl
        Me.pgOutput = New System.Windows.Forms.TabPage
        Me.ToolOutput = New System.Windows.Forms.RichTextBox
        Me.pgReport = New System.Windows.Forms.TabPage
        Me.WebReport = New System.Windows.Forms.WebBrowser
        Me.btnStop = New System.Windows.Forms.Button
        Me.ToolTabControl.SuspendLayout()
        Me.pgOutput.SuspendLayout()
        Me.pgReport.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnOpenInIE
        '
        Me.btnOpenInIE.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOpenInIE.Location = New System.Drawing.Point(28, 415)
        Me.btnOpenInIE.Name = "btnOpenInIE"
        Me.btnOpenInIE.Size = New System.Drawing.Size(113, 26)
        Me.btnOpenInIE.TabIndex = 12
        Me.btnOpenInIE.Text = "Open IE.."
        Me.btnOpenInIE.UseVisualStyleBackColor = True
        Me.btnOpenInIE.Visible = False
        '
        'ToolTabControl
        '
        Me.ToolTabControl.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ToolTabControl.Controls.Add(Me.pgOutput)
        Me.ToolTabControl.Controls.Add(Me.pgReport)
        Me.ToolTabControl.Location = New System.Drawing.Point(28, 27)
        Me.ToolTabControl.Name = "ToolTabControl"
        Me.ToolTabControl.SelectedIndex = 0
        Me.ToolTabControl.Size = New System.Drawing.Size(427, 382)
        Me.ToolTabControl.SizeMode = System.Windows.Forms.TabSizeMode.Fixed
        Me.ToolTabControl.TabIndex = 10
        '
        'pgOutput
        '
        Me.pgOutput.Controls.Add(Me.ToolOutput)
        Me.pgOutput.Location = New System.Drawing.Point(4, 22)
        Me.pgOutput.Name = "pgOutput"
        Me.pgOutput.Padding = New System.Windows.Forms.Padding(3)
        Me.pgOutput.Size = New System.Drawing.Size(419, 356)
        Me.pgOutput.TabIndex = 0
        Me.pgOutput.Text = "Output"
        Me.pgOutput.UseVisualStyleBackColor = True
        '
        'ToolOutput
        '
        Me.ToolOutput.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.ToolOutput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ToolOutput.Location = New System.Drawing.Point(3, 3)
        Me.ToolOutput.Name = "ToolOutput"
        Me.ToolOutput.Size = New System.Drawing.Size(413, 350)
        Me.ToolOutput.TabIndex = 0
        Me.ToolOutput.Text = ""
        '
        'pgReport
        '
        Me.pgReport.Controls.Add(Me.WebReport)
        Me.pgReport.Location = New System.Drawing.Point(4, 22)
        Me.pgReport.Name = "pgReport"
        Me.pgReport.Padding = New System.Windows.Forms.Padding(3)
        Me.pgReport.Size = New System.Drawing.Size(419, 356)
        Me.pgReport.TabIndex = 1
        Me.pgReport.Text = "Report"
        Me.pgReport.UseVisualStyleBackColor = True
        '
        'WebReport
        '
        Me.WebReport.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WebReport.Location = New System.Drawing.Point(3, 3)
        Me.WebReport.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebReport.Name = "WebReport"
        Me.WebReport.Size = New System.Drawing.Size(413, 350)
        Me.WebReport.TabIndex = 0
        '
        'btnStop
        '
        Me.btnStop.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnStop.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnStop.Location = New System.Drawing.Point(380, 415)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(75, 25)
        Me.btnStop.TabIndex = 11
        Me.btnStop.Text = "Terminate"
        Me.btnStop.UseVisualStyleBackColor = True
        '
        'Svnmigration
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(482, 468)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnOpenInIE)
        Me.Controls.Add(Me.ToolTabControl)
        Me.Controls.Add(Me.btnStop)
        Me.Name = "Svnmigration"
        Me.Text = "Svnmigration"
        Me.ToolTabControl.ResumeLayout(False)
        Me.pgOutput.ResumeLayout(False)
        Me.pgReport.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents btnOpenInIE As System.Windows.Forms.Button
    Private WithEvents ToolTabControl As System.Windows.Forms.TabControl
    Private WithEvents pgOutput As System.Windows.Forms.TabPage
    Private WithEvents ToolOutput As System.Windows.Forms.RichTextBox
    Private WithEvents pgReport As System.Windows.Forms.TabPage
    Private WithEvents WebReport As System.Windows.Forms.WebBrowser
    Friend WithEvents btnStop As System.Windows.Forms.Button
End Class
