Imports System.IO
Imports Microsoft.TeamFoundation.Client
Imports Microsoft.TeamFoundation.VersionControl.Client
Imports Microsoft.TeamFoundation.WorkItemTracking.Client

''' <summary>J10-J13: the Backup tab's Analyze backs up a TFS project, its SVN2TFS restores it on the second server.</summary>
Public Class BackupTests
	<Fact>
	Public Sub J10_Analyze_BacksUpEveryChangeWithContentsBranchesRenamesAndTables()
		Dim P = NewProject("BkVc")
		Dim Ids = MakeHistory(P).ToList()
		' lib is deleted as lib2/c.txt is edited; then x.txt is moved in from another project.
		InWorkspace(P, Sub(Ws, Local)
			Ws.Get()
			Ws.PendDelete(Path.Combine(Local, "lib"), RecursionType.Full)
			Ws.PendEdit(Path.Combine(Local, "lib2", "c.txt"))
			File.WriteAllText(Path.Combine(Local, "lib2", "c.txt"), "sea")
			Ids.Add(Ws.CheckIn(Ws.GetPendingChanges, Nothing, "prune", Nothing, Nothing, Nothing))
		End Sub)
		InWorkspace(P & "x", Sub(Ws, Local)
			File.WriteAllText(Path.Combine(Local, "x.txt"), "ex")
			Ws.PendAdd(Local, True)
			Ws.CheckIn(Ws.GetPendingChanges, Nothing, "other", Nothing, Nothing, Nothing)
			Ws.PendRename("$/" & P & "x/x.txt", "$/" & P & "/x.txt")
			Ids.Add(Ws.CheckIn(Ws.GetPendingChanges, Nothing, "move in", Nothing, Nothing, Nothing))
		End Sub)
		Job(False, False)
		Dim Sets = Rows("select ChangeSetId, Committer from DB.tbl_ChangeSet order by ChangeSetId")
		' The changeset IDs in the backup must equal Ids exactly and in order, so any changeset
		' from the other project fails this check.
		Assert.Equal(Ids, Sets.Select(Function(R) CInt(R(0))))
		Assert.Equal(Environment.UserName, Sets(0)(1))
		Assert.Equal({Environment.UserName}, Joined("select UserFrom from DB.UserMapping"))
		Dim Vf = Rows("select ChangeSetId, Type, ServerItem, BranchFromPath, FileContent from DB.versionfile")
		' Row picks the single versionfile row for changeset Ids(N) and the path $/P plus Item,
		' where Item "" is the project folder itself. Single fails the test if that path appears
		' twice in one changeset.
		Dim Row = Function(N As Integer, Item As String) Vf.Single(Function(R) R(0) = Ids(N) AndAlso R(2) = "$/" & P & Item)
		Assert.Equal({"Add, Encoding", "Edit", "Rename", "Branch", "Delete"}, {Row(0, "")(1), Row(2, "/a.txt")(1), Row(2, "/lib/c.txt")(1), Row(3, "/lib2/c.txt")(1), Row(4, "/a.txt")(1)})
		' FileContent holds each version's bytes. For example a.txt is "one" at the add and "two"
		' after the edit, and lib2/c.txt carries the "bee" that was written before both the rename
		' and the branch.
		Assert.Equal({"one", "two", "bee"}, {Row(1, "/a.txt")(4), Row(2, "/a.txt")(4), Row(3, "/lib2/c.txt")(4)}.Select(AddressOf Utf8))
		' On a rename, BranchFromPath keeps the old name, here lib/b.txt. For the branched lib2
		' folder the test checks only that the path starts with lib.
		Assert.Equal("$/" & P & "/lib/b.txt", Row(2, "/lib/c.txt")(3))
		Assert.StartsWith("$/" & P & "/lib", Row(3, "/lib2")(3))
		Assert.Equal({"Delete", "Edit sea", "Rename ex"}, {Row(5, "/lib")(1), Row(5, "/lib2/c.txt")(1) & " " & Utf8(Row(5, "/lib2/c.txt")(4)), Row(6, "/x.txt")(1) & " " & Utf8(Row(6, "/x.txt")(4))})
		' x.txt was moved in from another project, so it is typed Rename but has no
		' BranchFromPath.
		Assert.True(IsDBNull(Row(6, "/x.txt")(3)))
		' The seven backed-up changesets give twelve versionfile rows in all.
		Assert.Equal(12, Vf.Length)
		Assert.Equal("v1", Rows("select LabelName from DB.tbl_Label")(0)(0))
		Assert.Equal(7, Rows("select count(*) from DB.ItemIdmas")(0)(0))
	End Sub

	<Fact>
	Public Sub J11_AnalyzeWithWorkitems_BacksUpTypesRevisionsFilesLinksAndUsers()
		Dim P = NewProject("BkWi")
		Dim Ids = MakeItems(P)
		Job(False, True)
		' MakeItems saves each item twice, so each type's table must hold exactly Rev 1 and Rev 2.
		For Each Table In {"Bug", "Task"}
			Assert.Equal({"1", "2"}, Joined("select Rev from DB." & Table & " order by Rev"))
		Next
		Assert.Equal("alice", Rows("select [Assigned To] from DB.Bug where Rev = 2")(0)(0))
		' The Task's work fields come back as the doubles 0.1 and 0.0 set in MakeItems, and the
		' zero is kept as 0.0 rather than null.
		Assert.Equal(New Object() {0.1, 0.0}, Rows("select [Remaining Work], [Completed Work] from DB.Task where Rev = 1")(0).ItemArray)
		' Ordered by FldID and then ID, the rows are: the Bug's related link (FldID 0, with the
		' Task as LoID), its attachment (50), its hyperlink (51) and the Task's hyperlink (51).
		' The stub writes only the 50 and 51 rows to WorkItemFiles and keeps related links in
		' LocalRelatedEdges.
		Dim Files = Rows("select * from DB.WorkItemFiles order by FldID, ID")
		Assert.Equal({0, 50, 51, 51}, Files.Select(Function(R) CInt(R("FldID"))))
		Assert.Equal(Ids(1), Files(0)("LoID"))
		Assert.Equal("log.txt", Files(1)("OriginalName"))
		Assert.Equal("log text", Utf8(Files(1)("FileContent")))
		Assert.Equal({"http://example.org/crash", "http://example.org/fix"}, {Files(2)("FilePath"), Files(3)("FilePath")})
		Assert.Equal({Ids(0), Ids(0), Ids(0), Ids(1)}, Files.Select(Function(R) CInt(R("ID"))))
		' The user mapping must list both the Bug's assigned user and the current Windows user,
		' who saved every revision. Except leaves nothing only when both are present, and other
		' users may also appear.
		Assert.Empty({"alice", Environment.UserName}.Except(Joined("select UserFrom from DB.UserMapping")))
		Assert.Equal(2, Rows("select count(*) from DB.Workitemmas")(0)(0))
		OnUI(Sub() Assert.DoesNotContain("Connection", Mymain.RichTextBox1.Text))
	End Sub

	<Fact>
	Public Sub J12_SVN2TFS_RestoresTheBackupOnTheSecondServer()
		Dim P = NewProject("RsVc")
		MakeHistory(P)
		' A changeset that branches a file from one it deletes, and deletes another (an SVN move).
		InWorkspace(P, Sub(Ws, Local)
			Ws.Get()
			Ws.PendBranch("$/" & P & "/lib/c.txt", "$/" & P & "/lib/d.txt", VersionSpec.Latest, LockLevel.None, True)
			Ws.PendDelete(Path.Combine(Local, "lib", "c.txt"))
			Ws.PendDelete(Path.Combine(Local, "lib2", "c.txt"))
			Ws.CheckIn(Ws.GetPendingChanges, Nothing, "move", Nothing, Nothing, Nothing)
			' lib gets e.txt and f.txt as d.txt is edited; lib is branched to lib3 without them.
			For Each Name In {"e.txt", "f.txt"}
				File.WriteAllText(Path.Combine(Local, "lib", Name), Name)
				Ws.PendAdd(Path.Combine(Local, "lib", Name))
			Next
			Ws.PendEdit(Path.Combine(Local, "lib", "d.txt"))
			File.WriteAllText(Path.Combine(Local, "lib", "d.txt"), "dee")
			Ws.CheckIn(Ws.GetPendingChanges, Nothing, "more", Nothing, Nothing, Nothing)
			Ws.PendBranch("$/" & P & "/lib", "$/" & P & "/lib3", VersionSpec.Latest, LockLevel.None, True)
			' Undoing the two pending branch entries leaves lib3 with d.txt only, so this check-in
			' branches just part of a folder.
			Ws.Undo("$/" & P & "/lib3/e.txt")
			Ws.Undo("$/" & P & "/lib3/f.txt")
			Ws.CheckIn(Ws.GetPendingChanges, Nothing, "part", Nothing, Nothing, Nothing)
		End Sub)
		Job(False, False)
		Dim Before = Snapshot(P)
		' Before is taken on the first server. MoveDb then starts a run on the second server with
		' a copy of the migration database.
		MoveDb(P)
		' The committer, mapped in the grid, owns the restored changesets.
		OnUI(Sub()
			' Focus moves through the project box to the user grid before the grid's DataTable is
			' edited. UserFrom must match exactly one row, or Single throws.
			Mymain.ActiveControl = Mymain.TFSProject
			Mymain.ActiveControl = Mymain.Fuser
			CType(Mymain.Fuser.DataSource, DataTable).Select("UserFrom = '" & Environment.UserName & "'").Single()("UserToId") = "restorer"
		End Sub)
		Job(True, False)
		' Equal snapshots mean the same changes and the same file trees and contents at every
		' changeset, matched by the comment's first word rather than by changeset ID.
		Assert.Equal(Before, Snapshot(P))
		Dim Vcs As VersionControlServer = TfsUtil.m_TFS.GetService(GetType(VersionControlServer))
		' Every restored changeset must be committed by the mapped user and by no one else.
		Assert.Equal({"restorer"}, Vcs.QueryHistory("$/" & P, VersionSpec.Latest, 0, RecursionType.Full, Nothing, Nothing, Nothing, Integer.MaxValue, False, False).Cast(Of Changeset).Select(Function(C) C.Committer).Distinct())
	End Sub

	<Fact>
	Public Sub J13_SVN2TFSWithWorkitems_RecreatesItemsRevisionsFilesLinksAndMapsUsers()
		Dim P = NewProject("RsWi")
		MakeItems(P)
		Job(False, True)
		' Blanking the attachment comments in the backup makes the restore handle a null comment.
		' The stub itself stores "" when a comment is Nothing.
		Rows("update DB.WorkItemFiles set Comment = NULL where FldID = 50")
		MoveDb(P)
		OnUI(Sub()
			Mymain.ActiveControl = Mymain.TFSProject
			Mymain.ActiveControl = Mymain.Fuser
			' The Bug's assigned user is remapped by name, so the restored Bug must show the new
			' name.
			CType(Mymain.Fuser.DataSource, DataTable).Select("UserFrom = 'alice'").Single()("UserToName") = "bob"
		End Sub)
		Job(True, True)
		Dim Store As WorkItemStore = TfsUtil.m_TFS.GetService(GetType(WorkItemStore))
		' The stub's Query handles a single where clause, so the items are selected by team
		' project through the @project context value.
		Dim Items = Store.Query("select id from workitem where [System.TeamProject] = @project", New Hashtable From {{"project", P}}).Cast(Of WorkItem).ToList()
		' Items are returned in ID order, so the Bug, restored first, is Items(0).
		Assert.Equal({"crash", "fix"}, Items.Select(Function(W) W.Title))
		Dim Bug = Items(0), Task = Items(1)
		Assert.Equal("bob", Bug.Fields("Assigned To").Value)
		Assert.Null(Task.Fields("Assigned To").Value)
		' The restored Bug has three revisions and the Task has two, and the Bug's last revision
		' repeats Resolved.
		Assert.Equal({"Active", "Resolved", "Resolved"}, Bug.Revisions.Cast(Of Revision).Select(Function(R) R.Fields("State").Value))
		Assert.Equal({"Active", "Closed"}, Task.Revisions.Cast(Of Revision).Select(Function(R) R.Fields("State").Value))
		' An attachment row joins the attachment store because its FilePath holds the file GUID. A
		' hyperlink row finds no match, so FileContent is null and its path is shown instead.
		Dim Files = Rows("select f.FldID, f.FilePath, f.OriginalName, a.FileContent from TfsWorkItemTracking.dbo.WorkItemFiles f left join TfsWorkItemTrackingAttachments.dbo.Attachments a on a.FileGuid = f.FilePath where f.ID = @p0 order by f.FldID", Bug.Id)
		Assert.Equal({"50 log.txt=log text", "51 http://example.org/crash"}, Files.Select(Function(R) R("FldID") & " " & If(IsDBNull(R("FileContent")), R("FilePath"), R("OriginalName") & "=" & Utf8(R("FileContent")))))
		' The related link must be re-created with the Bug as HiID and the restored Task as LoID,
		' following the stub's convention.
		Assert.Equal(Task.Id, Rows("select LoID from TfsWorkItemTracking.dbo.LocalRelatedEdges where HiID = @p0", Bug.Id)(0)(0))
	End Sub

	<Fact>
	Public Sub Wi_Restore_SkipsLinksOfAnItemNotCreatedAndRestoresTheRest()
		Dim P = NewProject("RsLk")
		Dim Ids = MakeItems(P)
		Dim Store As WorkItemStore = TfsUtil.m_TFS.GetService(GetType(WorkItemStore))
		Dim Task As WorkItem = Store.Query("select id from workitem where Id = " & Ids(1))(0)
		Task.Links.Add(New RelatedLink(Ids(0)) With {.Comment = "fixes"})
		Task.Save()
		Job(False, True)
		' The Bug's first revision has lost its title, so the Bug is not created there.
		Rows("update DB.Bug set Title = NULL where Rev = 1")
		MoveDb(P)
		' OK answers the message box raised during this restore. The Finally puts back No, so
		' later tests get the usual answer even if the job throws.
		MsgBoxAnswer = "OK"
		Try
			Job(True, True)
		Finally
			MsgBoxAnswer = "No"
		End Try
		Store = TfsUtil.m_TFS.GetService(GetType(WorkItemStore))
		Dim Restored As WorkItem = Store.Query("select id from workitem where [System.TeamProject] = @project", New Hashtable From {{"project", P}}).Cast(Of WorkItem).Single(Function(W) W.Title = "fix")
		Assert.Contains("Work Item Can't Link " & Restored.Id & " To Old <" & Ids(0) & ">", Restored.Description)
	End Sub

	<Fact>
	Public Sub J10_J11_Analyze_BacksUpTheProjectNowOnTheForm()
		Dim P = NewProject("Chg1").Replace("Chg1", "Chg2")
		OnUI(Sub() Mymain.TFSProject.Text = P)
		Dim Ids = MakeHistory(P), Items = MakeItems(P)
		Job(False, True)
		Assert.Equal(Ids, Rows("select ChangeSetId from DB.tbl_ChangeSet order by ChangeSetId").Select(Function(R) CInt(R(0))))
		Assert.Equal({Items(0), Items(0)}, Rows("select ID from DB.Bug").Select(Function(R) CInt(R(0))))
	End Sub

	''' <summary>Copies the migration database to the second server and starts anew there.</summary>
	Private Shared Sub MoveDb(P As String)
		' DbFile is a function so that it can be called once before Host.NewRun and once after.
		' Each call reads the default data path through the connection string that Rows uses at
		' that moment, which gives the source path and then the target path.
		Dim DbFile = Function() Path.Combine(Rows("SELECT SERVERPROPERTY('InstanceDefaultDataPath')")(0)(0), dbcreate.MigrationDB & ".mdf")
		Dim Source As String = DbFile()
		Host.NewRun(P, Servers(1))
		File.Copy(Source, DbFile(), True)
	End Sub

	''' <summary>Runs Work in a new workspace mapping $/P to a new folder, then removes both.</summary>
	Private Shared Sub InWorkspace(P As String, Work As Action(Of Workspace, String))
		Dim Vcs As VersionControlServer = TfsUtil.m_TFS.GetService(GetType(VersionControlServer))
		Dim Local = Path.Combine(Path.GetTempPath, "Ws" & P)
		Dim Ws = Vcs.CreateWorkspace("Ws" & P, Vcs.AuthenticatedUser)
		Directory.CreateDirectory(Local)
		Try
			Ws.CreateMapping(New WorkingFolder("$/" & P, Local))
			Work(Ws, Local)
		Finally
			Ws.Delete()
			Directory.Delete(Local, True)
		End Try
	End Sub

	''' <summary>Makes $/P's history: project folder, adds, edit and rename, folder branch, delete, label.</summary>
	Private Shared Function MakeHistory(P As String) As Integer()
		Dim Ids As New List(Of Integer)
		InWorkspace(P, Sub(Ws, Local)
			Dim A = Path.Combine(Local, "a.txt"), B = Path.Combine(Local, "lib", "b.txt")
			Dim CheckIn = Sub(Comment As String) Ids.Add(Ws.CheckIn(Ws.GetPendingChanges, Nothing, Comment, Nothing, Nothing, Nothing))
			Directory.CreateDirectory(Path.GetDirectoryName(B))
			' Adding Local on its own first gives a changeset that holds only the project folder.
			' J10 expects it as "Add, Encoding", and Snapshot skips it.
			Ws.PendAdd(Local)
			CheckIn("project")
			File.WriteAllText(A, "one")
			File.WriteAllText(B, "bee")
			Ws.PendAdd(Local, True)
			CheckIn("add")
			Ws.PendEdit(A)
			File.WriteAllText(A, "two")
			' The edit and the rename share one check-in, so Ids(2) has both an Edit row and a
			' Rename row.
			Ws.PendRename(B, Path.Combine(Local, "lib", "c.txt"))
			CheckIn("edit")
			' lib2 is branched from lib after the rename, so it gets c.txt with the content "bee".
			Ws.PendBranch("$/" & P & "/lib", "$/" & P & "/lib2", VersionSpec.Latest, LockLevel.None, True)
			CheckIn("branch")
			Ws.PendDelete(A)
			CheckIn("delete")
			' The label v1 covers all of $/P at the latest version. It is not a check-in, so Ids
			' still holds five changesets.
			Ws.VersionControlServer.CreateLabel(New VersionControlLabel(Ws.VersionControlServer, "v1", Nothing, Nothing, ""), {New LabelItemSpec(New ItemSpec("$/" & P, RecursionType.Full), VersionSpec.Latest, False)}, LabelChildOption.Replace)
		End Sub)
		Return Ids.ToArray()
	End Function

	''' <summary>$/P's history, oldest first: comment start, changes, files with contents.</summary>
	Private Shared Function Snapshot(P As String) As String()
		Dim Found As New List(Of String)
		InWorkspace(P, Sub(Ws, Local)
			' QueryHistory returns the newest changeset first, so Reverse puts the list oldest
			' first.
			For Each Cs In Ws.VersionControlServer.QueryHistory("$/" & P, VersionSpec.Latest, 0, RecursionType.Full, "", Nothing, Nothing, Integer.MaxValue, True, False).Cast(Of Changeset).Reverse()
				Dim Changes = Cs.Changes.Where(Function(C) C.Item.ServerItem <> "$/" & P).Select(Function(C) C.ChangeType.ToString & " " & C.Item.ServerItem)
				' Changes to the project folder itself are dropped, and a changeset with no other
				' change, such as MakeHistory's first, adds no entry.
				If Not Changes.Any() Then Continue For
				' Get with Overwrite brings the local folder to that changeset, so Files lists the
				' tree as it stood there, sorted, with paths relative to Local.
				Ws.Get(VersionSpec.ParseSingleSpec("C" & Cs.ChangesetId, Nothing), GetOptions.Overwrite)
				Dim Files = Directory.GetFiles(Local, "*", SearchOption.AllDirectories).OrderBy(Function(F) F).Select(Function(F) F.Substring(Local.Length) & "=" & File.ReadAllText(F))
				' An entry looks like "delete: Delete $/P/a.txt | \lib\c.txt=bee,
				' \lib2\c.txt=bee", so changeset IDs never enter the comparison.
				Found.Add(Cs.Comment.Split(" "c)(0) & ": " & String.Join(", ", Changes) & " | " & String.Join(", ", Files))
			Next
		End Sub)
		Return Found.ToArray()
	End Function
End Class

''' <summary>Rules the backup and restore rest on: licence, Wi_Backup's tables, Bulk_copy's rethrow.</summary>
Public Class BackupRulesTests
	<Fact>
	Public Sub Wi_Backup_MakesATablePerTypeAndASecondBackupRebuildsIt()
		MakeItems(NewProject("WiTb"))
		Job(False, True)
		' The second backup in a row must rebuild the per-type tables rather than append to them,
		' so each table still holds two rows.
		Job(False, True)
		Dim Columns = Function(Table As String) Rows("select * from DB." & Table)(0).Table.Columns.Cast(Of DataColumn).Select(Function(C) C.ColumnName)
		' Each type's table gets only its own fields, such as Resolved By in Bug and Remaining
		' Work in Task, and NewWID is the last column of Task.
		Assert.Contains("Resolved By", Columns("Bug"))
		Assert.DoesNotContain("Remaining Work", Columns("Bug"))
		Assert.Contains("Remaining Work", Columns("Task"))
		Assert.DoesNotContain("Resolved By", Columns("Task"))
		Assert.Equal("NewWID", Columns("Task").Last())
		For Each Table In {"Bug", "Task"}
			Assert.Equal(2, Rows("select * from DB." & Table).Length)
		Next
		' A byte array column holds bytes.
		OnUI(Sub()
			' Create_NewTB takes its columns as ListView rows of a name and a type. The
			' System.Byte[] type must give a column that stores the bytes 0, 7 and 255 and returns
			' them unchanged.
			Dim List As New ListView
			List.Items.Add(New ListViewItem({"Data", "System.Byte[]"}))
			Create_NewTB(New SqlClient.SqlConnection(VC_Restore.SqlConStr), dbcreate.MigrationDB, List, "Blob")
		End Sub)
		Rows("insert into DB.Blob (Data) values (@p0)", New Byte() {0, 7, 255})
		Assert.Equal(New Byte() {0, 7, 255}, Rows("select Data from DB.Blob")(0)(0))
	End Sub

	<Fact>
	Public Sub Licence_IsRefusedWithoutARegistryAndWithAWrongKey()
		Dim Tfs = TeamFoundationServerFactory.GetServer("http://" & Servers(1) & ":8080")
		Tfs.Authenticate()
		' The key points at the second server's database, logging in as sa with an empty password,
		' and at that server's instance ID. With no registry entry, Validate returns the not-found
		' text. A key made from garbage fails and leaves the registry table empty.
		Dim Key As New JalmedorLicense.TFSProductKey With {.ConectingString = "Data Source=" & Servers(1) & ";User Id=sa;Password=;", .GUID = Tfs.InstanceId.ToString, .Product = "ST"}
		Key.Get_AvailableLimits()
		Assert.Equal("Jalmedor Registry Not Found", Key.Validate)
		Key.CreateKey("garbage")
		Assert.Equal("<CreateKey> Failed", Key.Validate)
		Assert.Equal(0, Get_DataSet("select count(*) from TfsIntegration.dbo.tbl_registry_entry", Key.ConectingString).Tables(0).Rows(0)(0))
	End Sub

	<Fact>
	Public Sub Bulk_copy_RethrowsAPrimaryKeyViolationOnlyWithoutPkeymsg()
		NewProject("Bulk")
		OnUI(Sub()
			Dim Cs = SQLconnect.SQLConStr.Text, Table = dbcreate.MigrationDB & ".dbo.tbl_ChangeSet"
			Qryexe("CREATE DATABASE [" & dbcreate.MigrationDB & "]", Cs)
			Using CN As New SqlClient.SqlConnection(Cs & ";Initial Catalog=" & dbcreate.MigrationDB & ";")
				CN.Open()
				dbcreate.VersionBasic_DBcreate(CN)
			End Using
			' Copy bulk-copies a source query from the run's server into tbl_ChangeSet on the same
			' server. The first "select 1" fills the table's single row.
			Dim Copy = Sub(Source As String, Del As Boolean, Pkeymsg As Boolean) Bulk_copy(Cs, Cs, Source, Table, Del, Pkeymsg)
			Copy("select 1", False, False)
			' Copying the same row again breaks the primary key, and with Pkeymsg off the error is
			' rethrown.
			Assert.Contains("Violation of PRIMARY KEY constraint", Assert.ThrowsAny(Of Exception)(Sub() Copy("select 1", False, False)).Message)
			Mymain.RichTextBox1.Clear()
			' None of the next three calls may throw. The key violation with Pkeymsg on and the
			' missing source table are only logged with a Bulkcopy prefix, and the table ends with
			' exactly one row.
			Copy("select 1", False, True)
			Copy("select * from Missing", False, False)
			Copy("select 1", True, False)
			Assert.Contains("Bulkcopy Violation of PRIMARY KEY constraint", Mymain.RichTextBox1.Text)
			Assert.Contains("Bulkcopy Invalid object name", Mymain.RichTextBox1.Text)
			Assert.Equal(1, Get_DataSet("select count(*) from " & Table, Cs).Tables(0).Rows(0)(0))
		End Sub)
	End Sub
