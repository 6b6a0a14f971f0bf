<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SQLconnect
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
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.DBServer = New System.Windows.Forms.TextBox()
        Me.lblDBserver = New System.Windows.Forms.Label()
        Me.grpConDetails = New System.Windows.Forms.GroupBox()
        Me.OptUser = New System.Windows.Forms.RadioButton()
        Me.optTrusted = New System.Windows.Forms.RadioButton()
        Me.ConnectionType = New System.Windows.Forms.Label()
        Me.LoginBox = New System.Windows.Forms.GroupBox()
        Me.PasswordTextBox = New System.Windows.Forms.TextBox()
        Me.UsernameTextBox = New System.Windows.Forms.TextBox()
        Me.PasswordLabel = New System.Windows.Forms.Label()
        Me.UsernameLabel = New System.Windows.Forms.Label()
        Me.SQLConStr = New System.Windows.Forms.TextBox()
        Me.grpConDetails.SuspendLayout()
        Me.LoginBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(271, 131)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 19
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(271, 102)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 18
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'DBServer
        '
        Me.DBServer.Location = New System.Drawing.Point(1, 25)
        Me.DBServer.Name = "DBServer"
        Me.DBServer.Size = New System.Drawing.Size(349, 20)
        Me.DBServer.TabIndex = 16
        '
        'lblDBserver
        '
        Me.lblDBserver.AutoSize = True
        Me.lblDBserver.Location = New System.Drawing.Point(-2, 9)
        Me.lblDBserver.Name = "lblDBserver"
        Me.lblDBserver.Size = New System.Drawing.Size(94, 13)
        Me.lblDBserver.TabIndex = 15
        Me.lblDBserver.Text = "SQL Server name:"
        '
        'grpConDetails
        '
        Me.grpConDetails.BackColor = System.Drawing.SystemColors.Control
        Me.grpConDetails.Controls.Add(Me.OptUser)
        Me.grpConDetails.Controls.Add(Me.optTrusted)
        Me.grpConDetails.Controls.Add(Me.ConnectionType)
        Me.grpConDetails.Location = New System.Drawing.Point(1, 51)
        Me.grpConDetails.Name = "grpConDetails"
        Me.grpConDetails.Size = New System.Drawing.Size(347, 45)
        Me.grpConDetails.TabIndex = 17
        Me.grpConDetails.TabStop = False
        Me.grpConDetails.Text = "Connection Details"
        '
        'OptUser
        '
        Me.OptUser.AutoSize = True
        Me.OptUser.Location = New System.Drawing.Point(159, 19)
        Me.OptUser.Name = "OptUser"
        Me.OptUser.Size = New System.Drawing.Size(73, 17)
        Me.OptUser.TabIndex = 0
        Me.OptUser.Text = "UserLogin"
        Me.OptUser.UseVisualStyleBackColor = True
        '
        'optTrusted
        '
        Me.optTrusted.AutoSize = True
        Me.optTrusted.Checked = True
        Me.optTrusted.Location = New System.Drawing.Point(99, 19)
        Me.optTrusted.Name = "optTrusted"
        Me.optTrusted.Size = New System.Drawing.Size(61, 17)
        Me.optTrusted.TabIndex = 4
        Me.optTrusted.TabStop = True
        Me.optTrusted.Text = "Trusted"
        Me.optTrusted.UseVisualStyleBackColor = True
        '
        'ConnectionType
        '
        Me.ConnectionType.AutoSize = True
        Me.ConnectionType.Location = New System.Drawing.Point(7, 21)
        Me.ConnectionType.Name = "ConnectionType"
        Me.ConnectionType.Size = New System.Drawing.Size(37, 13)
        Me.ConnectionType.TabIndex = 3
        Me.ConnectionType.Text = "Type :"
        '
        'LoginBox
        '
        Me.LoginBox.Controls.Add(Me.PasswordTextBox)
        Me.LoginBox.Controls.Add(Me.UsernameTextBox)
        Me.LoginBox.Controls.Add(Me.PasswordLabel)
        Me.LoginBox.Controls.Add(Me.UsernameLabel)
        Me.LoginBox.Location = New System.Drawing.Point(1, 102)
        Me.LoginBox.Name = "LoginBox"
        Me.LoginBox.Size = New System.Drawing.Size(243, 61)
        Me.LoginBox.TabIndex = 20
        Me.LoginBox.TabStop = False
        Me.LoginBox.Text = "Login"
        Me.LoginBox.Visible = False
        '
        'PasswordTextBox
        '
        Me.PasswordTextBox.Location = New System.Drawing.Point(89, 36)
        Me.PasswordTextBox.Name = "PasswordTextBox"
        Me.PasswordTextBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.PasswordTextBox.Size = New System.Drawing.Size(148, 20)
        Me.PasswordTextBox.TabIndex = 31
        '
        'UsernameTextBox
        '
        Me.UsernameTextBox.Location = New System.Drawing.Point(89, 13)
        Me.UsernameTextBox.Name = "UsernameTextBox"
        Me.UsernameTextBox.Size = New System.Drawing.Size(148, 20)
        Me.UsernameTextBox.TabIndex = 29
        '
        'PasswordLabel
        '
        Me.PasswordLabel.Location = New System.Drawing.Point(12, 34)
        Me.PasswordLabel.Name = "PasswordLabel"
        Me.PasswordLabel.Size = New System.Drawing.Size(79, 23)
        Me.PasswordLabel.TabIndex = 30
        Me.PasswordLabel.Text = "&Password"
        Me.PasswordLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'UsernameLabel
        '
        Me.UsernameLabel.Location = New System.Drawing.Point(12, 11)
        Me.UsernameLabel.Name = "UsernameLabel"
        Me.UsernameLabel.Size = New System.Drawing.Size(79, 23)
        Me.UsernameLabel.TabIndex = 28
        Me.UsernameLabel.Text = "&User name"
        Me.UsernameLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SQLConStr
        '
        Me.SQLConStr.Enabled = False
        Me.SQLConStr.Location = New System.Drawing.Point(1, 164)
        Me.SQLConStr.Name = "SQLConStr"
        Me.SQLConStr.Size = New System.Drawing.Size(354, 20)
        Me.SQLConStr.TabIndex = 21
        '
        'SQLconnect
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(358, 185)
        Me.Controls.Add(Me.SQLConStr)
        Me.Controls.Add(Me.LoginBox)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.DBServer)
        Me.Controls.Add(Me.lblDBserver)
        Me.Controls.Add(Me.grpConDetails)
        Me.Name = "SQLconnect"
        Me.Text = "SQL Server Connection"
        Me.grpConDetails.ResumeLayout(False)
        Me.grpConDetails.PerformLayout()
        Me.LoginBox.ResumeLayout(False)
        Me.LoginBox.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents DBServer As System.Windows.Forms.TextBox
    Friend WithEvents lblDBserver As System.Windows.Forms.Label
    Friend WithEvents grpConDetails As System.Windows.Forms.GroupBox
    Friend WithEvents OptUser As System.Windows.Forms.RadioButton
    Friend WithEvents optTrusted As System.Windows.Forms.RadioButton
    Friend WithEvents ConnectionType As System.Windows.Forms.Label
    Friend WithEvents LoginBox As System.Windows.Forms.GroupBox
    Friend WithEvents PasswordTextBox As System.Windows.Forms.TextBox
    Friend WithEvents UsernameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents PasswordLabel As System.Windows.Forms.Label
    Friend WithEvents UsernameLabel As System.Windows.Forms.Label
    Friend WithEvents SQLConStr As System.Windows.Forms.TextBox

End Class
