' Migrates revision history stored in a migration database into a Team Foundation version control
' project, and can check that database for problems first. Start reads tbl_Changeset in
' changesetid order and, for each revision, reads its versionfile rows in csnumber order. It
' rebuilds each file or folder in a local workspace folder and pends adds, deletes, edits, renames
' and branches. It then checks the revision in, recording the old-to-new changeset number in
' NewCSno and in the database, and the branch and label helpers later read those numbers back. The
' methods share the connection CN, the workspace WS, the path fields and TagItem, so Start (or
' SVN_Analyzing) must set them before any helper runs.
Imports System.Data.SqlClient
Imports Microsoft.TeamFoundation.Client
Imports Microsoft.TeamFoundation.VersionControl.Client
Imports System.IO

Partial Public Class VC_Restore
    ''' <summary>
    ''' Scratch text for every query in this class; each method assigns it just before use, so its
    ''' value only means something right after that assignment.
    ''' </summary>
    Private Shared SQLstr As String
    ''' <summary>
    ''' Returned by Get_Comment; CreationDate stays empty unless original-date stamping applies, and
    ''' PendingCheckIN writes it to the new changeset only when it is non-empty.
    ''' </summary>
    Structure MyComment
        Dim Comment As String
        Dim CreationDate As String
    End Structure

    ''' <summary>
    ''' Shared initializers run once when the class is first used; Start takes these form fields
    ''' again each time it runs.
    ''' </summary>
    Public Shared Pbar1 As ProgressBar = Mymain.Pbar1
    Public Shared CBar As Label = Mymain.Cbar
    Private Shared VCS As VersionControlServer
    Public Shared Tfs As Microsoft.TeamFoundation.Client.TeamFoundationServer = TfsUtil.m_TFS
    Public Shared mProject As String = Mymain.TFSProject.Text
    Public Shared SqlConStr As String = SQLconnect.SQLConStr.Text
    ''' <summary>
    ''' Shared by every method; SVN_Analyzing, Add_Users and Start each open a new connection here
    ''' and close it in their Finally, and the helpers use whichever connection is current.
    ''' </summary>
    Private Shared CN As SqlClient.SqlConnection = Nothing
    ''' <summary>
    ''' Maps a source changesetid to the changeset number that PendingCheckIN returned for it, which
    ''' is 0 when nothing was pending or the check-in failed. Start clears it; Get_ChangeSetNewID
    ''' reads it. A repeated changesetid makes the Add in Start throw, which ends the run through
    ''' Start's outer Catch.
    ''' </summary>
    Private Shared NewCSno As New Dictionary(Of Int32, Int32)
    ''' <summary>
    ''' Read by Get_NewItemID; a missing key is logged and yields Nothing.
    ''' </summary>
    Private Shared NewItemId As New Dictionary(Of Int32, Int32)
    ''' <summary>
    ''' Server paths waiting to be undone. Check_Branch appends to it, Create_Branch undoes and
    ''' resets it, and Undo_Items overwrites it with a single path, which discards anything
    ''' collected before.
    ''' </summary>
    Private Shared UnDoItems() As String = Nothing
    Private Shared TagFolders() As String = Nothing
    ''' <summary>
    ''' Set by Get_TagFolder to "&lt;SvnProject&gt;/&lt;TagPath&gt;/", or to "X/" when no tag path
    ''' is given; it always ends with "/". Items whose path contains it are treated as tags.
    ''' </summary>
    Private Shared TagItem As String = ""
    Private Shared WS As Microsoft.TeamFoundation.VersionControl.Client.Workspace = Nothing
    ''' <summary>
    ''' Count checked against the license limit: in "Revision" mode it is the number of revisions
    ''' processed, otherwise the number of distinct ServerItem strings seen in this run.
    ''' </summary>
    Public Shared SItemUsed As Integer = 0
    Private Shared Timeoutlimit As Long = 10000000
    ''' <summary>
    ''' SvnRevision and TFSrevision describe the revision last passed to Spool_Revision;
    ''' ServerItem_checkout reuses TFSrevision for single-item checkouts.
    ''' </summary>
    Private Shared SvnRevision As Integer = 0
    Private Shared TFSrevision As Integer = 0
    Private Shared LocalrootPath As String = ""
    Private Shared SpoolerPath As String = ""
    Private Shared TempPath As String = ""
    ''' <summary>
    ''' Reset to False by Spool_Revision; while it is False, Move_mainchangeset defers to
    ''' Check_process on the spooler folder.
    ''' </summary>
    Private Shared SVNChangesetmoved As Boolean = False
    ''' <summary>
    ''' Source changesetid of the revision being migrated; Create_Branch, ItemfoundinRenames and
    ''' NextChangesetSameLabel filter their queries by it.
    ''' </summary>
    Private Shared Mcsid As Int32 = -1