End Class

''' <summary>Helpers of the Backup and SVN tests.</summary>
Friend Module TestData
	''' <summary>Keeps one run's projects apart from earlier runs' on the same servers.</summary>
	Private ReadOnly Stamp As String = Now.ToString("HHmmss")

	''' <summary>Host.NewRun for the project Name with this run's Stamp; returns the project.</summary>
	Function NewProject(Name As String) As String
		Host.NewRun(Name & Stamp)
		Return Name & Stamp
	End Function

	''' <summary>Starts a Backup tab job as the user does: Analyze (backup) or SVN2TFS (restore).</summary>
	Sub Job(Restore As Boolean, Workitems As Boolean)
		' The original date and old revision options are turned off and the log is cleared, so
		' every job runs with the same options and the log checks see only this job's text.
		OnUI(Sub()
			Mymain.TabControl1.SelectedTab = Mymain.Backup
			Mymain.workitems.Checked = Workitems
			Mymain.Originaldate.Checked = False
			Mymain.OldRev.Checked = False
			Mymain.RichTextBox1.Clear()
			If Restore Then Mymain.SVN2TFSButton.PerformClick() Else Mymain.ANALYZEBUTTON.PerformClick()
		End Sub)
	End Sub

	''' <summary>Makes a Bug and a Task, two revisions each; the Bug's second adds a file, a hyperlink, a Task link, the Task's a hyperlink.</summary>
	Function MakeItems(P As String) As Integer()
		Dim Store As WorkItemStore = TfsUtil.m_TFS.GetService(GetType(WorkItemStore))
		Dim Types = Store.Projects(P).WorkItemTypes.Cast(Of WorkItemType).ToList()
		Dim Bug As New WorkItem(Types.Single(Function(T) T.Name = "Bug"))
		Dim Task As New WorkItem(Types.Single(Function(T) T.Name = "Task"))
		Bug.Fields("Title").Value = "crash"
		Bug.Fields("Assigned To").Value = "alice"
		' Each Save makes a revision: this Save and the Task's below make revision 1 of each item,
		' and the later Saves make revision 2.
		Bug.Save()
		Task.Fields("Title").Value = "fix"
		Task.Fields("Assigned To").Value = "carol"
		Task.Fields("Remaining Work").Value = 0.1
		Task.Fields("Completed Work").Value = 0.0
		Task.Save()
		Dim Log = Path.Combine(Path.GetTempPath, "log.txt")
		File.WriteAllText(Log, "log text")
		' The stub reads the file's bytes when the Attachment is created, so the file can be
		' deleted once the Bug has been saved.
		Bug.Attachments.Add(New Attachment(Log, "the log"))
		Bug.Links.Add(New Hyperlink("http://example.org/crash") With {.Comment = "page"})
		' The Task's ID exists only after its first Save, so the related link to it can be added
		' in the Bug's second revision.
		Bug.Links.Add(New RelatedLink(Task.Id) With {.Comment = "fixed by"})
		Bug.Fields("State").Value = "Resolved"
		Bug.Save()
		Task.Fields("State").Value = "Closed"
		Task.Links.Add(New Hyperlink("http://example.org/fix"))
		Task.Save()
		File.Delete(Log)
		Return {Bug.Id, Task.Id}
	End Function

	''' <summary>Rows of a query on the run's server ("DB." = migration database, values as @p0...).</summary>
	Function Rows(Sql As String, ParamArray Values() As Object) As DataRow()
		Dim T As New DataTable
		' Only the uppercase "DB." prefix is rewritten to the migration database's dbo schema,
		' because String.Replace is case-sensitive, so names such as
		' TfsWorkItemTracking.dbo.WorkItemFiles pass through unchanged. Pooling=false makes each
		' connection really close when it is disposed.
		Using DA As New SqlClient.SqlDataAdapter(Sql.Replace("DB.", dbcreate.MigrationDB & ".dbo."), VC_Restore.SqlConStr & ";Pooling=false")
			For i = 0 To Values.Length - 1
				DA.SelectCommand.Parameters.AddWithValue("@p" & i, Values(i))
			Next
			DA.Fill(T)
		End Using
		Return T.Rows.Cast(Of DataRow).ToArray()
	End Function

	''' <summary>Each row of a query as its values joined by spaces.</summary>
	Function Joined(Sql As String) As String()
		' A one-column Rev row gives, for example, "2", and a row with several columns gives its
		' values separated by single spaces.
		Return Rows(Sql).Select(Function(R) String.Join(" ", R.ItemArray)).ToArray()
	End Function

	''' <summary>The text of UTF-8 bytes.</summary>
	Function Utf8(Content As Object) As String
		' Content is late-bound and must be a Byte array, such as a FileContent value from Rows.
		Return Text.Encoding.UTF8.GetString(Content)
	End Function
End Module
