''' <summary>
''' Switches Mymain into a busy state, where the logo and label are hidden and every action button
''' except Cancel is disabled. endBusy restores the idle state and also hides ProgressBar1, which
''' startBusy leaves alone.
''' </summary>
Public Module ControlColor
Sub startBusy()
	Mymain.LogoPictureBox.Visible = False
	Mymain.LabelBuddy.Visible = False
    Mymain.NumericUpDown1.Enabled = False
    ' disable all buttons
    Mymain.SVN2TFSButton.Enabled = False
    Mymain.CHECKBUTTON.Enabled = False
    Mymain.CancelBUTTON.Enabled = True
    Mymain.ANALYZEBUTTON.Enabled = False
    Mymain.UNDO_Button.Enabled = False
End Sub
Sub endBusy()
    Mymain.ProgressBar1.Visible = False
    Mymain.LogoPictureBox.Visible = True
    Mymain.LabelBuddy.Visible = True
    Mymain.NumericUpDown1.Enabled = True

	' enable all buttons
	Mymain.SVN2TFSButton.Enabled = True
	Mymain.CHECKBUTTON.Enabled = True
	Mymain.CancelBUTTON.Enabled = False
	Mymain.ANALYZEBUTTON.Enabled = True
	Mymain.UNDO_Button.Enabled = True
End Sub
End Module