#Region "Analyze"
    ''' <summary>
    ''' Runs a series of checks on the migration database and writes each finding to the log through
    ''' Add_Errors1. Each check has its own Try, so a failing query is logged and the next check
    ''' still runs. The Finally always saves RichTextBox1 to Analyze_eFile and closes CN, even after
    ''' the early exit on the license prompt.
    ''' </summary>
    Public Shared Sub SVN_Analyzing()
        Dim MDataSet As New DataSet
        Dim Limitstr As String = ""
        Try

            CN = New SqlConnection(SqlConStr)
            CN.Open()
            BasicModule.Add_Errors1("Analyzing..." & Now, BasicModule.CheckColor)
            If Mymain.Svnold.Checked = True Then
                ' Get_VersionDecrypt rewrites the Type and serveritem columns, so it has to run
                ' before any check below reads them.
                Get_VersionDecrypt()
            End If


            ' Each check first reopens CN if an earlier failure left it closed.
            SQL_Reconnection()
            ' The license size is the row count of tbl_ChangeSet in "Revision" mode, otherwise the
            ' number of distinct serveritem values. Example: a limit of 100 with 120 revisions
            ' shows the prompt, and answering No sets Validate to "License Exceed" and leaves
            ' before any other check.
            If Mymain.KL.Unlimited = False Then
                Try
                    Dim KLimit As Integer = 0
                    If Mymain.KL.LicenseOn.Equals("Revision", StringComparison.CurrentCultureIgnoreCase) = True Then
                        SQLstr = "select count(*) as c from " & dbcreate.MigrationDB & ".dbo.tbl_ChangeSet"
                        MDataSet = DBModule.Get_DataSet(SQLstr, CN)
                        If MDataSet.Tables(0).Rows.Count > 0 Then
                            ' NVL turns a NULL count into 0.
                            KLimit = NVL(MDataSet.Tables(0).Rows(0).Item(0), 0)
                        End If

                    Else
                        SQLstr = "select Distinct serveritem from " & dbcreate.MigrationDB & ".dbo.versionfile order by serveritem"
                        MDataSet = DBModule.Get_DataSet(SQLstr, CN)
                        KLimit = MDataSet.Tables(0).Rows.Count
                    End If
                    If KLimit > Mymain.KL.AvailableLimit Then
                        Limitstr = "Limit Exceeded ! you have limit of " & Mymain.KL.AvailableLimit & " " & Mymain.KL.LicenseOn & " but you required " & KLimit & " " & Mymain.KL.LicenseOn
                        BasicModule.Add_Errors1(Limitstr, BasicModule.ErrorColor)
                        If MsgBox(Limitstr & vbCr & "Do you want to Continue", MsgBoxStyle.YesNo, "Limit Over") = MsgBoxResult.No Then
                            Mymain.KL.Validate = "License Exceed"
                            BasicModule.Add_Errors1("Process Stoped!!!", BasicModule.ErrorColor)
                            BasicModule.Add_Errors1(Mymain.KL.Licensemsg, Drawing.Color.BlueViolet)
                            Exit Sub
                        End If
                    End If
                Catch ex As Exception
                    BasicModule.Add_Errors1("Analyzing Limit Checking " & ex.Message, BasicModule.CheckColor)
                End Try
            End If

            ' TagItem must be set here because the tag check at the end of this method filters on
            ' it.
            Get_TagFolder()
            ' vss File size > 125MB  file content null
            If Mymain.Svnold.Checked = True Then
                SQL_Reconnection()
                Try

                    ' Reports Add or Edit rows of filetype 2 whose stored content is NULL; rows of
                    ' filetype 1 are the ones Start creates as directories.
                    SQLstr = "select Changesetid,Serveritem from " & dbcreate.MigrationDB & ".dbo.versionfile where type in ('Add','Edit') and filetype = 2 and filecontent is null "
                    MDataSet = DBModule.Get_DataSet(SQLstr, CN)
                    Dim MDataRow As DataRow
                    For Each MDataRow In MDataSet.Tables(0).Rows
                        BasicModule.Add_Errors1("File Size is > 125MB -> Rev No. " & MDataRow("changesetid").ToString() & " Server Item " & MDataRow("serveritem").ToString(), BasicModule.ErrorColor)

                    Next
                Catch ex As Exception
                    BasicModule.Add_Errors1("Analyzing 125MB Checking " & ex.Message, BasicModule.CheckColor)
                End Try
            End If
            SQL_Reconnection()
            ' Edit File Type =1 
            Try
                ' An Edit on a filetype 1 row is only reported as a warning; Start logs such edits
                ' as "Folder Edit" instead of pending them.
                SQLstr = "select Changesetid,serveritem from " & dbcreate.MigrationDB & ".dbo.versionfile where type = 'Edit' and filetype = 1"
                MDataSet = DBModule.Get_DataSet(SQLstr, CN)
                Dim MDataRow As DataRow
                For Each MDataRow In MDataSet.Tables(0).Rows
                    BasicModule.Add_Errors1("Folder Edit -> Rev No. " & MDataRow("changesetid").ToString() & " Server Item " & MDataRow("serveritem").ToString(), BasicModule.WarningColor)

                Next
            Catch ex As Exception
                BasicModule.Add_Errors1("Analyzing Folder Edit " & ex.Message, BasicModule.CheckColor)
            End Try

            SQL_Reconnection()
            Try
                ' Sorting by serveritem, then changesetid and csnumber, keeps each path's history
                ' together, which the running OldItem and DeleteChangeSet comparisons below depend
                ' on. Paths containing "Tags" are left out.
                SQLstr = "select Type,changesetid,serveritem from " & dbcreate.MigrationDB & ".dbo.versionfile where type in ('Add','Delete','Edit') and serveritem not like '%Tags%'   order by serveritem,changesetid,csnumber"
                MDataSet = DBModule.Get_DataSet(SQLstr, CN)
                Pbar1.Maximum = MDataSet.Tables(0).Rows.Count
                Pbar1.Minimum = 0
                Pbar1.Visible = True
                Pbar1.Value = 0

                Dim OldItem As String = ""
                Dim NewItem As String = ""
                Dim NewChangeset As String = ""
                Dim DeleteChangeSet As Integer = 0
                Dim ChangeSet As Integer = 0
                Dim FType As String
                Dim MDataRow As DataRow
                For Each MDataRow In MDataSet.Tables(0).Rows
                    NewItem = MDataRow("serveritem").ToString
                    CBar.Text = "Upper Lower " & NewItem
                    Pbar1.Value += 1
                    If IsDBNull(MDataRow("changesetid")) Then
                        ChangeSet = 0
                    Else
                        ChangeSet = MDataRow("changesetid")
                    End If
                    Application.DoEvents()
                    ' The reset compares paths ignoring case, while the tests below compare them
                    ' exactly. Example: "A/x" added in revision 5 then "a/x" added in revision 7
                    ' stay in one group, and because the exact names differ, the second Add is
                    ' reported as "ADD after ADD".
                    If OldItem.ToUpper <> NewItem.ToUpper Then
                        DeleteChangeSet = 0
                    End If
                    FType = MDataRow("Type").ToString.ToUpper
                    Select Case FType
                        Case "ADD"
                            ' A second Add for the same exact path is reported only when it comes
                            ' in the same changeset as the previous Add; an Add in a later
                            ' changeset just moves DeleteChangeSet forward.
                            If Not DeleteChangeSet = 0 Then
                                If DeleteChangeSet = ChangeSet Or OldItem <> NewItem Then
                                    BasicModule.Add_Errors1("ADD after ADD -> Rev = " & MDataRow("changesetid").ToString() & " Old Item = " & OldItem & " New Item = " & MDataRow("serveritem").ToString(), BasicModule.UndoColor)
                                End If
                            End If
                            DeleteChangeSet = ChangeSet

                        ' A Delete updates DeleteChangeSet only when an earlier row in the same
                        ' path group already set it, so a Delete that comes first in a group
                        ' leaves it at 0.
                        Case "DELETE"
                            If DeleteChangeSet = 0 Then
                            Else
                                DeleteChangeSet = ChangeSet
                            End If
                        Case "EDIT"
                            ' Reported when an Edit comes in the same changeset as the last
                            ' recorded Add or Delete of the same exact path.
                            If DeleteChangeSet = ChangeSet And OldItem = NewItem Then
                                BasicModule.Add_Errors1("Edit after Delete -> Rev = " & MDataRow("changesetid").ToString() & " Old Item = " & OldItem & " New Item = " & MDataRow("serveritem").ToString(), BasicModule.UndoColor)
                            End If
                    End Select
                    OldItem = NewItem

                Next
            Catch ex As Exception
                BasicModule.Add_Errors1("Analyzing ADD after ADD or Edit after Delete " & ex.Message, BasicModule.CheckColor)
            End Try
            SQL_Reconnection()
            'SVN Tag ADD or Edit if serveritem Like '%Tags%'
            Try
                ' Quotes in TagItem are doubled so the LIKE prefix stays a single literal.
                SQLstr = "select Type,Changesetid,serveritem from " & dbcreate.MigrationDB & ".dbo.versionfile where type in ('Add','Edit')  and serveritem like '" & TagItem.Replace("'", "''") & "%'"
                MDataSet = DBModule.Get_DataSet(SQLstr, CN)
                Dim MDataRow As DataRow
                For Each MDataRow In MDataSet.Tables(0).Rows
                    BasicModule.Add_Errors1("Tag " & MDataRow("type") & " -> Rev No. " & MDataRow("changesetid").ToString() & " Server Item " & MDataRow("serveritem").ToString(), BasicModule.ErrorColor)
                Next
            Catch ex As Exception
                BasicModule.Add_Errors1("Analyzing Tag " & ex.Message, BasicModule.CheckColor)
            End Try
            Pbar1.Visible = False
            BasicModule.Add_Errors1("Analyzing Complete! " & Now, BasicModule.CheckColor)
            CBar.Text = "Analyzing Complete!"
        Catch ex As Exception
            BasicModule.Add_Errors1("Analyzing " & ex.Message, BasicModule.CheckColor)
        Finally
            ' Saved in the Finally so the log file is written however the analysis ends.
            Mymain.RichTextBox1.SaveFile(BasicModule.Analyze_eFile, RichTextBoxStreamType.RichText)
            CN.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Keeps CN usable between steps: an open connection is left alone, otherwise a new one is
    ''' opened. An open failure is swallowed, so the next query fails and reports its own error.
    ''' </summary>
    Private Shared Sub SQL_Reconnection()
        If CN.State = ConnectionState.Open Then
            Exit Sub
        End If

        Try
            CN = New SqlConnection(SqlConStr)
            CN.Open()
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Adds one Usermapping row for each distinct committer in tbl_Changeset, storing the name
    ''' without any domain prefix together with its OwnerID. New rows are collected in the DataSet
    ''' and written in one adapter Update.
    ''' </summary>
    Public Shared Sub Add_Users()

        Dim MDataSet As New DataSet
        Dim MDataTable As New DataSet
        Dim MDataRow As DataRow
        Dim NewDataRow As DataRow
        Dim UsqlDA As SqlClient.SqlDataAdapter
        Try

            CN = New SqlConnection(SqlConStr)
            CN.Open()
            SQLstr = "SELECT DISTINCT OwnerId, CommitterId, Committer from " & dbcreate.MigrationDB & ".dbo.tbl_Changeset"

            MDataSet = DBModule.Get_DataSet(SQLstr, CN)
            SQLstr = "select * from " & dbcreate.MigrationDB & ".dbo.Usermapping"
            UsqlDA = MyUsqlAdapter(SQLstr, CN)
            UsqlDA.Fill(MDataTable)
            Dim ChkName As String
            Dim Pos As Integer
            For Each MDataRow In MDataSet.Tables(0).Rows

                Try
                    If IsDBNull(MDataRow("Committer")) = False Then
                        ChkName = MDataRow("Committer").ToString
                        Pos = InStr(ChkName, "\", CompareMethod.Text)
                        If Pos > 0 Then
                            ChkName = Mid(ChkName, Pos + 1)
                        End If
                        NewDataRow = MDataTable.Tables(0).NewRow
                        NewDataRow("Userfrom") = ChkName
                        NewDataRow("OwnerID") = MDataRow("OwnerID")
                        MDataTable.Tables(0).Rows.Add(NewDataRow)

                    End If

                Catch ex As Exception
                    ' Errors mentioning "unique" mean the mapping already exists and are skipped
                    ' quietly; other per-row errors go to the console and the loop continues.
                    If ex.Message.Contains("unique") = False Then
                        Console.Write("User Mapping Version Control {0}", ex.Message)
                    End If

                End Try

            Next
            ' A failure here is logged once under "User Mapping Version Control" unless its
            ' message mentions "unique".
            UsqlDA.Update(MDataTable)

        Catch ex As Exception
            If ex.Message.Contains("unique") = False Then
                BasicModule.Add_Errors1("User Mapping Version Control", BasicModule.ErrorColor)
            End If
        Finally
            UsqlDA = Nothing
            CN.Close()
        End Try
    End Sub

#End Region
    ' get SVN revision in chron order not in start
#Region "VC_Migrator"
    ''' <summary>
    ''' Builds the command line for SvnFilesCheckout, with each argument in double quotes and in a
    ''' fixed order: database path, server, SQL user and password (or "-" "-" without a user),
    ''' migration database, SVN project, SVN revision, TFS revision, target folder, tag path, server
    ''' item (or "-"), and optionally the SVN user and password. Example without a SQL user or item:
    ''' "D" "S" "-" "-" "M" "P" "12" "7" "C:\sp" "tags" "-".
    ''' </summary>
    Private Shared Function Get_SvnCheckoutFileArgs(ByVal Wf As String, ByVal mSvnRevision As Integer, ByVal TFSRevision As Integer, Optional ByVal ServerItem As String = "") As String
        Dim DBArgs As String = """" & Mymain.DBPath.Text & """ """ & SQLconnect.DBServer.Text & """ """
        Dim Args As String
        If SQLconnect.UsernameTextBox.Text <> "" Then
            Args = DBArgs & SQLconnect.UsernameTextBox.Text & """ """ & SQLconnect.PasswordTextBox.Text & """ """ & dbcreate.MigrationDB & """ """ & Mymain.SvnProject.Text
        Else
            Args = DBArgs & "-"" ""-"" """ & dbcreate.MigrationDB & """ """ & Mymain.SvnProject.Text

        End If
        ' Each piece opens by closing the previous quote, so the final quote is added only once at
        ' the end.
        Args = Args & """ """ & mSvnRevision & """ """ & TFSRevision & """ """ & Wf & """ """ & Mymain.TagPath.Text & """ """
        If ServerItem <> "" Then
            Args = Args & ServerItem
        Else
            Args = Args & "-"
        End If

        ' SVN credentials are passed only when the trusted option is off and a user name is
        ' entered.
        If Not Mymain.SvnTrusted.Checked And Not Mymain.Svnuser.Text.Trim = "" Then
            Args = Args & """ """ & Mymain.Svnuser.Text & """ """ & Mymain.Svnpassword.Text
        End If
        Args = Args & """"
        Return Args
    End Function

    ''' <summary>
    ''' Runs the whole migration. It reloads the shared settings from the form, recreates a
    ''' workspace mapped to $/project, and then takes each tbl_Changeset row in order. For each
    ''' revision it materializes the files of its versionfile rows, pends the listed actions, checks
    ''' in through PendingCheckIN and records the new number. Any uncaught error ends the run, and
    ''' the Finally always closes CN, removes the local folders and the workspace, and saves the
    ''' log.
    ''' </summary>
    Public Shared Sub Start()

        Tfs = TfsUtil.m_TFS
        mProject = Mymain.TFSProject.Text
        SqlConStr = SQLconnect.SQLConStr.Text
        ' The old-to-new mapping is per run; branch and label versions from earlier runs cannot be
        ' resolved.
        NewCSno.Clear()
        VCS = CType(Tfs.GetService(GetType(VersionControlServer)), VersionControlServer)
        Dim RevisionExist As New Dictionary(Of String, Integer)
        Dim WorkNo As Integer
        Dim ServerItem As String = ""
        Dim BranchName As String = ""
        Dim Lserveritem As String = ""
        Dim mOldTagitem As String = ""
        Dim TagDirectory As String = ""
        Dim TagServerItem As String = ""
        Dim ChangeSetNo As Integer
        Dim UsqlDA As System.Data.SqlClient.SqlDataAdapter = Nothing
        Dim RenameItem As String = ""
        Dim LimitMsg As String
        Dim mStr As String

        Cursor.Current = Cursors.WaitCursor
        Get_TagFolder()
        BasicModule.Add_Errors2("Migration Started..." & Now, BasicModule.CheckColor)
        Try

            Mymain.Fuser.Enabled = False
            CN = New SqlConnection(SqlConStr)

            CN.Open()
            CBar.Text = "Start of Phase I"
            Application.DoEvents()
            Dim MNewProject As String

            ' With ShortPath, the work folders sit under a fixed folder on the temp drive's root,
            ' and "/" in the project name becomes "_". Otherwise they sit under the temp folder,
            ' named by the project plus today's short date with "/" replaced by "_".
            If Mymain.ShortPath.Checked = True Then
                MNewProject = mProject.Replace("/", "_")
                LocalrootPath = IO.Path.Combine(IO.Path.GetPathRoot(IO.Path.GetTempPath) & "Jalmedor", MNewProject)
                SpoolerPath = IO.Path.Combine(IO.Path.GetPathRoot(IO.Path.GetTempPath) & "Jalmedor\Spooler", MNewProject)
                TempPath = IO.Path.Combine(IO.Path.GetPathRoot(IO.Path.GetTempPath) & "Jalmedor\Temp", MNewProject)
            Else

                MNewProject = mProject & Now.ToShortDateString.Replace("/", "_")
                LocalrootPath = IO.Path.Combine(IO.Path.GetTempPath, MNewProject)
                SpoolerPath = IO.Path.Combine(IO.Path.GetTempPath & "Spooler", MNewProject)
                TempPath = IO.Path.Combine(IO.Path.GetTempPath & "Temp", MNewProject)
            End If

            Dim WorkspaceArray As Workspace()

            ' Workspaces of the same name for this user and machine are deleted first, so
            ' CreateWorkspace does not collide with one left by an earlier run.
            WorkspaceArray = VCS.QueryWorkspaces(MNewProject, VCS.AuthenticatedUser, My.Computer.Name)
            Dim i As Integer = 0
            While i < WorkspaceArray.Length

                WorkspaceArray(i).Delete()
                i = i + 1
            End While

            WS = VCS.CreateWorkspace(MNewProject, VCS.AuthenticatedUser)
            ' Spooler and temp folders are created and then passed to RecursiveDirectoryDelete, so
            ' files left by an earlier run are not picked up as revision content.
            IO.Directory.CreateDirectory(LocalrootPath)
            IO.Directory.CreateDirectory(SpoolerPath)
            RecursiveDirectoryDelete(SpoolerPath)
            IO.Directory.CreateDirectory(TempPath)
            RecursiveDirectoryDelete(TempPath)
            Dim wf As New WorkingFolder("$/" & mProject, LocalrootPath)
            WS.CreateMapping(wf)

            ' Mapping $/project to LocalrootPath and getting it first means the pends below apply
            ' on top of the project's current server content.
            WS.Get()

            Debug.WriteLine("TFS-BAK started")
            CBar.Text = "Start of Phase II"
            Application.DoEvents()
            SQLstr = "select * from " & dbcreate.MigrationDB & ".dbo.tbl_Changeset  order by changesetid"

            Dim RsDataset As System.Data.DataSet = New DataSet
            UsqlDA = MyUsqlAdapter(SQLstr, CN)
            UsqlDA.Fill(RsDataset)
            Pbar1.Maximum = RsDataset.Tables(0).Rows.Count
            Pbar1.Minimum = 0
            ' Cleared here so that the first versionfile row of the run sets it to the source root
            ' path. Every later path conversion replaces that text, and the first row itself is
            ' not migrated.
            Mymain.Loldproject.Text = ""
            Pbar1.Visible = True
            Pbar1.Value = 0
            ' The first revision is spooled before the loop, so that every revision starts with
            ' Move_mainchangeset of its own files.
            If Mymain.Svnold.Checked = False And Pbar1.Maximum > 0 Then Spool_Revision(RsDataset.Tables(0).Rows(0))
            Dim csRS As DataRow
            For Each csRS In RsDataset.Tables(0).Rows
                Mcsid = csRS("changesetid")
                CBar.Text = "C" & CStr(Mcsid)
                Pbar1.Value += 1
                If Mymain.Svnold.Checked = False Then
                    ' The checkout started on the previous pass (or before the loop) must finish
                    ' before this revision's files are used. If Move_mainchangeset reports
                    ' failure, the whole run stops.
                    If Move_mainchangeset() = False Then
                        Exit Sub
                    End If
                    ' Pbar1.Value was already incremented, so Rows(Pbar1.Value) is the next
                    ' revision. Example with 3 rows: the first pass spools row 1, the second row
                    ' 2, and the third (Value = Maximum = 3) spools nothing, so the checkout of
                    ' one revision runs while the current one is processed.
                    If Not Pbar1.Value = Pbar1.Maximum Then
                        Spool_Revision(RsDataset.Tables(0).Rows(Pbar1.Value))
                    End If

                End If

                Application.DoEvents()
                ' In "Revision" mode the count is the number of revisions reached; in item mode it
                ' is the distinct-item count kept in RevisionExist. Going over the limit stops the
                ' run after a message box, leaving later revisions unmigrated.
                If Mymain.KL.Unlimited = False Then
                    If Mymain.KL.LicenseOn.Equals("Revision", StringComparison.CurrentCultureIgnoreCase) = True Then
                        SItemUsed = Pbar1.Value
                    End If
                    If SItemUsed > Mymain.KL.AvailableLimit Then
                        LimitMsg = Mymain.KL.AvailableLimit & " " & Mymain.KL.LicenseOn & " Limit Exceeded ! " & SItemUsed
                        MsgBox(LimitMsg)
                        BasicModule.Add_Errors2(LimitMsg, BasicModule.ErrorColor)
                        BasicModule.Add_Errors2("Upto Revision " & Mcsid & " Completed!", BasicModule.WarningColor)
                        Exit Sub
                    End If
                End If

                Dim csvRS As New DataSet

                Try

                    ' When the query fails or returns Nothing, the revision is skipped: no
                    ' check-in, no NewCSno entry, and no ChangeSetNewID update.
                    SQLstr = "select * from " & dbcreate.MigrationDB & ".dbo.versionfile where changesetid = " & Mcsid & " order by csnumber"
                    csvRS = DBModule.Get_DataSet(SQLstr, CN)
                    If IsNothing(csvRS) = True Then
                        GoTo Nochangeset
                    End If

                Catch ex As Exception
                    GoTo Nochangeset
                End Try

                BranchName = ""
                mOldTagitem = ""
                Dim MWpath As String = ""

                For Each vsRS As DataRow In csvRS.Tables(0).Rows

                    CBar.Text = NVL(vsRS("ServerItem"), "")
                    ' RevisionExist remembers every ServerItem string seen in this run, so each
                    ' distinct path counts once against the limit.
                    If Not Mymain.KL.LicenseOn.Equals("Revision", StringComparison.CurrentCultureIgnoreCase) = True Then
                        If Not RevisionExist.ContainsKey(NVL(vsRS("ServerItem"), "")) Then
                            RevisionExist.Add(NVL(vsRS("ServerItem"), ""), SItemUsed)
                            SItemUsed += 1
                        End If

                    End If
                    Application.DoEvents()

                    ' Only the very first row of the run lands here; Get_ProjectChangeset may then
                    ' turn off original-date stamping.
                    If Mymain.Loldproject.Text = "" Then
                        Mymain.Loldproject.Text = NVL(vsRS("ServerItem"), "")
                        Mymain.Loldproject.Visible = True
                        Get_ProjectChangeset()
                        Continue For
                    End If

                    mStr = NVL(vsRS("Type"), "")
                    If NVL(vsRS("ServerItem"), "") = "" Then
                        VC_Errors("ServerItem is NULL ", vsRS, ErrorColor)
                        GoTo NextChangeSet
                    End If
                    ' MWpath is the local file or folder for this row, found by replacing the
                    ' source root with LocalrootPath.
                    MWpath = Get_Path(NVL(vsRS("ServerItem"), ""), LocalrootPath)

                    ' On the SVN tab, rows under TagItem are never pended. Branch-type tag rows
                    ' become labels through Create_SVN_Tag, and all other tag rows are only
                    ' logged.
                    If Mymain.TabControl1.SelectedTab.Name = "SVN" Then

                        Lserveritem = NVL(vsRS("ServerItem"), "")
                        If InStr(1, Lserveritem, TagItem, CompareMethod.Text) > 0 Then
                            If InStr(mStr, "Branch", CompareMethod.Text) > 0 Then
                                ' InStr with an empty search string returns its start position 1,
                                ' so this holds only while mOldTagitem is empty. The first tag
                                ' branch row of a revision therefore creates the label, and later
                                ' tag branch rows in the same revision are skipped.
                                If mOldTagitem = "" And InStr(1, Lserveritem, mOldTagitem, CompareMethod.Text) > 0 Then
                                    Create_SVN_Tag(vsRS, csRS)
                                    mOldTagitem = Lserveritem & "/"
                                End If
                            Else
                                VC_Errors("Tag(label) " & mStr, vsRS, Drawing.Color.Black)
                            End If
                            Continue For
                        End If
                    End If

                    ' ReplaceBranch needs nothing here because the action loop below handles it
                    ' through the REPLACEBRANCH word.
                    If InStr(mStr, "ReplaceBranch", CompareMethod.Text) > 0 Then

                    ElseIf InStr(mStr, "Branch", CompareMethod.Text) > 0 Then
                        ServerItem = NVL(vsRS("ServerItem"), "")
                        ' BranchName holds the root of the last branch created in this revision,
                        ' with a trailing "/". A row under that root is branched on its own only
                        ' when its BranchFromPath differs from its path rewritten with
                        ' TagDirectory in place of BranchName plus a trailing "/"; any other row
                        ' starts a new branch root.
                        If BranchName <> "" And InStr(1, ServerItem, BranchName, CompareMethod.Text) > 0 Then
                            TagServerItem = ServerItem.Replace(BranchName, TagDirectory) & "/"
                            If Not NVL(vsRS("BranchFromPath"), "").ToString.Equals(TagServerItem) Then
                                Create_Branch(ServerItem, vsRS, MWpath, "Branch")
                            End If
                        Else
                            BranchName = ServerItem & "/"
                            TagDirectory = NVL(vsRS("BranchFromPath"), "")
                            Create_Branch(ServerItem, vsRS, MWpath, "Branch")
                        End If

                    Else
                        Try
                            ' A rename records its source path in RenameItem for the PendRename
                            ' call below; without a BranchFromPath the row is skipped.
                            If InStr(NVL(vsRS("Type"), ""), "Rename", CompareMethod.Text) > 0 Then
                                If IsDBNull(vsRS("Branchfrompath")) = True Then
                                    VC_Errors("Rename BranchServerItem is NULL ", vsRS, ErrorColor)
                                    GoTo NextChangeSet
                                Else
                                    Try
                                        RenameItem = Get_Path(vsRS("Branchfrompath"), LocalrootPath)
                                    Catch ex As Exception
                                        VC_Errors("Start Rename " & ex.Message, vsRS, ErrorColor)
                                        GoTo NextChangeSet
                                    End Try
                                End If

                            ElseIf InStr(vsRS("Type"), "Delete", CompareMethod.Text) <= 0 Then
                                ' Create Directory or File Blank
                                If vsRS("FileContent").ToString() = "" And vsRS("FileType").ToString() = "1" Then
                                    ' An empty filetype 1 row is a folder; an error saying the
                                    ' name already exists is ignored, and any other error skips
                                    ' the row.
                                    If Not IO.Directory.Exists(MWpath) Then
                                        Try
                                            IO.Directory.CreateDirectory(MWpath)
                                        Catch ex As Exception
                                            If ex.Message.Contains("because a file or directory with the same name already exists") = False Then
                                                VC_Errors("Start <IO DirectoryCreate> " & ex.Message, vsRS, WarningColor)
                                                GoTo NextChangeSet
                                            End If
                                        End Try
                                    End If
                                Else
                                    ' In the old mode the content comes from the FileContent
                                    ' column, and a NULL or empty value makes an empty file.
                                    ' Otherwise Move_path brings the file over from the temp copy
                                    ' of the spooled revision.
                                    If Mymain.Svnold.Checked = True Then
                                        Try
                                            If Not vsRS("FileContent").ToString() = "" Then
                                                Convert_BinaryToFile(vsRS("FileContent"), MWpath)
                                            Else
                                                File_Create(MWpath)
                                            End If
                                        Catch ex As Exception
                                            VC_Errors("Start <IO File Create> " & ex.Message, vsRS, ErrorColor)
                                            GoTo NextChangeSet
                                        End Try
                                    Else
                                        ' Get Actual File 
                                        Move_path(vsRS, mStr, MWpath)
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            VC_Errors("Start IO ", vsRS, ErrorColor)
                            VC_Errors("Start IO " & ex.Message, vsRS, ErrorColor)
                            GoTo NextChangeSet
                        End Try
                    End If

                    ' Type may hold several actions separated by commas; each pass takes the next
                    ' one with Get_NextWord until mStr is empty. WorkNo starts at -1 for "not
                    ' attempted", and a pend that returns 0 is logged at NextVersion.
                    While True
                        WorkNo = -1
                        Dim ReturnedWord = ""
                        If Len(mStr) = 0 Then Exit While
                        Try
                            ReturnedWord = Get_NextWord(mStr, ",").ToUpper
                            Select Case ReturnedWord
                                Case "ADD"
                                    If vsRS("FileType").ToString() = "1" Then
                                        ' Folders are added recursively so their contents are
                                        ' pended together with them.
                                        WorkNo = WS.PendAdd(MWpath, True)
                                    Else
                                        WorkNo = WS.PendAdd(MWpath)
                                    End If
                                Case "DELETE"
                                    If Mymain.TabControl1.SelectedTab.Name = "SVN" Then
                                        ' Check_SVNDelete only logs a mismatch; it never stops the
                                        ' delete.
                                        Check_SVNDelete(vsRS)
                                    End If
                                    If vsRS("FileType").ToString() = "1" Then
                                        WorkNo = WS.PendDelete(MWpath, RecursionType.Full)
                                    Else
                                        WorkNo = WS.PendDelete(MWpath)
                                    End If
                                Case "UNDELETE"
                                    WorkNo = WS.PendUndelete(MWpath, 0)
                                Case "EDIT"
                                    ' An Edit is not pended when the same row also adds or renames
                                    ' the item, because that pend already covers the new content.
                                    If InStr(1, vsRS("Type"), "Add", CompareMethod.Text) <= 0 And InStr(1, vsRS("Type"), "Rename", CompareMethod.Text) <= 0 Then

                                        WorkNo = WS.PendEdit(MWpath)
                                        ' On the SVN tab an edit that changes nothing on a file is
                                        ' retried as a recursive add and logged as "Edit After
                                        ' [Delete] Now Add"; on a folder it is only logged.
                                        If WorkNo = 0 And Mymain.TabControl1.SelectedTab.Name = "SVN" Then
                                            If vsRS("FileType").ToString() = "1" Then
                                                VC_Errors("Folder Edit ", vsRS, WarningColor)
                                                WorkNo = -1
                                            Else
                                                WorkNo = WS.PendAdd(MWpath, True)
                                                If WorkNo > 0 Then
                                                    VC_Errors("Edit After [Delete] Now Add ", vsRS, WarningColor)
                                                End If
                                            End If
                                        End If
                                    End If
                                Case "RENAME"
                                    WorkNo = WS.PendRename(RenameItem, MWpath)
                                ' Branches were already pended before this loop, so these words
                                ' skip straight to the result check.
                                Case "BRANCH", "ENCODING"
                                    GoTo NextVersion
                                Case "REPLACEBRANCH"
                                    ' ReplaceBranch first undoes any pending change on the item.
                                    ' If nothing was undone, the file is copied in and edited;
                                    ' otherwise the branch is pended again through Create_Branch.
                                    WorkNo = Undo_Items(vsRS)
                                    If WorkNo = 0 Then
                                        Move_path(vsRS, ReturnedWord, MWpath)
                                        WorkNo = Edit_Repos(ReturnedWord, vsRS, MWpath)
                                        If WorkNo = 0 Then
                                            VC_Errors("Branch-Undo", vsRS, WarningColor)
                                            WorkNo = -1
                                        End If
                                    Else
                                        Create_Branch(NVL(vsRS("ServerItem"), "").ToString, vsRS, MWpath, ReturnedWord)
                                    End If

                            End Select
NextVersion:
                            If WorkNo = 0 Then
                                VC_Errors(ReturnedWord, vsRS, UndoColor)

                            End If
                        Catch ex As Exception
                            ' An exception abandons the remaining actions of this row only; the
                            ' other rows of the revision are still processed.
                            VC_Errors("Start CheckIn " & ex.Message, vsRS, ErrorColor)
                            GoTo NextChangeSet
                        End Try
                    End While
NextChangeSet:
                Next

                ' ChangeSetNo is 0 when nothing was pending or the check-in failed. It is stored
                ' in NewCSno and in ChangeSetNewID in either case, and Get_ChangeSetNewID looks
                ' past zero entries when asked for the latest.
                ChangeSetNo = PendingCheckIN(csRS)
                NewCSno.Add(Mcsid, ChangeSetNo)
                SQL_Reconnection()
                SQLstr = "update  " & dbcreate.MigrationDB & ".dbo.tbl_ChangeSet set ChangeSetNewID = " & ChangeSetNo & " where changesetid = " & Mcsid
                Qryexe(SQLstr, CN)
Nochangeset:
                ' LocalrootPath is passed to RecursiveDirectoryDelete after every revision,
                ' skipped ones included.
                RecursiveDirectoryDelete(LocalrootPath)

            Next

            Pbar1.Visible = False
            CBar.Visible = False

        Catch ex As Exception
            BasicModule.Add_Errors2("Start Migration " & ex.Message, BasicModule.ErrorColor)
            ' Marks the license use as invalid when the run stops on an unexpected error.
            Mymain.KL.Validate = "Not Used due to Error"
        Finally
            CN.Close()
            ' Cleanup errors are swallowed so the completion message and the log file are still
            ' written.
            Try
                RecursiveDirectoryDelete(LocalrootPath)
                RecursiveDirectoryDelete(TempPath)
                If Not WS Is Nothing Then

                    WS.Delete()
                End If
            Catch ex As Exception

            End Try
            BasicModule.Add_Errors2("Migration Complete! " & Now, BasicModule.CheckColor)
            Mymain.RichTextBox2.SaveFile(BasicModule.Migration_eFile, RichTextBoxStreamType.RichText)
            Cursor.Current = Cursors.Default
        End Try


    End Sub

#End Region
#Region "Branching AREA"

    ''' <summary>
    ''' Undoes the pending change of a row's item, recursively for folders. The source path is
    ''' mapped to $/project, e.g. "repo/trunk/a.txt" with root "repo/trunk" becomes "$/P/a.txt" for
    ''' project P. Returns the number of changes undone, or -1 when the undo throws.
    ''' </summary>
    Private Shared Function Undo_Items(ByVal RS As System.Data.DataRow) As Integer
        Dim UndoCounter As Integer = -1
        ReDim Preserve UnDoItems(0)
        Try
            UnDoItems(0) = NVL(RS("ServerItem"), "").ToString.Replace(Mymain.Loldproject.Text, "$/" & mProject)
            If RS("FileType").ToString() = "1" Then
                UndoCounter = WS.Undo(UnDoItems, RecursionType.Full, True)
            Else
                UndoCounter = WS.Undo(UnDoItems, True)
            End If
            ' Resets UnDoItems to one unset slot; Check_Branch and Create_Branch treat that slot
            ' as empty.
            ReDim UnDoItems(0)
        Catch ex As Exception
            VC_Errors("Undo_items " & ex.Message, RS, BasicModule.WarningColor)
        Finally
            Undo_Items = UndoCounter
        End Try
    End Function

#End Region
#Region "File check & Move Areas function"
    '  To Move path from Spooler Directory to Main directory

    Private Shared Function Move_path(ByVal RS As DataRow, ByVal mtype As String, ByVal mLocalpath As String) As Boolean
        ' The source is the same relative path under TempPath. A folder replaces the target
        ' directory completely. A file is moved over any existing target after its attributes are
        ' reset so a read-only copy can be deleted.
        Dim Lserveritem As String = Get_Path(NVL(RS("ServerItem"), ""), TempPath)
        Dim CheckOut As Boolean = True
        Dim MResult As Boolean = False
        If RS("FileType").ToString() = "1" Then
            Try
                RecursiveDirectoryDelete(mLocalpath)
                IO.Directory.Move(Lserveritem, mLocalpath)
                MResult = True
            Catch ex As Exception
                VC_Errors("Move Path <" & mtype & ">", RS, BasicModule.WarningColor)
                Return MResult
            End Try
        Else
            Try
                If IO.File.Exists(Lserveritem) Then
                    IO.Directory.CreateDirectory(BasicModule.Create_Folders(mLocalpath))
                    If IO.File.Exists(mLocalpath) Then
                        IO.File.SetAttributes(mLocalpath, FileAttributes.Normal)
                        IO.File.Delete(mLocalpath)
                    End If
                    IO.File.Move(Lserveritem, mLocalpath)
                Else
                    ' When the temp copy is missing, one single-item checkout at the row's
                    ' SvnRevision is tried, and its success counts as success. If that fails, the
                    ' row is logged but the method still returns True.
                    If CheckOut = True Then
                        CheckOut = False
                        Dim SvnR As Integer = NVL(RS("SvnRevision"), 0)
                        If ServerItem_checkout(NVL(RS("ServerItem"), ""), SvnR) = True Then
                            MResult = True
                            Return MResult
                        End If
                    End If
                    VC_Errors("Move Files Temp Path not found <" & mtype & ">", RS, BasicModule.WarningColor)
                End If
            Catch ex As Exception
                ' Only Add or Edit failures return False; exceptions for other action types are
                ' swallowed and the method returns True.
                If mtype.IndexOf("Add") > -1 Or mtype.IndexOf("Edit") > -1 Then
                    VC_Errors("Move Files <" & mtype & ">", RS, BasicModule.WarningColor)
                    Return MResult
                End If

            End Try
        End If
        MResult = True
        Return MResult
    End Function
    '   After Checkin Edit for files and Renames

    Private Shared Function Edit_Repos(ByVal mtype As String, ByVal RS As DataRow, ByVal mLocalpath As String) As Integer
        ' Pends an edit, recursively for folders, and returns the pend count. For files, a zero
        ' result falls back to a recursive add. A folder that cannot be edited is logged and
        ' returns -1, and an exception leaves the value the last call produced.
        Dim WorkNo As Integer = 0
        Try
            If RS("FileType").ToString() = "1" Then
                WorkNo = WS.PendEdit(mLocalpath, RecursionType.Full)
            Else
                WorkNo = WS.PendEdit(mLocalpath)
            End If

            If WorkNo = 0 Then
                If RS("FileType").ToString() = "1" Then
                    VC_Errors(mtype & " Folder Edit ", RS, WarningColor)
                    WorkNo = -1
                Else
                    WorkNo = WS.PendAdd(mLocalpath, True)
                    If WorkNo > 0 Then
                        VC_Errors(mtype & " Edit After [Delete] Now Add ", RS, WarningColor)
                    End If
                End If
            End If
        Catch ex As Exception
            VC_Errors("Edit_repos " & mtype & " " & ex.Message, RS, BasicModule.WarningColor)
        Finally
            Edit_Repos = WorkNo
        End Try
    End Function
#End Region
#Region "Working Functionality"
    ''' <summary>
    ''' Converts the row's path to the tbl_Namespace fullpath form with a trailing "\" and looks it
    ''' up in TfsVersionControl on the current connection. It logs only when the stored fullpath
    ''' differs from the computed one, which can happen when the database comparison ignores case or
    ''' trailing spaces. Errors are logged and never rethrown.
    ''' </summary>
    Private Shared Sub Check_SVNDelete(ByVal RS As DataRow)
        Dim SvnPath As String = ""
        Try
            SvnPath = TFS_ServerItem(NVL(RS("ServerItem"), "").ToString) & "\"
            SQLstr = "SELECT Versionfrom,fullpath FROM  TfsVersionControl.dbo.tbl_Namespace where fullpath = '" & SvnPath.Replace("'", "''") & "'"

            Dim DS As DataSet = Get_DataSet(SQLstr, CN)
            If DS.Tables(0).Rows.Count > 0 Then
                If DS.Tables(0).Rows(0).Item("fullpath") <> SvnPath Then
                    BasicModule.Add_Errors2("Delete-Not Match " & DS.Tables(0).Rows(0).Item("fullpath") & " " & SvnPath, BasicModule.WarningColor)
                End If
            End If
        Catch ex As Exception
            BasicModule.Add_Errors2("Check_SVNDelete " & SvnPath, BasicModule.WarningColor)
        End Try
    End Sub

    Private Shared Sub Get_TagFolder()
        ' Example: SvnProject "repo" and TagPath "tags" give "repo/tags/"; an empty TagPath gives
        ' "X/".
        TagItem = "X"
        If Mymain.TagPath.Text <> "" Then
            TagItem = Mymain.SvnProject.Text & "/" & Mymain.TagPath.Text & "/"
        End If
        If Right(TagItem, 1) <> "/" Then
            TagItem = TagItem & "/"
        End If

    End Sub
    ''' <summary>
    ''' Maps a source server path to a local path by replacing every occurrence of the source root
    ''' with the given folder and "/" with "\". Example: root "repo/trunk" and folder "C:\T\P" turn
    ''' "repo/trunk/src/a.c" into "C:\T\P\src\a.c". When the main form title contains "2005" after
    ''' its first character, "$" also becomes ",".
    ''' </summary>
    Private Shared Function Get_Path(ByVal ServerItem As String, ByVal LocalrootPath As String) As String
        If Mymain.Text.IndexOf("2005") > 0 Then
            Return ServerItem.Replace(Mymain.Loldproject.Text, LocalrootPath).Replace("/", "\").Replace("$", ",")
        End If
        Return ServerItem.Replace(Mymain.Loldproject.Text, LocalrootPath).Replace("/", "\")

    End Function

    ''' <summary>
    ''' Pends a branch from BranchFromPath to the row's ServerItem at the new changeset mapped from
    ''' BranchedFromVersion. If that fails, it tries, in order, an undelete, a checkout plus edit,
    ''' and an undo followed by a new Create_Branch call. If it succeeds outside the SVN tab,
    ''' RecursiveBranchCheck collects the items under the target that this changeset did not branch,
    ''' and they are undone. Errors are logged, never rethrown.
    ''' </summary>
    Private Shared Sub Create_Branch(ByVal mBranch As String, ByVal RS As DataRow, ByVal mlocalpath As String, ByVal mcstype As String)
        Dim MResult As Integer = -1
        Dim MDataSet As New DataSet

        Dim BranchFroms As String
        Dim mSourceItem As String
        Dim csNo As Integer
        Dim BranchSvnRevision As Integer
        Try

            If RS("BranchFromPath").ToString() = "" Then
                VC_Errors("Create Branch Error BranchFromPath is NULL ", RS, ErrorColor)
                Exit Sub
            End If
            BranchFroms = New_ServerItem(RS("BranchFromPath"))
            mSourceItem = New_ServerItem(RS("ServerItem"))

            If RS("BranchedFromVersion").ToString() = "" Then
                VC_Errors("BRANCH Vesrion Not Found", RS, ErrorColor)
                Exit Sub
            End If
            csNo = RS("BranchedFromVersion")
            If RS.Table.Columns.Contains("SvnbranchRevision") Then BranchSvnRevision = NVL(RS("SvnbranchRevision"), 0)

            If Mymain.TabControl1.SelectedTab.Name <> "SVN" Then
                ' Outside the SVN tab, the version is the highest BranchedFromVersion of any
                ' branch row under this branch root in the current changeset, so every row of one
                ' branch uses the same source version.
                SQLstr = "select max(BranchedFromVersion) as CS_From from " & dbcreate.MigrationDB & ".dbo.versionfile where Type like '%Branch%' and ServerItem like '" & mBranch.Replace("'", "''") & "%' and changesetid = " & Mcsid
                MDataSet = Get_DataSet(SQLstr, CN)
                If MDataSet.Tables(0).Rows.Count > 0 Then
                    csNo = MDataSet.Tables(0).Rows(0).Item("CS_From")
                End If

            End If

            ' With Latest set, a source revision whose own check-in produced 0 maps to the nearest
            ' earlier migrated one. If no mapping exists, the spec text is just "C", so the parse
            ' throws and the branch is logged as an error.
            Dim vscsno As VersionSpec = VersionSpec.ParseSingleSpec("C" & Get_ChangeSetNewID(csNo, "Create_Branch", True), VCS.AuthenticatedUser)
            ' When the source was renamed within this same changeset, the target is checked out
            ' and edited instead. A nonzero edit result ends here without pending a branch.
            If ItemfoundinRenames(BranchFroms) Then
                ServerItem_checkout(mSourceItem, BranchSvnRevision)
                MResult = Edit_Repos(mcstype & " to Edit", RS, Get_Path(mSourceItem, LocalrootPath))
                If MResult <> 0 Then
                    Exit Sub
                End If
            End If
            MResult = WS.PendBranch(BranchFroms, mSourceItem, vscsno, LockLevel.None, True)

            If MResult = 0 Then
                Dim UndeleteId As Integer = 0
                Dim Doedit As Boolean = False
                ' DeletionId returns a nonzero id when the source was deleted after the branch
                ' version; the item is then undeleted, and also edited when Doedit is set.
                UndeleteId = DeletionId(RS, Doedit)
                If UndeleteId <> 0 Then
                    MResult = WS.PendUndelete(mSourceItem, UndeleteId)
                    If (MResult > 0 And Doedit) Then
                        MResult = WS.PendEdit(mlocalpath, RecursionType.Full)
                    End If
                End If
                If MResult = 0 Then
                    ServerItem_checkout(mSourceItem, BranchSvnRevision)
                    MResult = Edit_Repos(mcstype, RS, Get_Path(mSourceItem, LocalrootPath))
                End If

                If MResult = 0 Then
                    ' If the undo actually removed something, the whole branch is attempted again
                    ' from scratch.
                    MResult = Undo_Items(RS)
                    If MResult > 0 Then
                        Create_Branch(mBranch, RS, mlocalpath, mcstype)
                        Exit Sub
                    End If
                End If
                If MResult = 0 Then
                    VC_Errors("Branch", RS, UndoColor)
                End If
            Else

                If Not Mymain.TabControl1.SelectedTab.Name = "SVN" Then
                    ' Check_Branch adds to UnDoItems every immediate child of the target folder
                    ' that has no Branch row in this changeset, and those paths are undone
                    ' together below.
                    RecursiveBranchCheck(mlocalpath, Mcsid, LocalrootPath)
                    If Not IsNothing(UnDoItems) Then
                        If Not UnDoItems(0) = "" Then
                            MResult = -1
                            If RS("FileType").ToString() = "1" Then
                                MResult = WS.Undo(UnDoItems, RecursionType.Full, True)
                            Else
                                MResult = WS.Undo(UnDoItems, True)
                            End If
                            If MResult = 0 Then
                                VC_Errors("Branch-Undo-in Branch", RS, WarningColor)
                            End If
                            ReDim UnDoItems(0)
                        End If
                    End If

                End If
            End If

        Catch ex As Exception
            VC_Errors("Create Branch " & ex.Message, RS, BasicModule.ErrorColor)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True when a Rename row of the current changeset has a source path contained in
    ''' mSourceItem, and the server tree under that source, at its latest version, holds an item
    ''' whose path equals mSourceItem exactly. Errors are logged and give False.
    ''' </summary>
    Private Shared Function ItemfoundinRenames(ByVal mSourceItem As String) As Boolean
        Dim MDataSet As New DataSet
        Dim ItemFound As Boolean = False
        Dim MBranchFrom As String
        Dim mRS As DataRow
        Dim mitemset As ItemSet
        Dim mitem As Item
        Try

            SQLstr = "select BranchFromPath from " & dbcreate.MigrationDB & ".dbo.versionfile where Type = 'Rename' and changesetid = " & Mcsid
            MDataSet = Get_DataSet(SQLstr, CN)
            For Each mRS In MDataSet.Tables(0).Rows
                MBranchFrom = New_ServerItem(NVL(mRS("BranchFromPath"), ""))
                If MBranchFrom <> "" Then
                    If mSourceItem.Contains(MBranchFrom) Then
                        mitemset = VCS.GetItems(MBranchFrom, RecursionType.Full)
                        Dim mitems() As Microsoft.TeamFoundation.VersionControl.Client.Item = mitemset.Items
                        Dim i As Integer = 0
                        While i < mitems.Length
                            mitem = mitems(i)
                            If mitem.ServerItem.Equals(mSourceItem) Then
                                ItemFound = True
                                Return ItemFound
                            End If
                            i = i + 1
                        End While


                    End If
                End If

            Next
        Catch ex As Exception
            BasicModule.Add_Errors2("ItemfoundinRename " & mSourceItem & " " & ex.Message, Drawing.Color.Black)
        End Try
        Return ItemFound


    End Function

    ''' <summary>
    ''' Checks in every pending change of the workspace with the comment and user built from the
    ''' revision row, then writes CheckInNoteId and the original CreationDate directly into
    ''' TfsVersionControl.dbo.tbl_ChangeSet for the new changeset. Returns 0 when nothing is pending
    ''' or the check-in fails.
    ''' </summary>
    Private Shared Function PendingCheckIN(ByVal csRS As DataRow) As Integer
        Dim ErrorMessage As String = ""
        Dim MResult As Integer
        Dim ChangeSetNo As Integer = 0
        Try

            'TFSCheckIN 
            Dim pending() As PendingChange = WS.GetPendingChanges()
            If pending.Length > 0 Then
                CBar.Text = "Processing....."
                Application.DoEvents()
                Dim mcomment As MyComment = Get_Comment(csRS)
                ChangeSetNo = WS.CheckIn(pending, Get_User(csRS), mcomment.Comment, Nothing, Nothing, Nothing)
                Dim UpdateString As String = ""
                If Not IsDBNull(csRS("CheckInNoteId")) Then
                    UpdateString = UpdateString & ", CheckInNoteId = " & csRS("CheckInNoteId")
                End If

                If mcomment.CreationDate <> "" Then
                    UpdateString = UpdateString & ", CreationDate = '" & mcomment.CreationDate & "'"
                End If

                If UpdateString <> "" Then
                    ' Mid from position 2 drops the leading comma, e.g. ", CheckInNoteId = 4,
                    ' CreationDate = '...'" becomes " CheckInNoteId = 4, CreationDate = '...'".
                    SQLstr = "update TfsVersionControl.dbo.tbl_ChangeSet set " & Mid(UpdateString, 2) & " where changesetid = " & ChangeSetNo
                    Qryexe(SQLstr, CN)

                End If

            End If
        Catch ex As Exception
            Dim mStr As String = ex.Message
            ' A ChangeSetNo of 0 here means the check-in itself failed; otherwise the check-in
            ' worked and only the later date-stamp update failed.
            If ChangeSetNo = 0 Then
                BasicModule.Add_Errors2("Pending CheckIn " & csRS("Changesetid") & " " & ex.Message, ErrorColor)
            Else
                VC_Errors("Date Stamp " & ex.Message, csRS, WarningColor)
            End If
            ' On an "already exists" error, pending changes whose server item already exists are
            ' undone and the check-in is run again. When none exists, or on any other error, all
            ' pending changes are undone so the next revision starts empty.
            Try
                If InStr(mStr, "already exists", CompareMethod.Text) > 0 Then
                    Dim items() As PendingChange
                    items = WS.GetPendingChanges()
                    MResult = -1
                    For Each Pnd As PendingChange In items
                        If VCS.ServerItemExists(Pnd.ServerItem, Microsoft.TeamFoundation.VersionControl.Client.ItemType.Any) Then
                            VC_Errors("Pending undo " & Pnd.ServerItem, csRS, WarningColor)
                            MResult = WS.Undo(Pnd.ServerItem)
                        End If
                    Next
                    ' MResult stays -1 when no pending item already exists on the server; all
                    ' changes are then undone instead of retrying, which ends the recursion.
                    If MResult <> -1 Then

                        ChangeSetNo = PendingCheckIN(csRS)
                        Return ChangeSetNo
                    Else
                        WS.Undo(WS.GetPendingChanges())
                    End If
                Else
                    Dim allPendingChanges() As PendingChange
                    allPendingChanges = WS.GetPendingChanges()
                    WS.Undo(allPendingChanges)
                End If

            Catch ex1 As Exception
                VC_Errors("Pending undo " & ex1.Message, csRS, WarningColor)
            End Try

        Finally
            Application.DoEvents()
        End Try


        Return ChangeSetNo
    End Function
    ''' <summary>
    ''' Builds the check-in comment from the revision's Comment. With OldRev on, " Original
    ''' Checkin:&lt;id&gt;" is appended. Without original dates, the creation date is appended as
    ''' well, after the " Original Checkin:" label only when OldRev is off. CreationDate is returned
    ''' only when original dates are on and the revision's date is earlier than the latest
    ''' CreationDate in tbl_ChangeSet, or earlier than now when that table has none.
    ''' </summary>
    Private Shared Function Get_Comment(ByVal csRS As DataRow) As MyComment
        Dim MComment As New MyComment
        Dim REVSTR As String = " Original Checkin:"
        Dim TmpDataSet As New DataSet
        Dim fnlStr As Object
        Dim LastChangeDate As Date = Now


        fnlStr = csRS("Comment")
        Try
            MComment.CreationDate = ""

            If Mymain.OldRev.Checked = True Then
                fnlStr = fnlStr & REVSTR & "<" & csRS("Changesetid") & ">"
                ' Clearing REVSTR stops the label from being repeated when the date is appended
                ' below.
                REVSTR = ""
            End If
            If Mymain.Originaldate.Checked = True Then
                If IsDBNull(csRS("Creationdate")) = False Then
                    Dim tmpdate As Date = csRS("Creationdate").ToString()
                    SQLstr = "select MAX(CreationDate) from  TfsVersionControl.dbo.tbl_ChangeSet "
                    TmpDataSet = Get_DataSet(SQLstr, CN)
                    If TmpDataSet.Tables(0).Rows.Count > 0 Then
                        If TmpDataSet.Tables(0).Rows(0).Item(0).ToString <> "" Then
                            LastChangeDate = TmpDataSet.Tables(0).Rows(0).Item(0).ToString

                        End If

                    End If
                    If tmpdate.CompareTo(LastChangeDate) < 0 Then

                        ' The format gives a 24-hour time followed by the AM/PM designator, e.g.
                        ' "2001/02/03 14:05:06PM"; PendingCheckIN writes it back as a quoted
                        ' literal.
                        MComment.CreationDate = tmpdate.ToString("yyyy/MM/dd HH:mm:sstt")
                    End If


                End If
            Else
                fnlStr = fnlStr & REVSTR & " " & csRS("CreationDate").ToString()
            End If

            MComment.Comment = fnlStr


        Catch ex As Exception
            BasicModule.Add_Errors2("Get_comment " & ex.Message, BasicModule.ErrorColor)
        End Try
        Return MComment
    End Function
    ''' <summary>
    ''' Strips any domain prefix from Committer and maps the remaining name through
    ''' dbcreate.UserIDMap. An unmapped or empty name, or an error, returns Nothing to CheckIn and
    ''' Create_Label.
    ''' </summary>
    Private Shared Function Get_User(ByVal csRS As DataRow) As String
        Dim Committer As String = Nothing
        Dim mveruser As String = Nothing
        Dim PosValue As Integer
        Try

            Committer = NVL(csRS("Committer"), "")
            PosValue = InStr(Committer, "\", CompareMethod.Text)
            If PosValue > 0 Then
                Committer = Mid(Committer, PosValue + 1)
            End If
            ' UserID map from UserID
            If dbcreate.UserIDMap.ContainsKey(Committer) Then
                Committer = dbcreate.UserIDMap(Committer)
            Else
                Committer = ""
            End If

            If Committer = "" Then
                mveruser = Nothing
            Else
                mveruser = Committer
            End If
        Catch ex As Exception
            BasicModule.Add_Errors2("Get_User " & ex.Message, BasicModule.ErrorColor)
        End Try
        Return mveruser

    End Function
    ''' <summary>
    ''' Called once per run at the first versionfile row. If the target project already holds more
    ''' than one namespace entry, the user is asked, and only the exact answer "N" (the default)
    ''' turns original-date stamping off; Cancel returns an empty string and keeps it on.
    ''' </summary>
    Private Shared Sub Get_ProjectChangeset()
        Dim CsDataset As New DataSet

        Try


            SQLstr = "SELECT * FROM  TfsVersionControl.dbo.tbl_Namespace where fullpath like '$\" & mProject.Replace("'", "''") & "\%' order by fullpath"
            CsDataset = Get_DataSet(SQLstr, CN)
            If CsDataset.Tables(0).Rows.Count > 0 Then
                If CsDataset.Tables(0).Rows.Count > 1 Then
                    If InputBox("Project is not empty. Are you sure for Original DateTime Stamp Y/N", "Orginal Date Time Stamp", "N") = "N" Then
                        Mymain.Originaldate.Checked = False
                    End If
                End If
            End If
        Catch ex As Exception
            BasicModule.Add_Errors2("Project Changeset " & ex.Message, BasicModule.WarningColor)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Looks up a new item id in NewItemId. A DBNull input returns Nothing without logging, and a
    ''' missing key is logged and returns Nothing.
    ''' </summary>
    Private Shared Function Get_NewItemID(ByVal ItemID As Object, ByVal MFromTable As String) As Object

        Dim ReturnValue As Object = Nothing
        Try

            If Not IsDBNull(ItemID) Then
                Dim itemidd As Integer = CType(ItemID, Int32)
                If NewItemId.ContainsKey(itemidd) Then
                    ReturnValue = NewItemId(itemidd)
                Else
                    BasicModule.Add_Errors2("New ItemId not Found " & itemidd & " " & MFromTable, BasicModule.ErrorColor)
                    ReturnValue = Nothing
                End If
            End If
        Catch ex As Exception
            BasicModule.Add_Errors2("Get_Newitemid " & ex.Message & " " & MFromTable, BasicModule.ErrorColor)
        End Try
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Maps a source changeset to its migrated number. With Latest, zero entries and missing keys
    ''' step down to lower ids. Example: NewCSno {4→17, 5→0}: 6 with Latest gives 17, 5 without
    ''' Latest gives 0, and 6 without Latest logs and returns Nothing. Reaching id 0 without a hit
    ''' logs "not Found 0".
    ''' </summary>
    Private Shared Function Get_ChangeSetNewID(ByVal ChangeSetID As Object, ByVal MFromTable As String, Optional ByVal Latest As Boolean = False) As Object
        Dim ReturnValue As Object = Nothing
        Try
            If Not IsDBNull(ChangeSetID) Then
                Dim csId As Integer = CType(ChangeSetID, Int32)
                While True
                    If NewCSno.ContainsKey(csId) Then
                        ReturnValue = NewCSno(csId)
                        If ReturnValue = 0 And Latest = True And csId > 0 Then
                            csId = csId - 1
                            Continue While
                        End If
                        Return ReturnValue
                    End If
                    If Latest = True And csId > 0 Then
                        csId = csId - 1
                    Else
                        Exit While
                    End If
                End While
                BasicModule.Add_Errors2("New ChangesetId not Found " & csId & " " & MFromTable, BasicModule.ErrorColor)
                ReturnValue = Nothing
            End If
        Catch ex As Exception
            BasicModule.Add_Errors2("NewChangesetID " & ex.Message & " " & MFromTable, BasicModule.ErrorColor)
        End Try
        Return ReturnValue
    End Function

#Region "Branch TFS Called"

    ''' <summary>
    ''' Starts the branch check on a folder's immediate children, or checks a single file; results
    ''' are collected in UnDoItems, so the return values are not needed.
    ''' </summary>
    Private Shared Sub RecursiveBranchCheck(ByVal path As String, ByVal ChangeSetNo As Integer, ByVal DestinationPath As String)
        Try
            If path.ToString() <> "" And IO.Directory.Exists(path) Then
                Dim di As New IO.DirectoryInfo(path)
                RecursiveBranchCheck(di, ChangeSetNo, DestinationPath)
            ElseIf IO.File.Exists(path) Then
                If Not Check_Branch(path, ChangeSetNo, DestinationPath) Then

                End If
            End If
        Catch ex As Exception
            BasicModule.Add_Errors2("RecursiveBranchCheck1 " & ex.Message, BasicModule.ErrorColor)
        End Try
    End Sub
    Private Shared Sub RecursiveBranchCheck(ByVal di As IO.DirectoryInfo, ByVal ChangeSetNo As Integer, ByVal DestinationPath As String)
        ' The folder's attributes are reset to Normal before its children are listed.
        di.Attributes = FileAttributes.Normal
        Try
            Dim de As IO.DirectoryInfo
            ' Only the immediate subfolders and files are checked; deeper levels are not visited.
            Dim dirs As IO.DirectoryInfo() = di.GetDirectories()
            For Each de In dirs
                If Not Check_Branch(de.FullName, ChangeSetNo, DestinationPath) Then

                End If
            Next
            Dim fi As IO.FileInfo
            Dim fis As IO.FileInfo() = di.GetFiles()
            For Each fi In fis
                If Not Check_Branch(fi.FullName, ChangeSetNo, DestinationPath) Then
                End If

            Next
        Catch ex As Exception
            BasicModule.Add_Errors2("RecursiveBranchCheck2 " & ex.Message, BasicModule.ErrorColor)
        End Try
    End Sub
    ''' <summary>
    ''' Maps a local path back to its source server path by replacing the workspace root with
    ''' Loldproject. When this changeset has no Branch row for that exact path, its $/project form
    ''' is appended to UnDoItems and False is returned; an exception also returns False.
    ''' </summary>
    Private Shared Function Check_Branch(ByVal path As String, ByVal ChangeSetNo As Integer, ByVal DestinationPath As String) As Boolean
        Dim csDataset As DataSet
        Dim UndoArgsCount As Integer
        Try
            Dim NewServerItem As String
            NewServerItem = path.Replace("\", "/").Replace(DestinationPath.Replace("\", "/"), Mymain.Loldproject.Text)
            NewServerItem = NewServerItem.ToString.Replace("\", "/")
            SQLstr = "select * from " & dbcreate.MigrationDB & ".dbo.VersionFile where Type like  '%Branch%' and Changesetid = " & ChangeSetNo & " and Serveritem = '" & NewServerItem.Replace("'", "''") & "'"
            csDataset = Get_DataSet(SQLstr, CN)
            If csDataset.Tables(0).Rows.Count = 0 Then
                If IsNothing(UnDoItems) Then
                    UndoArgsCount = 0
                Else
                    ' An empty last slot is reused and a filled one makes the array grow, so after
                    ' a reset the first path goes into index 0.
                    UndoArgsCount = UBound(UnDoItems)
                    If UnDoItems(UndoArgsCount) <> "" Then UndoArgsCount += 1
                End If

                ReDim Preserve UnDoItems(UndoArgsCount)
                UnDoItems(UndoArgsCount) = NewServerItem.Replace(Mymain.Loldproject.Text, "$/" & mProject)
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            BasicModule.Add_Errors2("Check_Branch " & ex.Message, BasicModule.ErrorColor)
        End Try
    End Function
    ''' <summary>
    ''' Refills the TempFile table with every item under each Branch or ReplaceBranch source in the
    ''' changeset, read from the server at the mapped branch version and renamed to the tag target
    ''' path. Rows get Pushed 0 while their items still match Revision, and 1 once any item of that
    ''' source differs or the source is a ReplaceBranch; Create_SVN_Tag later shrinks this set.
    ''' </summary>
    Private Shared Sub Insert_TagItems(ByVal ServerItem As String, ByVal ChangeSetId As Integer, ByVal Revision As Integer)
        Dim BranchServerItem As String
        Dim csDataset As DataSet = New DataSet
        Dim TagDataset As DataSet
        Dim lastindex As Integer
        Dim myItems() As Microsoft.TeamFoundation.VersionControl.Client.Item
        Dim mRecursion As RecursionType
        Dim mvr As DataRow = Nothing
        Dim mvrW As DataRow
        Dim mItem As Item
        Dim TempFileDA As SqlClient.SqlDataAdapter = Nothing
        Dim OldServerItem As String
        TagDataset = New DataSet
        Try
            SQLstr = "delete from " & dbcreate.MigrationDB & ".dbo.TempFile"
            Qryexe(SQLstr, CN)
            SQLstr = "select csnumber,Type,ServerItem,BranchfromPath,BranchedfromVersion,filetype  from " & dbcreate.MigrationDB & ".dbo.VersionFile where Type in ('Branch','ReplaceBranch') and  Changesetid = " & ChangeSetId & " And ServerItem Like '" & ServerItem.Replace("'", "''") & "%' order by csnumber"
            csDataset = Get_DataSet(SQLstr, CN)

            Dim PushNo As Integer
            For Each mvr In csDataset.Tables(0).Rows
                ' The source version maps to its migrated changeset, falling back to earlier ones;
                ' a 0 result reads the latest version through Get_Vs.
                lastindex = Get_ChangeSetNewID(mvr("BranchedFromVersion"), "Get_All_TagItems", True)
                BranchServerItem = mvr("BranchFromPath")
                PushNo = 0
                If mvr("Type") = "ReplaceBranch" Then
                    ' A ReplaceBranch first drops TempFile rows already collected for its target
                    ' and everything beneath it.
                    SQLstr = "Delete " & dbcreate.MigrationDB & ".dbo.TempFile   where  serveritem like '" & mvr("serveritem").ToString.Replace("'", "''") & "/%' or serveritem = '" & mvr("serveritem").ToString.Replace("'", "''") & "'"
                    Qryexe(SQLstr, CN)
                    PushNo = 1
                End If
                TempFileDA = Nothing
                TagDataset = New DataSet
                If mvr("FileType") = "1" Then
                    mRecursion = RecursionType.Full
                Else
                    mRecursion = RecursionType.None
                End If
                ' Folders are read recursively and files alone; deleted items are excluded.
                myItems = VCS.GetItems(New_ServerItem(BranchServerItem) & "/", Get_Vs(lastindex), mRecursion, Microsoft.TeamFoundation.VersionControl.Client.DeletedState.NonDeleted, Microsoft.TeamFoundation.VersionControl.Client.ItemType.Any).Items
                Dim i As Integer = 0
                While i < myItems.Length
                    mItem = myItems(i)
                    Try
                        If IsNothing(TempFileDA) Then
                            SQLstr = "select * from " & dbcreate.MigrationDB & ".dbo.TempFile"

                            TempFileDA = MyUsqlAdapter(SQLstr, CN)
                            TempFileDA.Fill(TagDataset)
                        End If
                        OldServerItem = mItem.ServerItem.Replace("$/" & mProject, Mymain.Loldproject.Text)
                        mvrW = TagDataset.Tables(0).NewRow()
                        mvrW("Serveritem") = OldServerItem.Replace(BranchServerItem, mvr("serveritem"))
                        mvrW("Revision") = mItem.ChangesetId
                        mvrW("MyServerItem") = mItem.ServerItem
                        mvrW("FileType") = mItem.ItemType
                        ' Once one item differs from Revision, PushNo stays 1 for the rest of this
                        ' source's items.
                        If mItem.ChangesetId <> Revision Then
                            PushNo = 1
                        End If
                        mvrW("Pushed") = PushNo
                        TagDataset.Tables(0).Rows.Add(mvrW)
                    Catch ex As Exception
                        ' Duplicate server items raise errors mentioning "unique" and are skipped
                        ' quietly.
                        If ex.Message.Contains("unique") = False Then
                            BasicModule.Add_Errors2("Get_All_TagItems" & ex.Message, BasicModule.ErrorColor)
                        End If
                    End Try

                    i = i + 1

                End While
                ' The adapter exists only once an item was read, so a source with no items is
                ' logged instead of saved.
                If IsNothing(TempFileDA) Then
                    BasicModule.Add_Errors2("TagItems " & BranchServerItem & " Version from " & mvr("BranchedFromVersion"), BasicModule.ErrorColor)
                Else
                    TempFileDA.Update(TagDataset)
                End If

            Next

        Catch ex As Exception
            BasicModule.Add_Errors2("Get_All_TagItems " & ex.Message, BasicModule.ErrorColor)
        End Try

    End Sub
#End Region
#Region "Create SVN Tag"

    ''' <summary>
    ''' Creates a label for a tag rooted at the row's ServerItem. With exactly one Branch,
    ''' ReplaceBranch or Delete row under the tag in this changeset, the whole source folder is
    ''' labeled at the mapped version. Otherwise TempFile is filled, reduced to the topmost entries,
    ''' and each remaining entry is labeled at its own revision. Always returns False, and errors
    ''' are logged.
    ''' </summary>
    Private Shared Function Create_SVN_Tag(ByVal vsRS As DataRow, ByVal csRS As DataRow) As Boolean
        Dim MChangeSet As Integer
        Dim BranchTable As DataSet
        Dim LastChangeSetID As Integer
        Dim mRItem As DataRow = Nothing

        Try
            SQL_Reconnection()
            Dim LabelItems() As LabelItemSpec
            MChangeSet = vsRS("ChangeSetId")
            LastChangeSetID = Get_ChangeSetNewID(vsRS("BranchedFromVersion"), "Create_SVN_Tag", True)
            Dim mServerItem As String = NVL(vsRS("Serveritem"), "")
            SQLstr = "select csnumber  from " & dbcreate.MigrationDB & ".dbo.VersionFile where Type in ('Branch','ReplaceBranch','Delete') and  Changesetid = " & MChangeSet & " And ServerItem Like '" & mServerItem.Replace("'", "''") & "%'"

            BranchTable = Get_DataSet(SQLstr, CN)


            If BranchTable.Tables(0).Rows.Count = 1 Then
                ReDim Preserve LabelItems(0)
                Dim minchangesetid As Integer = Get_ChangeSetNewID(NVL(vsRS("BranchedFromVersion"), "0"), "Create_SVN_Tag", True)
                LabelItems(0) = New LabelItemSpec(New ItemSpec(New_ServerItem(NVL(vsRS("BranchFromPath"), "")), RecursionType.Full), Get_Vs(minchangesetid), False)


                Create_Label(csRS, vsRS, LabelItems)
            Else
                Insert_TagItems(vsRS("ServerItem"), MChangeSet, LastChangeSetID)
                ' Deleted subtrees are dropped from TempFile together with their ancestor folders,
                ' so a folder missing part of its content is not labeled whole.
                SQLstr = "select ServerItem from " & dbcreate.MigrationDB & ".dbo.VersionFile where Type =  'Delete' and Changesetid = " & MChangeSet & " and  serveritem like '" & vsRS("serverItem").ToString.Replace("'", "''") & "%' order by ServerItem desc"
                BranchTable = Get_DataSet(SQLstr, CN)
                mServerItem = ""
                For Each mRItem In BranchTable.Tables(0).Rows
                    If Not IsDBNull(mRItem("ServerItem")) Then
                        mServerItem = mRItem("ServerItem")
                        SQLstr = "Delete " & dbcreate.MigrationDB & ".dbo.TempFile   where  serveritem like '" & mServerItem.Replace("'", "''") & "/%' or serveritem = '" & mServerItem.Replace("'", "''") & "'"
                        Qryexe(SQLstr, CN)
                        Remove_PreviousFolders(mServerItem)
                    End If
                Next

                ' Ancestors of every changed entry are removed as well, so those folders are
                ' labeled through their children rather than recursively.
                SQLstr = "select ServerItem from " & dbcreate.MigrationDB & ".dbo.TempFile where Pushed=1   order by serveritem desc"
                BranchTable = Get_DataSet(SQLstr, CN)
                For Each mRItem In BranchTable.Tables(0).Rows
                    mServerItem = mRItem("ServerItem")

                    Remove_PreviousFolders(mServerItem)
                Next

                ' Collapses each Pushed=0 subtree to its first, topmost path. Example: "T/a",
                ' "T/a/b" and "T/c" leave "T/a" and "T/c", both set to 1. When the loop ends,
                ' every remaining row has Pushed 1.
                While True
                    SQLstr = "select * from " & dbcreate.MigrationDB & ".dbo.TempFile where Pushed=0   order by serveritem"
                    BranchTable = Get_DataSet(SQLstr, CN)
                    If BranchTable.Tables(0).Rows.Count <= 0 Then
                        Exit While
                    End If
                    SQLstr = "Update " & dbcreate.MigrationDB & ".dbo.TempFile  set Pushed = 1 where serveritem = '" & Trim(BranchTable.Tables(0).Rows(0)("ServerItem")).Replace("'", "''") & "'"
                    Qryexe(SQLstr, CN)
                    SQLstr = "delete from " & dbcreate.MigrationDB & ".dbo.TempFile  where Pushed = 0  and serveritem like '" & Trim(BranchTable.Tables(0).Rows(0)("ServerItem")).Replace("'", "''") & "/%'"
                    Qryexe(SQLstr, CN)
                End While


                SQLstr = "select * from " & dbcreate.MigrationDB & ".dbo.TempFile  order by serveritem"
                BranchTable = Get_DataSet(SQLstr, CN)
                If BranchTable.Tables(0).Rows.Count > 0 Then

                    ReDim Preserve LabelItems(BranchTable.Tables(0).Rows.Count - 1)
                    Dim mRS As DataRow
                    Dim mIndex As Integer = 0
                    For Each mRS In BranchTable.Tables(0).Rows
                        ' Rows whose FileType is "2" get Pushed 2 in memory only, so they are
                        ' labeled without recursion while folders are labeled recursively.
                        If Not IsDBNull(mRS("FileType")) Then
                            If mRS("FileType").ToString() = "2" Then
                                mRS("Pushed") = 2
                            End If

                        End If
                        mServerItem = mRS("Pushed").ToString()
                        Dim MRecursion As RecursionType
                        If mServerItem = "1" Then
                            MRecursion = RecursionType.Full
                        ElseIf mServerItem = "2" Then
                            MRecursion = RecursionType.None
                        End If
                        LabelItems(mIndex) = New LabelItemSpec(New ItemSpec(mRS("MyServerItem"), MRecursion), Get_Vs(mRS("Revision")), False)
                        mIndex += 1
                    Next
                    Create_Label(csRS, vsRS, LabelItems)
                End If
            End If

        Catch ex As Exception
            BasicModule.Add_Errors2("Create_SVN_Tag " & vsRS("serveritem") & ex.Message, BasicModule.ErrorColor)
        Finally

        End Try

    End Function
    ''' <summary>
    ''' Creates the label on the server with a name from Get_labelname, the committer from Get_User
    ''' and the revision comment; LabelChildOption.Merge is passed for the items. Errors are logged.
    ''' </summary>
    Private Shared Sub Create_Label(ByVal csRS As DataRow, ByVal vsRS As DataRow, ByVal LabelItems() As LabelItemSpec)

        Dim CSComment As MyComment = Get_Comment(csRS)
        Dim LabelName As String = Get_labelname(vsRS)

        Try

            Dim myLabel As New VersionControlLabel(Nothing, LabelName, Get_User(csRS), "", CSComment.Comment)
            WS.VersionControlServer.CreateLabel(myLabel, LabelItems, LabelChildOption.Merge)

        Catch ex As Exception
            BasicModule.Add_Errors2("Create_Label " & vsRS("serveritem") & ex.Message, BasicModule.ErrorColor)

        End Try


    End Sub
    ''' <summary>
    ''' Counts later Branch rows for exactly this path; Get_labelname uses a nonzero count as a
    ''' suffix.
    ''' </summary>
    Private Shared Function NextChangesetSameLabel(ByVal mserveritem As String) As Integer
        Dim MDataSet As New DataSet


        SQLstr = "select Changesetid  from " & dbcreate.MigrationDB & ".dbo.VersionFile where Type = 'Branch' and  Changesetid > " & Mcsid & " And ServerItem = '" & mserveritem.Replace("'", "''") & "'"
        MDataSet = Get_DataSet(SQLstr, CN)

        Return MDataSet.Tables(0).Rows.Count

    End Function
    ''' <summary>
    ''' The name is the path after TagItem, with "_S-2-T&lt;count&gt;" appended when later
    ''' changesets branch the same path again. Example: TagItem "repo/tags/", item "repo/tags/v1"
    ''' and a count of 2 give "v1_S-2-T2".
    ''' </summary>
    Private Shared Function Get_labelname(ByVal RS As DataRow) As String
        Dim Mlabel As String = NVL(RS("serveritem"), "")
        Dim CSid As Integer = NextChangesetSameLabel(Mlabel)

        Dim RETSTR As String = Mid(Mlabel, Len(TagItem) + 1)
        If CSid > 0 Then
            RETSTR = RETSTR & "_S-2-T" & CSid
        End If
        Check_errorChars(RETSTR)
        Return RETSTR
    End Function

    Private Shared Sub Check_errorChars(ByRef mpath As String)
        Dim MStr As String
        ' Each of these characters becomes "_", e.g. "rel/1.0" becomes "rel_1.0".
        Dim ErrorChar As String = "/:<>\|*?@"
        Dim i As Integer = 0
        For i = 0 To Len(ErrorChar) - 1
            MStr = ErrorChar.Substring(i, 1)
            mpath = mpath.Replace(MStr, "_")
        Next
    End Sub
    ''' <summary>
    ''' Each pass takes the next "/" segment and extends PrevItem. The TempFile row for PrevItem is
    ''' deleted only while segments remain, and never for "$" or the source root, so the path's
    ''' ancestors are removed while the path itself is kept.
    ''' </summary>
    Private Shared Sub Remove_PreviousFolders(ByVal ServerItem As String)
        Dim PrevItem As String = ""
        Dim MLocalitem As String
        Try

            While True
                If Len(ServerItem) = 0 Then
                    Exit While
                End If
                MLocalitem = Get_NextWord(ServerItem, "/")
                If PrevItem = "" Then
                    PrevItem = MLocalitem
                Else
                    PrevItem = PrevItem & "/" & MLocalitem
                End If
                If ServerItem <> "" And PrevItem <> "$" And PrevItem <> Mymain.Loldproject.Text Then

                    SQLstr = "Delete " & dbcreate.MigrationDB & ".dbo.TempFile   where  serveritem = '" & PrevItem.Replace("'", "''") & "'"
                    Qryexe(SQLstr, CN)

                End If
            End While
        Catch ex As Exception
            BasicModule.Add_Errors2("Update_Tag_False " & ex.Message, BasicModule.ErrorColor)

        End Try

    End Sub
    ''' <summary>
    ''' Produces the tbl_Namespace fullpath form: root to "$/project", "/" to "\", "_" to "&gt;",
    ''' and the first character forced to "$". Example: root "repo/trunk" and project "P" turn
    ''' "repo/trunk/my_dir" into "$\P\my&gt;dir".
    ''' </summary>
    Private Shared Function TFS_ServerItem(ByVal BranchFromPath As String) As String
        Dim Lastserveritem As String = ""
        Dim NewServerItem As String = ""
        Try
            Lastserveritem = BranchFromPath.Replace(Mymain.Loldproject.Text, "$/" & mProject).Replace("/", "\").Replace("_", ">")
            Lastserveritem = "$" & Mid(Lastserveritem, 2)
            If Mymain.Text.IndexOf("2005") > 0 Then
                Lastserveritem = Lastserveritem.Replace("$", ",")
            End If
            NewServerItem = Lastserveritem
        Catch ex As Exception
            BasicModule.Add_Errors2("TFS_ServerItem " & ex.Message, BasicModule.ErrorColor)
        End Try
        Return NewServerItem

    End Function
    ''' <summary>
    ''' Converts a source path to a server path: "repo/trunk/a" becomes "$/P/a" for root
    ''' "repo/trunk" and project "P". The first character is always replaced by "$", so an empty
    ''' input gives "$".
    ''' </summary>
    Private Shared Function New_ServerItem(ByVal ServerItem As String) As String
        Dim Lastserveritem As String = ""
        Dim NewServerItem As String = ""
        Try
            Lastserveritem = ServerItem.Replace(Mymain.Loldproject.Text, "$/" & mProject)
            Lastserveritem = "$" & Mid(Lastserveritem, 2)
            If Mymain.Text.IndexOf("2005") > 0 Then
                Lastserveritem = Lastserveritem.Replace("$", ",")
            End If
            NewServerItem = Lastserveritem
        Catch ex As Exception
            BasicModule.Add_Errors2("New_ServerItem " & ex.Message, BasicModule.ErrorColor)
        End Try
        Return NewServerItem

    End Function
    ''' <summary>
    ''' Reads one item at a migrated changeset, or the latest version for 0; an error is logged and
    ''' returns Nothing.
    ''' </summary>
    Private Shared Function Get_Item(ByVal ServerItem As String, ByVal VersionFrom As Integer) As Microsoft.TeamFoundation.VersionControl.Client.Item
        Dim CheckItem As Microsoft.TeamFoundation.VersionControl.Client.Item = Nothing
        Try

            CheckItem = VCS.GetItem(ServerItem, Get_Vs(VersionFrom), 0)
        Catch ex As Exception
            BasicModule.Add_Errors2("Get_Item " & ex.Message, BasicModule.ErrorColor)
        End Try
        Return CheckItem
    End Function
    ''' <summary>
    ''' 0 means the latest version; any other value becomes a "C&lt;n&gt;" changeset spec. A parse
    ''' error is logged and returns Nothing.
    ''' </summary>
    Private Shared Function Get_Vs(ByVal ChangeSetID As Integer) As VersionSpec
        Dim MVs As VersionSpec = Nothing
        Try

            If ChangeSetID <> 0 Then
                MVs = VersionSpec.ParseSingleSpec("C" & ChangeSetID.ToString(), VCS.AuthenticatedUser)
            Else
                MVs = VersionSpec.Latest
            End If
        Catch ex As Exception
            BasicModule.Add_Errors2("Get_VS " & ex.Message, BasicModule.ErrorColor)
        End Try
        Return MVs
    End Function

#End Region
    ''' <summary>
    ''' Appends a colored line "message changesetid-csnumber serveritem" to RichTextBox2. If RS
    ''' lacks one of those columns, the write throws and the message goes to the console instead.
    ''' </summary>
    Public Shared Sub VC_Errors(ByVal Mstr As String, ByVal RS As DataRow, ByVal mColor As Color)
        Try
            Mymain.RichTextBox2.Visible = True
            Mymain.RichTextBox2.SelectionColor = mColor
            Mymain.RichTextBox2.SelectedText = Mstr & " " & RS("Changesetid") & "-" & RS("csnumber") & " " & RS("serveritem") & vbCrLf
            Mymain.RichTextBox2.ScrollToCaret()
        Catch ex As Exception
            Console.WriteLine("VC_Errors : {0}", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces Type and serveritem in every versionfile row with decryptText of Field1 and Field2,
    ''' and writes the changes back through the adapter. Type is keyed by csnumber then changesetid,
    ''' and serveritem by changesetid then csnumber; the order differs between the two calls.
    ''' </summary>
    Private Shared Sub Get_VersionDecrypt()
        Dim TmpDataset As New DataSet
        Dim tmprow As DataRow
        Dim UsqlDA As SqlClient.SqlDataAdapter
        Try
            SQLstr = "select changesetid,csnumber,type,serveritem,field1,field2 from " & dbcreate.MigrationDB & ".dbo.versionfile"
            UsqlDA = MyUsqlAdapter(SQLstr, CN)
            UsqlDA.Fill(TmpDataset)
            For Each tmprow In TmpDataset.Tables(0).Rows

                tmprow("Type") = decryptText(tmprow("Field1"), tmprow("csnumber"), tmprow("changesetid"))
                tmprow("serveritem") = decryptText(tmprow("Field2"), tmprow("changesetid"), tmprow("csnumber"))

            Next
            UsqlDA.Update(TmpDataset)

        Catch ex As Exception
            BasicModule.Add_Errors1("Get_VersionDecrypt " & ex.Message, BasicModule.ErrorColor)
        End Try
    End Sub

    ''' <summary>
    ''' Starts the checkout of a revision's files into the spooler.
    ''' </summary>
    Private Shared Sub Spool_Revision(ByVal Row As DataRow)
        ' The spooler is cleared before the next checkout so files from the previous revision
        ' cannot be mistaken for this one's.
        RecursiveDirectoryDelete(SpoolerPath)
        Application.DoEvents()
        SvnRevision = NVL(Row.Item("Svnrevision"), 0)
        TFSrevision = NVL(Row.Item("ChangesetID"), 0)
        ' Resetting the flag makes the next Move_mainchangeset wait for this checkout.
        SVNChangesetmoved = False
        ' SvnFilesCheckout.Run is not waited on here; Move_mainchangeset waits for it through
        ' Check_process.
        SvnFilesCheckout.Run(Get_SvnCheckoutFileArgs(SpoolerPath, SvnRevision, TFSrevision))
    End Sub

    Private Shared Function Move_mainchangeset() As Boolean
        If SVNChangesetmoved = True Then
            Return True
        End If
        Return Check_process(SpoolerPath, "")
    End Function
    ''' <summary>
    ''' Checks out one server item into LocalrootPath at mVfrom, tagged with the spooled revision's
    ''' TFS number. It first waits on Move_mainchangeset, so it never starts while the revision
    ''' spool is still pending. An empty item or a failed spool returns False.
    ''' </summary>
    Private Shared Function ServerItem_checkout(ByVal Serveritem As String, ByVal mVfrom As Integer) As Boolean
        If Serveritem = "" Then

            Exit Function

        End If
        If Move_mainchangeset() = False Then
            Exit Function
        End If
        SvnFilesCheckout.Run(Get_SvnCheckoutFileArgs(LocalrootPath, mVfrom, TFSrevision, Serveritem))
        Return Check_process(LocalrootPath, Serveritem)
    End Function

    ''' <summary>
    ''' Gets the branch source into the workspace at the migrated branch version, overwriting local
    ''' files and fetching everything, so a later undelete and edit start from that content. Errors
    ''' are logged.
    ''' </summary>
    Private Shared Sub Checkout_BranchFrom(ByVal RS As DataRow)
        Try
            Dim BranchFroms As String = New_ServerItem(RS("BranchFromPath"))

            If RS("BranchedFromVersion").ToString() = "" Then
                VC_Errors("Checkout_Branchfrom BRANCH Vesrion Not Found", RS, ErrorColor)
                Exit Sub
            End If
            Dim csNo As Integer = RS("BranchedFromVersion")
            Dim xArgs(0) As String
            xArgs(0) = BranchFroms

            Dim vscsno As VersionSpec = VersionSpec.ParseSingleSpec("C" & Get_ChangeSetNewID(csNo, NVL(RS("Type"), ""), True), VCS.AuthenticatedUser)

            WS.Get(xArgs, vscsno, RecursionType.Full, GetOptions.Overwrite Or GetOptions.GetAll)

            Application.DoEvents()
        Catch ex As Exception
            VC_Errors("Checkout  " & ex.Message, RS, BasicModule.WarningColor)
        End Try

    End Sub
    ''' <summary>
    ''' Looks for deleted versions of the branch source. The first one whose changeset is newer than
    ''' the migrated branch version sets Doedit, fetches the source via Checkout_BranchFrom and
    ''' returns its DeletionId. A version of 0, an unmapped version or an error returns 0.
    ''' </summary>
    Private Shared Function DeletionId(ByVal RS As DataRow, ByRef Doedit As Boolean) As Integer
        Dim ChangeSetId As Integer = 0
        Try
            Dim mFrom As Integer = RS("BranchedFromVersion")
            If mFrom = 0 Then
                Return ChangeSetId
            End If
            Dim BranchFroms As String = New_ServerItem(RS("BranchFromPath"))

            If RS("BranchedFromVersion").ToString() = "" Then
                VC_Errors("Checkout_Branchfrom BRANCH Vesrion Not Found", RS, ErrorColor)
                Return ChangeSetId
            End If
            Dim csNo As Integer = Get_ChangeSetNewID(mFrom, NVL(RS("Type"), ""), True)
            If csNo <= 0 Then
                Return ChangeSetId
            End If
            Dim mItemSet As ItemSet = VCS.GetItems(BranchFroms, VersionSpec.Latest, RecursionType.None, DeletedState.Deleted, ItemType.Any)
            Dim citems() As Item = mItemSet.Items
            Dim citem As Item
            For Each citem In citems
                If citem.DeletionId <> 0 Then
                    If citem.ChangesetId > csNo Then
                        Doedit = True
                        Checkout_BranchFrom(RS)
                        ChangeSetId = citem.DeletionId
                        Return ChangeSetId
                    End If
                End If

            Next
        Catch ex As Exception
            VC_Errors("DeletionID " & ex.Message, RS, BasicModule.WarningColor)
        End Try
        Return ChangeSetId
    End Function
End Class
