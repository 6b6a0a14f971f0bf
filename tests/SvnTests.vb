Imports System.Data.SqlClient
Imports Microsoft.TeamFoundation.VersionControl.Client

''' <summary>
''' J5-J9, J14, J15: the SVN tab's jobs on a repository made with svnadmin and svnmucc, and the
''' rules they rest on. The repository (project "proj", tag path "tags"):
''' r1 CORP\alice adds trunk/a.txt, b.txt, dir/c.txt, tags, branches; r2 bob edits a.txt, deletes
''' b.txt and sets a property on dir (a folder edit); r3 CORP\alice copies trunk@2 to branches/br1;
''' r4 bob tags trunk@3 as tags/v1:0@b; r5 bob adds a folder outside the project; r6 CORP\alice
''' edits a.txt and moves dir/c.txt to dir/d.txt; r7 bob copies trunk/a.txt@5 to a4.txt; r8 bob
''' deletes the tag and r9 bob makes it again from trunk@7.
''' Each run's projects get a time stamp, so the tests can run again on the same servers.
''' </summary>
Public Class SvnTests
    Private Shared RepoPath As String
    Private Shared ReadOnly Work As String = IO.Path.Combine(IO.Path.GetTempPath, "SvnTests")
    Private Shared ReadOnly Stamp As String = Now.ToString("HHmmss")

    Private Shared Sub Run(ByVal Exe As String, ByVal Args As String)
        Using P As Process = Process.Start(New ProcessStartInfo(Exe, Args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .WorkingDirectory = Work})
            P.StandardOutput.ReadToEnd()
            Dim Err As String = P.StandardError.ReadToEnd()
            P.WaitForExit()
            If P.ExitCode <> 0 Then Throw New Exception(Exe & " " & Args & ": " & Err)
        End Using
    End Sub

    Private Shared Function Repo() As String
        If RepoPath IsNot Nothing Then Return RepoPath
        If IO.Directory.Exists(Work) Then IO.Directory.Delete(Work, True)
        IO.Directory.CreateDirectory(Work)
        For Each Content As String In {"a1", "a2", "a3", "b1", "c1"}
            IO.File.WriteAllText(IO.Path.Combine(Work, Content), Content & vbLf)
        Next
        Dim Path As String = IO.Path.Combine(Work, "repo")
        Run("svnadmin", "create """ & Path & """")
        Dim Commits As String() = {
            "CORP\alice|mkdir proj mkdir proj/trunk mkdir proj/trunk/dir mkdir proj/tags mkdir proj/branches put a1 proj/trunk/a.txt put b1 proj/trunk/b.txt put c1 proj/trunk/dir/c.txt",
            "bob|put a2 proj/trunk/a.txt rm proj/trunk/b.txt propset p v proj/trunk/dir",
            "CORP\alice|cp 2 proj/trunk proj/branches/br1",
            "bob|cp 3 proj/trunk proj/tags/v1:0@b",
            "bob|mkdir other",
            "CORP\alice|put a3 proj/trunk/a.txt mv proj/trunk/dir/c.txt proj/trunk/dir/d.txt",
            "bob|cp 5 proj/trunk/a.txt proj/trunk/a4.txt",
            "bob|rm proj/tags/v1:0@b",
            "bob|cp 7 proj/trunk proj/tags/v1:0@b"}
        For i As Integer = 0 To Commits.Length - 1
            Dim Part As String() = Commits(i).Split("|"c)
            Run("svnmucc", "-U ""file://" & Path & """ -m ""log " & (i + 1) & """ --username """ & Part(0).Replace("\", "\\") & """ " & Part(1))
        Next
        RepoPath = Path
        Return Path
    End Function

    ''' <summary>A new run on the SVN tab for the project, with the repository's settings.</summary>
    Private Shared Sub Prepare(ByVal Project As String, Optional ByVal Old As Boolean = False, Optional ByVal Path As String = Nothing)
        Dim DBPath As String = If(Path, Repo())
        Host.NewRun(Project & Stamp)
        OnUI(Sub()
                 Mymain.TabControl1.SelectedTab = Mymain.SVN
                 Mymain.DBPath.Text = DBPath
                 Mymain.SvnProject.Text = "proj"
                 Mymain.TagPath.Text = "tags"
                 Mymain.SvnTrusted.Checked = True
                 Mymain.Svnold.Checked = Old
                 Mymain.OldRev.Checked = False
                 Mymain.Originaldate.Checked = False
                 Mymain.RichTextBox1.Clear()
                 Mymain.RichTextBox2.Clear()
             End Sub)
    End Sub

    ''' <summary>Rows of a query on the SQL Server stand-in (values as @p0, @p1...).</summary>
    Private Shared Function Rows(ByVal Sql As String, ByVal ParamArray Values() As Object) As DataRow()
        Dim T As New DataTable
        Using CN As New SqlConnection(VC_Restore.SqlConStr & ";Pooling=false"), DA As New SqlDataAdapter(Sql.Replace("DB.", dbcreate.MigrationDB & ".dbo."), CN)
            For i As Integer = 0 To Values.Length - 1
                DA.SelectCommand.Parameters.AddWithValue("@p" & i, Values(i))
            Next
            DA.Fill(T)
        End Using
        Return T.Rows.Cast(Of DataRow).ToArray()
    End Function

    Private Shared Function Joined(ByVal Sql As String) As String()
        Return Rows(Sql).Select(Function(R) String.Join(" ", R.ItemArray)).ToArray()
    End Function

    ''' <summary>The latest content of a file of the team project in TFS (tbl_Version, tbl_Content).</summary>
    Private Shared Function TfsFile(ByVal Item As String) As String
        Dim Found As DataRow() = Rows("select c.Content from TfsVersionControl.dbo.tbl_Version v inner join TfsVersionControl.dbo.tbl_Content c on c.FileId = v.FileId where v.FullPath = @p0 and v.VersionTo = 2147483647 and v.DeletionId = 0", "$\" & VC_Restore.mProject & "\" & Item & "\")
        Return If(Found.Length = 0, Nothing, Text.Encoding.UTF8.GetString(Found(0)(0)).TrimEnd)
    End Function

    ''' <summary>The TFS changeset made for each SVN revision (0: none, -1: not replayed).</summary>
    Private Shared Function NewIds() As Dictionary(Of Integer, Integer)
        Return Rows("select ChangeSetId, ChangeSetNewId from DB.tbl_ChangeSet").ToDictionary(Function(R) CInt(R(0)), Function(R) CInt(NVL(R(1), -1)))
    End Function

    ''' <summary>Each migrated file's content, and which revisions made changesets.</summary>
    Private Shared Sub AssertMigrated()
        Dim Ids As Dictionary(Of Integer, Integer) = NewIds()
        Assert.Equal({1, 2, 3, 4, 6, 7, 8, 9}, Ids.Keys.OrderBy(Function(K) K))
        Assert.Equal({0, 0, 0}, {Ids(4), Ids(8), Ids(9)})
        Dim Made As Integer() = {Ids(1), Ids(2), Ids(3), Ids(6), Ids(7)}
        Assert.True(Made(0) > 0 And Made.Zip(Made.Skip(1), Function(A, B) B > A).All(Function(Up) Up), String.Join(",", Made))
        ' a4.txt is a.txt@5: r5 is not in the project and r4 made no changeset, so the branch
        ' is taken from r3's changeset (Get_ChangeSetNewID walks back), where a.txt is a2.
        Assert.Equal({"a3", "a2", "a2", "c1", Nothing}, {"trunk\a.txt", "trunk\a4.txt", "branches\br1\a.txt", "trunk\dir\d.txt", "trunk\dir\c.txt"}.Select(AddressOf TfsFile))
    End Sub

    <Fact>
    Public Sub J5_Analyze_LoadsTheHistoryReportsFindingsAndListsCommitters()
        Prepare("SvnJ5")
        Dim Started As Date = Now.AddSeconds(-1)
        OnUI(Sub() Mymain.ANALYZEBUTTON.PerformClick())
        Assert.Equal({"1 CORP\alice log 1", "2 bob log 2", "4 bob log 4", "6 CORP\alice log 6", "9 bob log 9"}, Joined("select ChangeSetId, Committer, Comment from DB.tbl_ChangeSet where ChangeSetId in (1, 2, 4, 5, 6, 9) order by ChangeSetId"))
        Dim Changes As String() = Joined("select ChangeSetId, Type, ServerItem, BranchFromPath, BranchedFromVersion from DB.versionfile order by ChangeSetId, CSNumber")
        Assert.Equal("1 Add proj  ", Changes(0))
        For Each Change As String In {"1 Add proj/trunk/dir/c.txt  ", "2 Edit proj/trunk/a.txt  ", "2 Delete proj/trunk/b.txt  ", "2 Edit proj/trunk/dir  ", "3 Branch proj/branches/br1 proj/trunk 2", "4 Branch proj/tags/v1:0@b proj/trunk 3", "6 Branch proj/trunk/dir/d.txt proj/trunk/dir/c.txt 5", "6 Delete proj/trunk/dir/c.txt  ", "8 Delete proj/tags/v1:0@b  "}
            Assert.Contains(Change, Changes)
        Next
        OnUI(Sub()
                 Assert.Contains("Folder Edit -> Rev No. 2 Server Item proj/trunk/dir", Mymain.RichTextBox1.Text)
                 Assert.Contains("Analyzing Complete!", Mymain.RichTextBox1.Text)
                 Assert.Equal({"alice", "bob"}, CType(Mymain.Fuser.DataSource, DataTable).Rows.Cast(Of DataRow).Select(Function(R) R("UserFrom").ToString).OrderBy(Function(U) U))
             End Sub)
        Dim Report As String = IO.Path.Combine(Host.BuildFolder, BasicModule.Analyze_eFile)
        Assert.True(IO.File.GetLastWriteTime(Report) >= Started)
        Assert.Contains("Folder Edit -> Rev No. 2", IO.File.ReadAllText(Report))
        Assert.Equal({"alice", "bob"}, Joined("select UserFrom from DB.UserMapping order by UserFrom"))
    End Sub

    <Fact>
    Public Sub J6_J9_Svn2Tfs_OneChangesetPerRevisionWithBranchesRenameLabelsAndMappedCommitter()
        Prepare("SvnJ6")
        Dim Started As Date = Now.AddSeconds(-1)
        OnUI(Sub()
                 Mymain.ANALYZEBUTTON.PerformClick()
                 Dim Alice As DataRow = CType(Mymain.Fuser.DataSource, DataTable).Select("UserFrom = 'alice'")(0)
                 Alice("UserToId") = "alice2"
                 Alice("UserToName") = "Alice Two"
                 Mymain.OldRev.Checked = True
                 Mymain.SVN2TFSButton.PerformClick()
                 Mymain.OldRev.Checked = False
                 Assert.Contains("Migration Complete!", Mymain.RichTextBox2.Text)
             End Sub)
        Assert.True(IO.File.GetLastWriteTime(IO.Path.Combine(Host.BuildFolder, BasicModule.Migration_eFile)) >= Started)
        Assert.Equal({"alice2 Alice Two"}, Joined("select UserToId, UserToName from DB.UserMapping where UserFrom = 'alice'"))
        Assert.Equal({"alice2", "Alice Two"}, {dbcreate.UserIDMap("alice"), dbcreate.UserNameMap("alice")})
        AssertMigrated()
        Dim Ids As Dictionary(Of Integer, Integer) = NewIds()
        Dim Project As String = "$/" & VC_Restore.mProject & "/"
        Dim History As New Dictionary(Of Integer, Changeset)
        OnUI(Sub()
                 Dim VCS As VersionControlServer = TfsUtil.m_TFS.GetService(GetType(VersionControlServer))
                 For Each CS As Changeset In VCS.QueryHistory(Project, VersionSpec.Latest, 0, RecursionType.Full, Nothing, Nothing, Nothing, Integer.MaxValue, True, False)
                     History(CS.ChangesetId) = CS
                 Next
             End Sub)
        Assert.Equal(5, History.Count)
        Dim Change = Function(Rev As Integer, Item As String) History(Ids(Rev)).Changes.Where(Function(C) C.Item.ServerItem = Project & Item).Select(Function(C) C.ChangeType.ToString).FirstOrDefault()
        Assert.Equal({"Add, Edit, Encoding", "Add, Encoding", "Edit", "Delete", "Branch", "Edit", "Branch", "Delete", "Branch"},
                     {Change(1, "trunk/b.txt"), Change(1, "trunk/dir"), Change(2, "trunk/a.txt"), Change(2, "trunk/b.txt"), Change(3, "branches/br1"), Change(6, "trunk/a.txt"), Change(6, "trunk/dir/d.txt"), Change(6, "trunk/dir/c.txt"), Change(7, "trunk/a4.txt")})
        ' J9: alice (committed as CORP\alice) is mapped; bob is not, so the TFS user commits.
        Assert.Equal({"alice2", "alice2"}, {History(Ids(1)).Committer, History(Ids(6)).Committer})
        Assert.NotEqual("alice2", History(Ids(2)).Committer)
        Assert.StartsWith("log 2 Original Checkin:<2>", History(Ids(2)).Comment)
        ' Labels: ':' and '@' of "v1:0@b" become '_'; the tag made again in r9 gives r4's "_S-2-T1".
        ' (The stand-in keeps labels by name only, so earlier runs' items are left out.)
        Dim Labelled = Function(Label As String) Rows("select v.FullPath from TfsVersionControl.dbo.tbl_Label l inner join TfsVersionControl.dbo.tbl_LabelEntry e on e.LabelId = l.LabelId inner join TfsVersionControl.dbo.tbl_Version v on v.ItemId = e.ItemId and v.VersionFrom = e.VersionFrom where l.LabelName = @p0", Label).Select(Function(R) R(0).ToString.Replace("$\" & VC_Restore.mProject & "\trunk\", "")).Where(Function(P) Not P.StartsWith("$")).OrderBy(Function(P) P)
        Assert.Equal({"", "a.txt\", "dir\", "dir\c.txt\"}, Labelled("v1_0_b_S-2-T1"))
        Assert.Equal({"", "a.txt\", "a4.txt\", "dir\", "dir\d.txt\"}, Labelled("v1_0_b"))
    End Sub

    <Fact>
    Public Sub J5_J6_Svnold_AnalyzeExeLayoutIsDecryptedAndMigratedFromFileContent()
        Prepare("SvnOld", Old:=True)
        OnUI(Sub() Mymain.ANALYZEBUTTON.PerformClick())
        ' analyze.exe writes Field1 and Field2 only; Type and ServerItem come from Get_VersionDecrypt.
        Dim Edit As DataRow = Rows("select FileContent from DB.versionfile where ChangeSetId = 6 and Type = 'Edit' and ServerItem = 'proj/trunk/a.txt'").Single()
        Assert.Equal("a3" & vbLf, Text.Encoding.UTF8.GetString(Edit(0)))
        OnUI(Sub()
                 Mymain.SVN2TFSButton.PerformClick()
                 Mymain.Svnold.Checked = False
             End Sub)
        AssertMigrated()
    End Sub

    <Fact>
    Public Sub J7_Check_ReportsFolderEditsAddsAfterAddsEditsAfterDeletesAndTagChanges()
        Prepare("SvnJ7")
        OnUI(Sub() Assert.True(dbcreate.Create_DataBase()))
        ' Rows as "ChangeSetId CSNumber Type ServerItem FileType".
        For Each Row As String In {"1 1 Add proj 1", "2 1 Edit proj/trunk/dir 1", "2 2 Add proj/trunk/x.txt 2", "2 3 Add proj/trunk/x.txt 2",
                                   "3 1 Add proj/trunk/x.txt 2", "4 1 Add proj/trunk/X.txt 2", "5 1 Edit proj/trunk/y.txt 2", "6 1 Add proj/trunk/z.txt 2",
                                   "7 1 Delete proj/trunk/z.txt 2", "7 2 Edit proj/trunk/z.txt 2", "8 1 Branch proj/tags/v1 1", "8 2 Add proj/tags/v1/f.txt 2", "8 3 Edit proj/tags/v1/f.txt 2"}
            Rows("insert into DB.versionfile (ChangeSetId, CSNumber, Type, ServerItem, FileType) values (@p0, @p1, @p2, @p3, @p4)", Row.Split(" "c))
        Next
        OnUI(Sub()
                 Mymain.CHECKBUTTON.PerformClick()
                 Assert.Equal({"Folder Edit -> Rev No. 2 Server Item proj/trunk/dir",
                               "ADD after ADD -> Rev = 2 Old Item = proj/trunk/x.txt New Item = proj/trunk/x.txt",
                               "ADD after ADD -> Rev = 4 Old Item = proj/trunk/x.txt New Item = proj/trunk/X.txt",
                               "Edit after Delete -> Rev = 7 Old Item = proj/trunk/z.txt New Item = proj/trunk/z.txt",
                               "Tag Add -> Rev No. 8 Server Item proj/tags/v1/f.txt",
                               "Tag Edit -> Rev No. 8 Server Item proj/tags/v1/f.txt"}, Mymain.RichTextBox1.Lines.Where(Function(L) L.Contains("->")))
                 Assert.Contains("Analyzing Complete!", Mymain.RichTextBox1.Text)
             End Sub)
    End Sub

    <Fact>
    Public Sub J8_Undo_DropsTheMigrationDatabase()
        Prepare("SvnJ8")
        OnUI(Sub() Assert.True(dbcreate.Create_DataBase()))
        Assert.Empty(Rows("select * from DB.UserMapping"))
        OnUI(Sub() Mymain.UNDO_Button.PerformClick())
        Assert.ThrowsAny(Of SqlException)(Function() Rows("select * from DB.UserMapping"))
    End Sub

    <Fact>
    Public Sub J14_ToolWindow_ShowsTheToolsLinesAndItsErrorsInRedThenClose()
        Prepare("SvnJ14", Path:=IO.Path.Combine(Work, "missing"))
        Dim Shown As String = "", Pressed As String = ""
        OnUI(Sub()
                 Dim Box As RichTextBox = Svnmigration.Controls.Find("VssOutput", True)(0)
                 Dim Keep As EventHandler = Sub() If Box.TextLength > 0 Then Shown = Box.Rtf
                 Dim Press As EventHandler = Sub() Pressed = Svnmigration.btnStop.Text
                 AddHandler Box.TextChanged, Keep
                 AddHandler Svnmigration.btnStop.Click, Press
                 Mymain.ANALYZEBUTTON.PerformClick()
                 RemoveHandler Box.TextChanged, Keep
                 RemoveHandler Svnmigration.btnStop.Click, Press
             End Sub)
        Assert.Equal("Close", Pressed)
        Assert.Equal("X", Svnmigration.MyReport)
        ' The tool's line in black (color 0), its error (standard error) in red (color 1).
        Assert.Matches("\\colortbl \\red0\\green0\\blue0;\\red255\\green0\\blue0;}[\s\S]* Reading the history of proj in [^\\]*\\par\s*\\cf1 svn log: svn: E170013", Shown)
        OnUI(Sub()
                 Dim Errors As RichTextBox = Mymain.RichTextBox1
                 Errors.Select(Errors.Text.IndexOf("svn log: svn: E170013"), 5)
                 Assert.Equal(Color.Red, Errors.SelectionColor)
             End Sub)
    End Sub

    <Fact>
    Public Sub J15_Cancel_EndsTheCheckoutAndTheMigrationStopsAtTheNextRevision()
        Prepare("SvnJ15")
        Dim Pid As Integer = 0
        OnUI(Sub()
                 Mymain.ANALYZEBUTTON.PerformClick()
                 Dim Watch As New Timer With {.Interval = 5}
                 AddHandler Watch.Tick, Sub()
                                            Try
                                                If SvnFilesCheckout.Checkoutprocess Then Pid = SvnFilesCheckout.P.Id
                                            Catch ex As Exception
                                                Exit Sub
                                            End Try
                                            If Pid = 0 Then Exit Sub
                                            Watch.Stop()
                                            Mymain.CancelBUTTON.PerformClick()
                                        End Sub
                 Watch.Start()
                 Mymain.SVN2TFSButton.PerformClick()
                 Watch.Dispose()
             End Sub)
        Assert.NotEqual(0, Pid)
        Assert.ThrowsAny(Of ArgumentException)(Function() Process.GetProcessById(Pid))
        Assert.Equal("X", SvnFilesCheckout.MyReport)
        ' The checkout cancelled was the spooler's for r2, started while r1 was replayed.
        Assert.Equal({2, 3, 4, 6, 7, 8, 9}, NewIds().Where(Function(Id) Id.Value = -1).Select(Function(Id) Id.Key).OrderBy(Function(K) K))
    End Sub
End Class
