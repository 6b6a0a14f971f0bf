<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TFSConnect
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
        Me.Tfsname = New System.Windows.Forms.TextBox()
        Me.lblTeamFoundationServer = New System.Windows.Forms.Label()
        Me.grpConDetails = New System.Windows.Forms.GroupBox()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.optHTTPS = New System.Windows.Forms.RadioButton()
        Me.optHTTP = New System.Windows.Forms.RadioButton()
        Me.lblProtocol = New System.Windows.Forms.Label()
        Me.lblPortNumber = New System.Windows.Forms.Label()
        Me.grpConDetails.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(278, 148)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 14
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Enabled = False
        Me.btnOK.Location = New System.Drawing.Point(200, 148)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 13
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'Tfsname
        '
        Me.Tfsname.Location = New System.Drawing.Point(4, 25)
        Me.Tfsname.Name = "Tfsname"
        Me.Tfsname.Size = New System.Drawing.Size(349, 20)
        Me.Tfsname.TabIndex = 11
        '
        'lblTeamFoundationServer
        '
        Me.lblTeamFoundationServer.AutoSize = True
        Me.lblTeamFoundationServer.Location = New System.Drawing.Point(1, 9)
        Me.lblTeamFoundationServer.Name = "lblTeamFoundationServer"
        Me.lblTeamFoundationServer.Size = New System.Drawing.Size(156, 13)
        Me.lblTeamFoundationServer.TabIndex = 10
        Me.lblTeamFoundationServer.Text = "Team Foundation Server name:"
        '
        'grpConDetails
        '
        Me.grpConDetails.BackColor = System.Drawing.SystemColors.Control
        Me.grpConDetails.Controls.Add(Me.txtPort)
        Me.grpConDetails.Controls.Add(Me.optHTTPS)
        Me.grpConDetails.Controls.Add(Me.optHTTP)
        Me.grpConDetails.Controls.Add(Me.lblProtocol)
        Me.grpConDetails.Controls.Add(Me.lblPortNumber)
        Me.grpConDetails.Location = New System.Drawing.Point(4, 51)
        Me.grpConDetails.Name = "grpConDetails"
        Me.grpConDetails.Size = New System.Drawing.Size(347, 91)
        Me.grpConDetails.TabIndex = 12
        Me.grpConDetails.TabStop = False
        Me.grpConDetails.Text = "Connection Details"
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(97, 23)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(51, 20)
        Me.txtPort.TabIndex = 2
        Me.txtPort.Text = "8080"
        '
        'optHTTPS
        '
        Me.optHTTPS.AutoSize = True
        Me.optHTTPS.Location = New System.Drawing.Point(157, 50)
        Me.optHTTPS.Name = "optHTTPS"
        Me.optHTTPS.Size = New System.Drawing.Size(61, 17)
        Me.optHTTPS.TabIndex = 0
        Me.optHTTPS.Text = "HTTPS"
        Me.optHTTPS.UseVisualStyleBackColor = True
        '
        'optHTTP
        '
        Me.optHTTP.AutoSize = True
        Me.optHTTP.Checked = True
        Me.optHTTP.Location = New System.Drawing.Point(97, 50)
        Me.optHTTP.Name = "optHTTP"
        Me.optHTTP.Size = New System.Drawing.Size(54, 17)
        Me.optHTTP.TabIndex = 4
        Me.optHTTP.TabStop = True
        Me.optHTTP.Text = "HTTP"
        Me.optHTTP.UseVisualStyleBackColor = True
        '
        'lblProtocol
        '
        Me.lblProtocol.AutoSize = True
        Me.lblProtocol.Location = New System.Drawing.Point(5, 52)
        Me.lblProtocol.Name = "lblProtocol"
        Me.lblProtocol.Size = New System.Drawing.Size(49, 13)
        Me.lblProtocol.TabIndex = 3
        Me.lblProtocol.Text = "Protocol:"
        '
        'lblPortNumber
        '
        Me.lblPortNumber.AutoSize = True
        Me.lblPortNumber.Location = New System.Drawing.Point(6, 26)
        Me.lblPortNumber.Name = "lblPortNumber"
        Me.lblPortNumber.Size = New System.Drawing.Size(67, 13)
        Me.lblPortNumber.TabIndex = 1
        Me.lblPortNumber.Text = "Port number:"
        '
        'TFSConnect
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(360, 177)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.Tfsname)
        Me.Controls.Add(Me.lblTeamFoundationServer)
        Me.Controls.Add(Me.grpConDetails)
        Me.Name = "TFSConnect"
        Me.Text = "TFS Connection"
        Me.grpConDetails.ResumeLayout(False)
        Me.grpConDetails.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents Tfsname As System.Windows.Forms.TextBox
    Friend WithEvents lblTeamFoundationServer As System.Windows.Forms.Label
    Friend WithEvents grpConDetails As System.Windows.Forms.GroupBox
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents optHTTPS As System.Windows.Forms.RadioButton
    Friend WithEvents optHTTP As System.Windows.Forms.RadioButton
    Friend WithEvents lblProtocol As System.Windows.Forms.Label
    Friend WithEvents lblPortNumber As System.Windows.Forms.Label
End Class
