''' <summary>
''' Main window of a migration into a TFS team project. When first shown it asks for the TFS and SQL
''' connections and validates a licence key. Every button job then goes through Run_Job, whose
''' Job_Ready check reopens missing connections, retries the licence and sets dbcreate.MigrationDB
''' from the team project before the job runs. Analyze creates that database and runs the SVN
''' analysis or, on the other tab, VC_Backup; SVN2TFS saves the user mapping, restores into TFS and
''' charges the licence counter; Undo drops the database. The user mapping grid is shared state:
''' Load_Users fills it from UserMapping and records its source in UserSource, which Save_Users
''' checks before writing edits back and filling dbcreate's user maps.
''' </summary>
Public Class Mymain
    Friend KL As JalmedorLicense.TFSProductKey
    ''' <summary>
    ''' Adapter and rows of the migration database's UserMapping shown in Fuser.
    ''' </summary>
    Private UserDA As SqlClient.SqlDataAdapter
    Private UserTable As DataTable
    Private UserSource As String

    ''' <summary>
    ''' Both dialogs come before the key is built, so Set_License can read the SQL connection string
    ''' and the TFS instance id. Job_Ready reopens any dialog left unconnected and retries
    ''' validation.
    ''' </summary>
    Private Sub Mymain_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        TFSConnect.ShowDialog()
        SQLconnect.ShowDialog()
        KL = New JalmedorLicense.TFSProductKey
        KL.Product = "ST"
        Set_License()
        KL.LicenseValidation()
    End Sub

    Private Sub Set_License()
        KL.ConectingString = SQLconnect.SQLConStr.Text
        If TfsUtil.IsServerReady Then KL.GUID = TfsUtil.m_TFS.InstanceId.ToString
    End Sub

    ''' <summary>
    ''' Connections, licence and team project that every job needs; sets MigrationDB.
    ''' </summary>
    Private Function Job_Ready() As Boolean
        If Not TfsUtil.IsServerReady Then TFSConnect.ShowDialog()
        If Not SQLconnect.IsServerReady Then SQLconnect.ShowDialog()
        If Not (TfsUtil.IsServerReady And SQLconnect.IsServerReady) Then Return False
        ' A licence that failed at start is rebuilt from the connections now ready and checked
        ' once more; a second failure stops the job.
        If Not KL.Validate.Equals("OK") Then
            Set_License()
            KL.LicenseValidation()
            If Not KL.Validate.Equals("OK") Then Return False
        End If
        If TFSProject.Text = "" Then
            MsgBox("Please Enter TFS Project")
            Return False
        End If
        dbcreate.MigrationDB = dbcreate.DBpreFix & TFSProject.Text
        Return True
    End Function

    ''' <summary>
    ''' The analysis tool's arguments: the leading ones of VC_Restore.Get_SvnCheckoutFileArgs, then
    ''' the tag path and, when not trusted, the SVN login.
    ''' </summary>
    Private Function Get_AnalyzeArgs() As String
        Dim Args As String = """" & DBPath.Text & """ """ & SQLconnect.DBServer.Text & """ """
        If SQLconnect.UsernameTextBox.Text <> "" Then
            Args = Args & SQLconnect.UsernameTextBox.Text & """ """ & SQLconnect.PasswordTextBox.Text
        Else
            ' An empty user name is sent as "-" for both user and password, so the later arguments
            ' keep their positions. For example, path D, server S, database M, project P, tag T
            ' and a trusted SVN login give "D" "S" "-" "-" "M" "P" "T".
            Args = Args & "-"" ""-"
        End If
        Args = Args & """ """ & dbcreate.MigrationDB & """ """ & SvnProject.Text & """ """ & TagPath.Text
        If Not SvnTrusted.Checked Then
            Args = Args & """ """ & Svnuser.Text & """ """ & Svnpassword.Text
        End If
        Return Args & """"
    End Function

    ''' <summary>
    ''' Runs a job once its connections, licence and project are ready, with the buttons busy.
    ''' </summary>
    Private Sub Run_Job(ByVal Job As Action)
        ' Busy starts only after the checks pass. Finally re-enables the grid and ends busy even
        ' when the job throws, and nothing here catches that exception.
        If Not Job_Ready() Then Exit Sub
        startBusy()
        Try
            Job()
        Finally
            Fuser.Enabled = True
            endBusy()
        End Try
    End Sub

    Private Sub ANALYZEBUTTON_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ANALYZEBUTTON.Click
        Run_Job(Sub()
                    If dbcreate.Create_DataBase() Then
                        If TabControl1.SelectedTab.Name = "SVN" Then
                            Svnmigration.Tag = Get_AnalyzeArgs()
                            Svnmigration.ShowDialog()
                            VC_Restore.SVN_Analyzing()
                            VC_Restore.Add_Users()
                        Else
                            VC_Backup.Start()
                            VC_Restore.Add_Users()
                            If workitems.Checked Then Wi_Backup.start()
                        End If
                    End If
                    Load_Users()
                End Sub)
    End Sub

    Private Sub SVN2TFSButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SVN2TFSButton.Click
        Run_Job(Sub()
                    Save_Users()
                    ' Clears an "X" left by an earlier Cancel, which would make Check_process
                    ' report failure when a checkout ends.
                    SvnFilesCheckout.MyReport = "OK"
                    VC_Restore.Start()
                    If TabControl1.SelectedTab.Name = "Backup" And workitems.Checked Then Wi_Restore.Start()
                    If KL.Validate.Equals("OK") And Not KL.Unlimited Then KL.CounterUpdate(VC_Restore.SItemUsed, False)
                End Sub)
    End Sub

    Private Sub CHECKBUTTON_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CHECKBUTTON.Click
        Run_Job(AddressOf VC_Restore.SVN_Analyzing)
    End Sub

    Private Sub UNDO_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UNDO_Button.Click
        Run_Job(Sub()
                    DBModule.DB_Drop(SQLconnect.SQLConStr.Text, dbcreate.MigrationDB)
                    ' The drop ended the pooled connections to the database.
                    SqlClient.SqlConnection.ClearAllPools()
                    ' Quiet, as UserMapping went with the dropped database: the failed load only
                    ' empties the grid.
                    Load_Users(True)
                End Sub)
    End Sub

    Private Sub CancelBUTTON_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelBUTTON.Click
        SvnFilesCheckout.MyReport = "X"
        Try
            ' Kill throws when the process has already exited, and that is swallowed; the "X" set
            ' first still makes Check_process return False.
            If SvnFilesCheckout.P IsNot Nothing Then SvnFilesCheckout.P.Kill()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Shows the migration database's UserMapping in Fuser for editing.
    ''' </summary>
    Private Sub Load_Users(Optional ByVal Quiet As Boolean = False)
        UserTable = Nothing
        ' Pairs database and connection string so Save_Users can tell whether the loaded rows
        ' belong to the current target.
        UserSource = dbcreate.MigrationDB & SQLconnect.SQLConStr.Text
        Try
            UserDA = MyUsqlAdapter("select * from " & dbcreate.MigrationDB & ".dbo.UserMapping", SQLconnect.SQLConStr.Text)
            Dim Users As New DataTable
            UserDA.Fill(Users)
            UserTable = Users
        Catch ex As Exception
            If Not Quiet Then Add_Errors1("User Mapping " & ex.Message, ErrorColor)
        End Try
        Fuser.DataSource = UserTable
    End Sub

    ''' <summary>
    ''' A team project entered on a connected server shows its migration database's mapping.
    ''' </summary>
    Private Sub TFSProject_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TFSProject.Leave
        If TFSProject.Text = "" Or Not SQLconnect.IsServerReady Then Exit Sub
        dbcreate.MigrationDB = dbcreate.DBpreFix & TFSProject.Text
        Load_Users(True)
    End Sub

    ''' <summary>
    ''' Stores the grid's edits and fills dbcreate.UserIDMap and UserNameMap from UserMapping.
    ''' </summary>
    Private Sub Save_Users()
        ' Reloads when nothing is loaded or when the project or SQL connection changed since the
        ' last load, which replaces the grid's rows before they are saved.
        If UserTable Is Nothing Or UserSource <> dbcreate.MigrationDB & SQLconnect.SQLConStr.Text Then Load_Users()
        If UserTable Is Nothing Then Exit Sub
        dbcreate.UserIDMap.Clear()
        dbcreate.UserNameMap.Clear()
        Try
            Fuser.EndEdit()
            UserDA.Update(UserTable)
            For Each Row As DataRow In UserTable.Rows
                ' Keys are UserFrom values. An empty or NULL target leaves that user unmapped, and
                ' a repeated UserFrom keeps its last row's value.
                If NVL(Row("UserToId"), "") <> "" Then dbcreate.UserIDMap(Row("UserFrom")) = Row("UserToId")
                If NVL(Row("UserToName"), "") <> "" Then dbcreate.UserNameMap(Row("UserFrom")) = Row("UserToName")
            Next
        Catch ex As Exception
            Add_Errors1("User Mapping " & ex.Message, ErrorColor)
        End Try
    End Sub

    Private Sub Mymain_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If TfsUtil.IsServerReady Then TfsUtil.Disconnect()
    End Sub
End Class
