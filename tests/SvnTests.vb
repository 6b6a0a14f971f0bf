Imports System.IO
Imports Microsoft.TeamFoundation.VersionControl.Client

''' <summary>J5-J9, J14, J15: the SVN tab's jobs and their rules, on the repository Repo makes.</summary>
Public Class SvnTests
	''' <summary>
	''' Lazy builds the repository on first use only, so every test in the class shares one
	''' repository.
	''' </summary>
	Private Shared ReadOnly RepoPath As New Lazy(Of String)(AddressOf Repo)
	''' <summary>
	''' Repo rebuilds it from scratch; the tools run with it as working directory, so svnmucc put
	''' finds the content files by bare name.
	''' </summary>
	Private Shared ReadOnly Work As String = Path.Combine(Path.GetTempPath, "SvnTests")

	''' <summary>Runs a tool in Work; throws on failure.</summary>
	Private Shared Sub Run(Exe As String, Args As String)
		Using P = Process.Start(New ProcessStartInfo(Exe, Args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .WorkingDirectory = Work})
			' Standard output is read and dropped; standard error is kept only for the exception
			' message.
			P.StandardOutput.ReadToEnd()
			Dim Err = P.StandardError.ReadToEnd()
			P.WaitForExit()
			' A non-zero exit code makes the whole repository build fail with the command line and
			' its error text.
			If P.ExitCode <> 0 Then Throw New Exception(Exe & " " & Args & ": " & Err)
		End Using
	End Sub

	''' <summary>Makes the repository r1-r9 by CORP\alice and bob (once: RepoPath).</summary>
	Private Shared Function Repo() As String
		' Leftovers from an earlier run are deleted, so svnadmin create starts on an empty folder.
		If Directory.Exists(Work) Then Directory.Delete(Work, True)
		Directory.CreateDirectory(Work)
		' Each content file holds its own name and a line feed, so "a2" is what a.txt reads after
		' r2; TfsFile trims the line feed.
		For Each Content In {"a1", "a2", "a3", "b1", "c1", "c2"}
			File.WriteAllText(Path.Combine(Work, Content), Content & vbLf)
		Next
		Dim Folder = Path.Combine(Work, "repo")
		Run("svnadmin", "create """ & Folder & """")
		' r5 is outside the project; r8 deletes the tag, r9 makes it again.
		Dim Commits = {
			"CORP\alice|mkdir proj mkdir proj/trunk mkdir proj/trunk/dir mkdir proj/tags mkdir proj/branches put a1 proj/trunk/a.txt put b1 proj/trunk/b.txt put c1 proj/trunk/dir/c.txt",
			"bob|put a2 proj/trunk/a.txt rm proj/trunk/b.txt propset p v proj/trunk/dir put c2 proj/trunk/dir/c.txt",
			"CORP\alice|cp 2 proj/trunk proj/branches/br1",
			"bob|cp 3 proj/trunk proj/tags/v1:0@b",
			"bob|mkdir other",
			"CORP\alice|put a3 proj/trunk/a.txt mv proj/trunk/dir/c.txt proj/trunk/dir/d.txt",
			"bob|cp 5 proj/trunk/a.txt proj/trunk/a4.txt",
			"bob|rm proj/tags/v1:0@b",
			"bob|cp 7 proj/trunk proj/tags/v1:0@b"}
		' Commit i becomes revision i + 1 with the log message "log i+1", the text J5 reads back
		' as Comment.
		For i = 0 To Commits.Length - 1
			' Author before the bar, svnmucc actions after it.
			Dim Part = Commits(i).Split("|"c)
			' The backslash in CORP\alice is doubled on the command line; the history J5 loads
			' shows the committer as CORP\alice.
			Run("svnmucc", "-U ""file://" & Folder & """ -m ""log " & (i + 1) & """ --username """ & Part(0).Replace("\", "\\") & """ " & Part(1))
		Next
		Return Folder
	End Function

	''' <summary>A new run on the SVN tab with the repository's settings.</summary>
	Private Shared Sub Prepare(Project As String, Optional Old As Boolean = False, Optional Path As String = Nothing)
		' If only evaluates RepoPath.Value when no path is given, so a test with its own path
		' never builds the shared repository.
		Dim DBPath = If(Path, RepoPath.Value)
		NewProject(Project)
		OnUI(Sub()
			' Every option is set explicitly, since the main window is one instance shared by all
			' tests.
			Mymain.TabControl1.SelectedTab = Mymain.SVN
			Mymain.DBPath.Text = DBPath
			Mymain.SvnProject.Text = "proj"
			Mymain.TagPath.Text = "tags"
			Mymain.SvnTrusted.Checked = True
			Mymain.Svnold.Checked = Old
			Mymain.OldRev.Checked = False
			Mymain.Originaldate.Checked = False
			' Both boxes are cleared so assertions see only this test's output.
			Mymain.RichTextBox1.Clear()
			Mymain.RichTextBox2.Clear()
		End Sub)
	End Sub

	''' <summary>A file's content in the team project in TFS at a changeset (default: the latest).</summary>
	Private Shared Function TfsFile(Item As String, Optional Changeset As Integer = Integer.MaxValue) As String
		' Paths are stored as $\project\item\ with backslashes and a trailing one; a row counts
		' when the changeset lies between VersionFrom and VersionTo and it is not deleted, and
		' Integer.MaxValue gives the latest. No row gives Nothing, which is how a moved file
		' reads.
		Return Rows("select c.Content from TfsVersionControl.dbo.tbl_Version v inner join TfsVersionControl.dbo.tbl_Content c on c.FileId = v.FileId where v.FullPath = @p0 and v.VersionFrom <= @p1 and v.VersionTo >= @p1 and v.DeletionId = 0", "$\" & VC_Restore.mProject & "\" & Item & "\", Changeset).Select(Function(R) Utf8(R(0)).TrimEnd).FirstOrDefault()
	End Function

	''' <summary>The TFS changeset made for each SVN revision (0: none, -1: not replayed).</summary>
	Private Shared Function NewIds() As Dictionary(Of Integer, Integer)
		' NVL turns a NULL ChangeSetNewId into -1.
		Return Rows("select ChangeSetId, ChangeSetNewId from DB.tbl_ChangeSet").ToDictionary(Function(R) CInt(R(0)), Function(R) CInt(NVL(R(1), -1)))
	End Function

	''' <summary>Which revisions made changesets, and each migrated file's content.</summary>
	Private Shared Sub AssertMigrated()
		Dim Ids = NewIds()
		' r5 touches only "other", so it is never loaded.
		Assert.Equal({1, 2, 3, 4, 6, 7, 8, 9}, Ids.Keys.OrderBy(Function(K) K))
		' r4, r8 and r9 only touch the tag and made no changeset.
		Assert.Equal({0, 0, 0}, {Ids(4), Ids(8), Ids(9)})
		Dim Made = {Ids(1), Ids(2), Ids(3), Ids(6), Ids(7)}
		Assert.True(Made(0) > 0)
		' Distinct and already ascending means one new changeset per revision, created in revision
		' order.
		Assert.Equal(Made.Distinct().OrderBy(Function(Id) Id), Made)
		' a4.txt is a.txt@5; r5 (not in proj) and r4 made no changeset: the walk back gives r3's a2.
		Assert.Equal({"a3", "a2", "a2", "c2", Nothing}, {"trunk\a.txt", "trunk\a4.txt", "branches\br1\a.txt", "trunk\dir\d.txt", "trunk\dir\c.txt"}.Select(Function(Item) TfsFile(Item)))
		' Each changeset holds its own revision's files: r1's c.txt, edited in r2.
		Assert.Equal({"c1", "c2"}, {TfsFile("trunk\dir\c.txt", Ids(1)), TfsFile("trunk\dir\c.txt", Ids(2))})
	End Sub

	<Fact>
	Public Sub J5_Analyze_LoadsTheHistoryReportsFindingsAndListsCommitters()
		Prepare("SvnJ5")
		' One second of slack, so a report written in the same second still counts.
		Dim Started = Now.AddSeconds(-1)
		OnUI(Sub() Mymain.ANALYZEBUTTON.PerformClick())
		' Joined gives each row's columns joined by spaces; r5 is asked for and must be absent.
		Assert.Equal({"1 CORP\alice log 1", "2 bob log 2", "4 bob log 4", "6 CORP\alice log 6", "9 bob log 9"}, Joined("select ChangeSetId, Committer, Comment from DB.tbl_ChangeSet where ChangeSetId in (1, 2, 4, 5, 6, 9) order by ChangeSetId"))
		Dim Changes = Joined("select ChangeSetId, Type, ServerItem, BranchFromPath, BranchedFromVersion from DB.versionfile order by ChangeSetId, CSNumber")
		' The root folder add comes first; the two trailing spaces are the empty branch columns.
		Assert.Equal("1 Add proj  ", Changes(0))
		' Except being empty means all these rows are present, whatever else was loaded; r6's move
		' shows as a branch from c.txt at r5 plus a delete.
		Assert.Empty({"1 Add proj/trunk/dir/c.txt  ", "2 Edit proj/trunk/a.txt  ", "2 Delete proj/trunk/b.txt  ", "2 Edit proj/trunk/dir  ", "3 Branch proj/branches/br1 proj/trunk 2", "4 Branch proj/tags/v1:0@b proj/trunk 3", "6 Branch proj/trunk/dir/d.txt proj/trunk/dir/c.txt 5", "6 Delete proj/trunk/dir/c.txt  ", "8 Delete proj/tags/v1:0@b  "}.Except(Changes))
		OnUI(Sub()
			Assert.Contains("Folder Edit -> Rev No. 2 Server Item proj/trunk/dir", Mymain.RichTextBox1.Text)
			Assert.Contains("Analyzing Complete!", Mymain.RichTextBox1.Text)
			' The domain is cut from CORP\alice, so both committers appear as plain names.
			Assert.Equal({"alice", "bob"}, CType(Mymain.Fuser.DataSource, DataTable).Rows.Cast(Of DataRow).Select(Function(R) R("UserFrom").ToString).OrderBy(Function(U) U))
		End Sub)
		' The report lands in the build folder, the UI thread's current directory.
		Dim Report = Path.Combine(Host.BuildFolder, Analyze_eFile)
		Assert.True(File.GetLastWriteTime(Report) >= Started)
		Assert.Contains("Folder Edit -> Rev No. 2", File.ReadAllText(Report))
		' Analyze also fills the mapping table with one row per committer.
		Assert.Equal({"alice", "bob"}, Joined("select UserFrom from DB.UserMapping order by UserFrom"))
	End Sub

	<Fact>
	Public Sub J6_J9_Svn2Tfs_OneChangesetPerRevisionWithBranchesRenameLabelsAndMappedCommitter()
		Prepare("SvnJ6")
		Dim Started = Now.AddSeconds(-1)
		OnUI(Sub()
			Mymain.ANALYZEBUTTON.PerformClick()
			' The grid has no new row at its foot: the mapping rows are the program's to add.
			Assert.Equal(CType(Mymain.Fuser.DataSource, DataTable).Rows.Count, Mymain.Fuser.Rows.Count)
			' The mapping is edited in the grid's DataTable, as a user would in the grid.
			Dim Alice = CType(Mymain.Fuser.DataSource, DataTable).Select("UserFrom = 'alice'")(0)
			Alice("UserToId") = "alice2"
			Alice("UserToName") = "Alice Two"
			' OldRev is checked only for this migration and cleared again, so later tests start
			' with it off.
			Mymain.OldRev.Checked = True
			Mymain.SVN2TFSButton.PerformClick()
			Mymain.OldRev.Checked = False
			Assert.Contains("Migration Complete!", Mymain.RichTextBox2.Text)
		End Sub)
		Assert.True(File.GetLastWriteTime(Path.Combine(Host.BuildFolder, Migration_eFile)) >= Started)
		' The edit reached the database, and dbcreate's lookups return it.
		Assert.Equal({"alice2 Alice Two"}, Joined("select UserToId, UserToName from DB.UserMapping where UserFrom = 'alice'"))
		Assert.Equal({"alice2", "Alice Two"}, {dbcreate.UserIDMap("alice"), dbcreate.UserNameMap("alice")})
		AssertMigrated()
		Dim Ids = NewIds()
		Dim Project = "$/" & VC_Restore.mProject & "/"
		' From here the checks go to the TFS server itself, not the migration database.
		Dim Vcs As VersionControlServer = TfsUtil.m_TFS.GetService(GetType(VersionControlServer))
		' Full recursion over the project, up to Integer.MaxValue entries, with each changeset's
		' changes included.
		Dim History = Vcs.QueryHistory(Project, VersionSpec.Latest, 0, RecursionType.Full, Nothing, Nothing, Nothing, Integer.MaxValue, True, False).Cast(Of Changeset).ToDictionary(Function(C) C.ChangesetId)
		' Five changesets: r1, r2, r3, r6 and r7.
		Assert.Equal(5, History.Count)
		' Gives Nothing when the changeset has no change for that item.
		Dim Change = Function(Rev As Integer, Item As String) History(Ids(Rev)).Changes.FirstOrDefault(Function(C) C.Item.ServerItem = Project & Item)?.ChangeType.ToString
		' r6's rename arrives as a branch of d.txt plus a delete of c.txt, and r7's copy as a
		' branch.
		Assert.Equal({"Add, Edit, Encoding", "Add, Encoding", "Edit", "Delete", "Branch", "Edit", "Branch", "Delete", "Branch"},
			{Change(1, "trunk/b.txt"), Change(1, "trunk/dir"), Change(2, "trunk/a.txt"), Change(2, "trunk/b.txt"), Change(3, "branches/br1"), Change(6, "trunk/a.txt"), Change(6, "trunk/dir/d.txt"), Change(6, "trunk/dir/c.txt"), Change(7, "trunk/a4.txt")})
		' J9: alice (CORP\alice) is mapped; bob is not, so the TFS user commits.
		Assert.Equal({"alice2", "alice2"}, {History(Ids(1)).Committer, History(Ids(6)).Committer})
		' bob has no mapping, so the changeset keeps the connected TFS user as committer.
		Assert.NotEqual("alice2", History(Ids(2)).Committer)
		' The revision number follows the log message in the comment.
		Assert.StartsWith("log 2 Original Checkin:<2>", History(Ids(2)).Comment)
		' Labels: "v1:0@b" becomes "v1_0_b", r4's tag "v1_0_b_S-2-T1" (earlier runs' items left out).
		Dim Labelled = Function(Label As String) Rows("select v.FullPath from TfsVersionControl.dbo.tbl_Label l inner join TfsVersionControl.dbo.tbl_LabelEntry e on e.LabelId = l.LabelId inner join TfsVersionControl.dbo.tbl_Version v on v.ItemId = e.ItemId and v.VersionFrom = e.VersionFrom where l.LabelName = @p0", Label).Select(Function(R) R(0).ToString.Replace("$\" & VC_Restore.mProject & "\trunk\", "")).Where(Function(P) Not P.StartsWith("$")).OrderBy(Function(P) P)
		' r4's tag copied trunk at r3: a.txt, dir and c.txt, before r6's rename.
		Assert.Equal({"", "a.txt\", "dir\", "dir\c.txt\"}, Labelled("v1_0_b_S-2-T1"))
		' r9's tag copies trunk at r7, with a4.txt and the renamed d.txt.
		Assert.Equal({"", "a.txt\", "a4.txt\", "dir\", "dir\d.txt\"}, Labelled("v1_0_b"))
	End Sub

	<Fact>
	Public Sub J5_J6_Svnold_AnalyzeExeLayoutIsDecryptedAndMigratedFromFileContent()
		' Old:=True selects the Svnold path; the rest of the setup matches J5.
		Prepare("SvnOld", Old:=True)
		OnUI(Sub() Mymain.ANALYZEBUTTON.PerformClick())
		' analyze.exe writes Field1 and Field2; Get_VersionDecrypt gives Type and ServerItem.
		Dim Edit = Rows("select FileContent from DB.versionfile where ChangeSetId = 6 and Type = 'Edit' and ServerItem = 'proj/trunk/a.txt'").Single()
		' FileContent holds the bytes as committed, line feed included.
		Assert.Equal("a3" & vbLf, Utf8(Edit(0)))
		OnUI(Sub()
			Mymain.SVN2TFSButton.PerformClick()
			Mymain.Svnold.Checked = False
		End Sub)
		' The older layout must give the same changesets and contents as the current one.
		AssertMigrated()
	End Sub

	<Fact>
	Public Sub J7_Check_ReportsFolderEditsAddsAfterAddsEditsAfterDeletesAndTagChanges()
		Prepare("SvnJ7")
		' An empty migration database is made directly, so the check runs only on the rows
		' inserted below, with no Analyze.
		OnUI(Sub() Assert.True(dbcreate.Create_DataBase()))
		' Rows: ChangeSetId CSNumber Type ServerItem FileType.
		For Each Row In {"1 1 Add proj 1", "2 1 Edit proj/trunk/dir 1", "2 2 Add proj/trunk/x.txt 2", "2 3 Add proj/trunk/x.txt 2",
				"3 1 Add proj/trunk/x.txt 2", "4 1 Add proj/trunk/X.txt 2", "5 1 Edit proj/trunk/y.txt 2", "6 1 Add proj/trunk/z.txt 2",
				"7 1 Delete proj/trunk/z.txt 2", "7 2 Edit proj/trunk/z.txt 2", "8 1 Branch proj/tags/v1 1", "8 2 Add proj/tags/v1/f.txt 2", "8 3 Edit proj/tags/v1/f.txt 2"}
			' Split yields the five values bound to @p0 to @p4.
			Rows("insert into DB.versionfile (ChangeSetId, CSNumber, Type, ServerItem, FileType) values (@p0, @p1, @p2, @p3, @p4)", Row.Split(" "c))
		Next
		OnUI(Sub()
			Mymain.CHECKBUTTON.PerformClick()
			' The list is exact: x.txt added twice in r2 and again as X.txt in r4 is reported, the
			' case differing, while r3's add, r5's lone edit and r6's add are not; z.txt edited
			' after its delete in r7 is, and so are both file changes under the r8 tag.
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
	Public Sub J8_Undo_DropsTheMigrationDatabaseAndANewOneCanBeMade()
		Prepare("SvnJ8")
		OnUI(Sub() Assert.True(dbcreate.Create_DataBase()))
		' A new database starts with an empty mapping table.
		Assert.Empty(Rows("select * from DB.UserMapping"))
		OnUI(Sub() Mymain.UNDO_Button.PerformClick())
		' Any SqlException shows the database is gone after Undo.
		Assert.ThrowsAny(Of SqlClient.SqlException)(Function() Rows("select * from DB.UserMapping"))
		OnUI(Sub() Assert.True(dbcreate.Create_DataBase()))
		' The same name can be created again, and it starts empty.
		Assert.Empty(Rows("select * from DB.UserMapping"))
	End Sub

	<Fact>
	Public Sub J14_ToolWindow_ShowsTheToolsLinesAndItsErrorsInRedThenClose()
		' A missing repository folder makes svn log fail, so the tool window shows an error.
		Prepare("SvnJ14", Path:=Path.Combine(Work, "missing"))
		Dim Shown = "", Pressed = ""
		OnUI(Sub()
			' The tool window's output box, searched among nested controls.
			Dim Box As RichTextBox = Svnmigration.Controls.Find("ToolOutput", True)(0)
			' Each change that leaves text overwrites Shown, so it holds the last non-empty
			' content of the box.
			Dim Keep As EventHandler = Sub() If Box.TextLength > 0 Then Shown = Box.Rtf
			' Records the button's text at the moment it is clicked; the host clicks it only when
			' it reads Close.
			Dim Press As EventHandler = Sub() Pressed = Svnmigration.btnStop.Text
			AddHandler Box.TextChanged, Keep
			AddHandler Svnmigration.btnStop.Click, Press
			Mymain.ANALYZEBUTTON.PerformClick()
			' Removed so the shared window carries no handlers into later tests.
			RemoveHandler Box.TextChanged, Keep
			RemoveHandler Svnmigration.btnStop.Click, Press
		End Sub)
		Assert.Equal("Close", Pressed)
		Assert.Equal("X", Svnmigration.MyReport)
		' The tool's line in black (color 0), its standard error in red (color 1).
		Assert.Matches("\\colortbl \\red0\\green0\\blue0;\\red255\\green0\\blue0;}[\s\S]* Reading the history of proj in [^\\]*\\par\s*\\cf1 svn log: svn: E170013", Shown)
		OnUI(Sub()
			Dim Errors = Mymain.RichTextBox1
			' Selecting five characters at the error's start in the main window's box exposes its
			' colour.
			Errors.Select(Errors.Text.IndexOf("svn log: svn: E170013"), 5)
			Assert.Equal(Color.Red, Errors.SelectionColor)
		End Sub)
	End Sub

	<Fact>
	Public Sub J15_Cancel_EndsTheCheckoutAndTheMigrationStopsAtTheNextRevision()
		Prepare("SvnJ15")
		Dim Pid, First As Integer
		OnUI(Sub()
			Mymain.ANALYZEBUTTON.PerformClick()
			' It can only tick while the migration processes messages on this thread, and the
			' cancel depends on that.
			Dim Watch As New Timer With {.Interval = 5}
			AddHandler Watch.Tick, Sub()
				Try
					' P may be missing or already exited between ticks, so any failure reading Id
					' is ignored.
					If SvnFilesCheckout.Checkoutprocess Then Pid = SvnFilesCheckout.P.Id
				Catch
				End Try
				' First holds the first checkout's process; nothing happens until a different one
				' appears.
				If First = 0 Then First = Pid
				If Pid = First Then Exit Sub
				Watch.Stop()
				' Cancels while the second checkout runs.
				Mymain.CancelBUTTON.PerformClick()
			End Sub
			Watch.Start()
			Mymain.SVN2TFSButton.PerformClick()
			Watch.Dispose()
		End Sub)
		Assert.NotEqual(0, Pid)
		' GetProcessById throws ArgumentException for a process no longer running, so the
		' cancelled checkout ended.
		Assert.ThrowsAny(Of ArgumentException)(Function() Process.GetProcessById(Pid))
		Assert.Equal("X", SvnFilesCheckout.MyReport)
		' The second checkout, r2's, was cancelled while r1 was replayed.
		Assert.Equal({2, 3, 4, 6, 7, 8, 9}, NewIds().Where(Function(Id) Id.Value = -1).Select(Function(Id) Id.Key).OrderBy(Function(K) K))
	End Sub
End Class
