Imports System.IO
Imports Microsoft.TeamFoundation.VersionControl.Client
Imports Microsoft.TeamFoundation.WorkItemTracking.Client

''' <summary>
''' J10-J13: the Backup tab's Analyze copies a TFS team project into the migration database, and
''' its SVN2TFS replays that database on the second server (after the database file was copied
''' there). The history is made first through the TFS stand-in's own API.
''' </summary>
Public Class BackupTests
    ''' <summary>Keeps the projects of one run apart from those of an earlier run on the same servers.</summary>
    Friend Shared ReadOnly Run As String = Now.ToString("HHmmss")

    <Fact>
    Public Sub J10_Analyze_BacksUpEveryChangeWithContentsBranchesRenamesAndTables()
        Dim P As String = "BkVc" & Run
        Host.NewRun(P)
        Dim Ids As Integer() = MakeHistory(P)
        Job(False, False)
        Dim Sets As DataTable = Rows("select ChangeSetId, Committer from " & Db(P) & ".dbo.tbl_ChangeSet order by ChangeSetId")
        Assert.Equal(Ids, Sets.Rows.Cast(Of DataRow).Select(Function(R) CInt(R(0))).ToArray())
        Assert.Equal(Environment.UserName, Sets.Rows(0)(1))
        Dim Vf As DataTable = Rows("select ChangeSetId, Type, ServerItem, BranchFromPath, FileContent from " & Db(P) & ".dbo.versionfile order by ChangeSetId, CSNumber")
        Dim Row = Function(Cs As Integer, Item As String) Vf.Select("ChangeSetId = " & Cs & " and ServerItem = '$/" & P & Item & "'").Single()
        Assert.Equal("Add, Encoding", Row(Ids(0), "")("Type"))
        Assert.Equal("one", Utf8(Row(Ids(1), "/a.txt")("FileContent")))
        Assert.Equal("two", Utf8(Row(Ids(2), "/a.txt")("FileContent")))
        Assert.Equal("Edit", Row(Ids(2), "/a.txt")("Type"))
        Assert.Equal("Rename", Row(Ids(2), "/lib/c.txt")("Type"))
        Assert.Equal("$/" & P & "/lib/b.txt", Row(Ids(2), "/lib/c.txt")("BranchFromPath"))
        Assert.Equal("Branch", Row(Ids(3), "/lib2/c.txt")("Type"))
        Assert.StartsWith("$/" & P & "/lib", Row(Ids(3), "/lib2")("BranchFromPath"))
        Assert.Equal("bee", Utf8(Row(Ids(3), "/lib2/c.txt")("FileContent")))
        Assert.Equal("Delete", Row(Ids(4), "/a.txt")("Type"))
        Assert.Equal(9, Vf.Rows.Count)
        Assert.Equal("v1", Rows("select LabelName from " & Db(P) & ".dbo.tbl_Label").Rows(0)(0))
        Assert.Equal(6, Rows("select count(*) from " & Db(P) & ".dbo.ItemIdmas").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub J11_AnalyzeWithWorkitems_BacksUpTypesRevisionsFilesLinksAndUsers()
        Dim P As String = "BkWi" & Run
        Host.NewRun(P)
        Dim Ids As Integer() = MakeItems(P)
        Job(False, True)
        For Each Table As String In {"Bug", "Task"}
            Assert.Equal({1, 2}, Rows("select Rev from " & Db(P) & ".dbo." & Table & " order by Rev").Rows.Cast(Of DataRow).Select(Function(R) CInt(R(0))).ToArray())
        Next
        Assert.Equal("alice", Rows("select [Assigned To] from " & Db(P) & ".dbo.Bug where Rev = 2").Rows(0)(0))
        Dim Files As DataTable = Rows("select FldID, ID, FilePath, OriginalName, FileContent, LoID, Rev from " & Db(P) & ".dbo.WorkItemFiles order by FldID")
        Assert.Equal({0, 50, 51}, Files.Rows.Cast(Of DataRow).Select(Function(R) CInt(R("FldID"))).ToArray())
        Assert.Equal(Ids(1), Files.Rows(0)("LoID"))
        Assert.Equal("log.txt", Files.Rows(1)("OriginalName"))
        Assert.Equal("log text", Utf8(Files.Rows(1)("FileContent")))
        Assert.Equal("http://example.org/crash", Files.Rows(2)("FilePath"))
        Assert.True(Files.Rows.Cast(Of DataRow).All(Function(R) CInt(R("ID")) = Ids(0)))
        Dim Users As DataTable = Rows("select UserFrom from " & Db(P) & ".dbo.UserMapping")
        Assert.Contains("alice", Users.Rows.Cast(Of DataRow).Select(Function(R) R(0).ToString))
        Assert.Contains(Environment.UserName, Users.Rows.Cast(Of DataRow).Select(Function(R) R(0).ToString))
        Assert.Equal(2, Rows("select count(*) from " & Db(P) & ".dbo.Workitemmas").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub J12_SVN2TFS_RestoresTheBackupOnTheSecondServer()
        Dim P As String = "RsVc" & Run
        Host.NewRun(P)
        MakeHistory(P)
        Job(False, False)
        Dim Before As String() = Snapshot(P)
        MoveDb(P)
        Job(True, False)
        Assert.Equal(Before, Snapshot(P))
    End Sub

    <Fact>
    Public Sub J13_SVN2TFSWithWorkitems_RecreatesItemsRevisionsFilesLinksAndMapsUsers()
        Dim P As String = "RsWi" & Run
        Host.NewRun(P)
        MakeItems(P)
        Job(False, True)
        MoveDb(P)
        OnUI(Sub()
                 Mymain.ActiveControl = Mymain.TFSProject
                 Mymain.ActiveControl = Mymain.Fuser
                 Dim Grid As DataTable = Mymain.Fuser.DataSource
                 Grid.Select("UserFrom = 'alice'").Single()("UserToName") = "bob"
             End Sub)
        Job(True, True)
        Dim Store As WorkItemStore = TfsUtil.m_TFS.GetService(GetType(WorkItemStore))
        Dim Items As List(Of WorkItem) = Store.Query("select id from workitem where [System.TeamProject] = @project", New Hashtable From {{"project", P}}).Cast(Of WorkItem).ToList()
        Assert.Equal({"crash", "fix"}, Items.Select(Function(W) W.Title).ToArray())
        Dim Bug As WorkItem = Items(0), Task As WorkItem = Items(1)
        Assert.Equal("bob", Bug.Fields("Assigned To").Value)
        Assert.Null(Task.Fields("Assigned To").Value)
        Assert.Equal({"Active", "Resolved", "Resolved"}, Bug.Revisions.Cast(Of Revision).Select(Function(R) R.Fields("State").Value).ToArray())
        Assert.Equal({"Active", "Closed"}, Task.Revisions.Cast(Of Revision).Select(Function(R) R.Fields("State").Value).ToArray())
        Dim Files As DataTable = Rows("select f.FldID, f.FilePath, f.OriginalName, a.FileContent from TfsWorkItemTracking.dbo.WorkItemFiles f left join TfsWorkItemTrackingAttachments.dbo.Attachments a on a.FileGuid = f.FilePath where f.ID = " & Bug.Id & " order by f.FldID", 1)
        Assert.Equal({"50 log.txt=log text", "51 http://example.org/crash"}, Files.Rows.Cast(Of DataRow).Select(Function(R) R("FldID") & " " & If(IsDBNull(R("FileContent")), R("FilePath"), R("OriginalName") & "=" & Utf8(R("FileContent")))).ToArray())
        Assert.Equal(Task.Id, Rows("select LoID from TfsWorkItemTracking.dbo.LocalRelatedEdges where HiID = " & Bug.Id, 1).Rows(0)(0))
    End Sub

    ''' <summary>Starts a Backup tab job as the user does: Analyze (backup) or SVN2TFS (restore).</summary>
    Friend Shared Sub Job(ByVal Restore As Boolean, ByVal Workitems As Boolean)
        OnUI(Sub()
                 Mymain.TabControl1.SelectedTab = Mymain.TabControl1.TabPages("Backup")
                 Mymain.workitems.Checked = Workitems
                 Mymain.Originaldate.Checked = False
                 Mymain.OldRev.Checked = False
                 If Restore Then Mymain.SVN2TFSButton.PerformClick() Else Mymain.ANALYZEBUTTON.PerformClick()
             End Sub)
    End Sub

    ''' <summary>The migration database of project P.</summary>
    Friend Shared Function Db(ByVal P As String) As String
        Return dbcreate.DBpreFix & P
    End Function

    Friend Shared Function Rows(ByVal Sql As String, Optional ByVal Server As Integer = 0) As DataTable
        Dim Table As New DataTable
        Using Adapter As New SqlClient.SqlDataAdapter(Sql, "Data Source=" & Servers(Server) & ";User Id=sa;Password=;")
            Adapter.Fill(Table)
        End Using
        Return Table
    End Function

    Friend Shared Function Utf8(ByVal Content As Object) As String
        Return Text.Encoding.UTF8.GetString(Content)
    End Function

    ''' <summary>
    ''' Copies the migration database file from the first server's data folder to the second's and
    ''' connects to the second server as a new start of the program.
    ''' </summary>
    Friend Shared Sub MoveDb(ByVal P As String)
        Dim Folder = Function(Server As Integer) Rows("SELECT SERVERPROPERTY('InstanceDefaultDataPath')", Server).Rows(0)(0).ToString
        File.Copy(Path.Combine(Folder(0), Db(P) & ".mdf"), Path.Combine(Folder(1), Db(P) & ".mdf"), True)
        Host.NewRun(P, Servers(1))
    End Sub

    ''' <summary>
    ''' Makes the history of $/P through a workspace: the project folder (as TFS makes a team
    ''' project), adds, then an edit and a rename, a branch of a folder, a delete, and a label.
    ''' Returns the changeset numbers.
    ''' </summary>
    Friend Shared Function MakeHistory(ByVal P As String) As Integer()
        Dim Vcs As VersionControlServer = TfsUtil.m_TFS.GetService(GetType(VersionControlServer))
        Dim Local As String = Path.Combine(Path.GetTempPath, "Make" & P)
        Dim Ws As Workspace = Vcs.CreateWorkspace("Make" & P, Vcs.AuthenticatedUser)
        Dim Ids As New List(Of Integer)
        Dim CheckIn = Sub(Comment As String) Ids.Add(Ws.CheckIn(Ws.GetPendingChanges, Nothing, Comment, Nothing, Nothing, Nothing))
        Try
            Ws.CreateMapping(New WorkingFolder("$/" & P, Local))
            Directory.CreateDirectory(Path.Combine(Local, "lib"))
            Ws.PendAdd(Local)
            CheckIn("project")
            File.WriteAllText(Path.Combine(Local, "a.txt"), "one")
            File.WriteAllText(Path.Combine(Local, "lib", "b.txt"), "bee")
            Ws.PendAdd(Local, True)
            CheckIn("add")
            Ws.PendEdit(Path.Combine(Local, "a.txt"))
            File.WriteAllText(Path.Combine(Local, "a.txt"), "two")
            Ws.PendRename(Path.Combine(Local, "lib", "b.txt"), Path.Combine(Local, "lib", "c.txt"))
            CheckIn("edit")
            Ws.PendBranch("$/" & P & "/lib", "$/" & P & "/lib2", VersionSpec.Latest, LockLevel.None, True)
            CheckIn("branch")
            Ws.PendDelete(Path.Combine(Local, "a.txt"))
            CheckIn("delete")
            Vcs.CreateLabel(New VersionControlLabel(Vcs, "v1", Nothing, Nothing, ""), {New LabelItemSpec(New ItemSpec("$/" & P, RecursionType.Full), VersionSpec.Latest, False)}, LabelChildOption.Replace)
        Finally
            Ws.Delete()
            Directory.Delete(Local, True)
        End Try
        Return Ids.ToArray()
    End Function

    ''' <summary>
    ''' The connected TFS's history below $/P, oldest first: per changeset its comment (without what
    ''' the restore adds), its changes and the files at that version with their contents.
    ''' </summary>
    Private Shared Function Snapshot(ByVal P As String) As String()
        Dim Vcs As VersionControlServer = TfsUtil.m_TFS.GetService(GetType(VersionControlServer))
        Dim Found As New List(Of String)
        Dim Local As String = Path.Combine(Path.GetTempPath, "Look" & P)
        Dim Ws As Workspace = Vcs.CreateWorkspace("Look" & P, Vcs.AuthenticatedUser)
        Directory.CreateDirectory(Local)
        Try
            Ws.CreateMapping(New WorkingFolder("$/" & P, Local))
            For Each Cs As Changeset In Vcs.QueryHistory("$/" & P, VersionSpec.Latest, 0, RecursionType.Full, "", Nothing, Nothing, Integer.MaxValue, True, False).Cast(Of Changeset).Reverse()
                Dim Changes = Cs.Changes.Where(Function(C) C.Item.ServerItem <> "$/" & P).Select(Function(C) C.ChangeType.ToString & " " & C.Item.ServerItem)
                If Not Changes.Any() Then Continue For
                Ws.Get(VersionSpec.ParseSingleSpec("C" & Cs.ChangesetId, Nothing), GetOptions.Overwrite)
                Dim Files = Directory.GetFiles(Local, "*", SearchOption.AllDirectories).OrderBy(Function(F) F).Select(Function(F) F.Substring(Local.Length) & "=" & File.ReadAllText(F))
                Found.Add(Cs.Comment.Split(" "c)(0) & ": " & String.Join(", ", Changes) & " | " & String.Join(", ", Files))
            Next
        Finally
            Ws.Delete()
            Directory.Delete(Local, True)
        End Try
        Return Found.ToArray()
    End Function

    ''' <summary>
    ''' Makes a Bug and a Task in P, two revisions each; the Bug's second revision adds an
    ''' attachment, a hyperlink and a related link to the Task. Returns their ids.
    ''' </summary>
    Friend Shared Function MakeItems(ByVal P As String) As Integer()
        Dim Store As WorkItemStore = TfsUtil.m_TFS.GetService(GetType(WorkItemStore))
        Dim Types As List(Of WorkItemType) = Store.Projects(P).WorkItemTypes.Cast(Of WorkItemType).ToList()
        Dim Bug As New WorkItem(Types.Single(Function(T) T.Name = "Bug"))
        Dim Task As New WorkItem(Types.Single(Function(T) T.Name = "Task"))
        Bug.Fields("Title").Value = "crash"
        Bug.Fields("Assigned To").Value = "alice"
        Bug.Save()
        Task.Fields("Title").Value = "fix"
        Task.Fields("Assigned To").Value = "carol"
        Task.Save()
        Dim Log As String = Path.Combine(Path.GetTempPath, "log.txt")
        File.WriteAllText(Log, "log text")
        Bug.Attachments.Add(New Attachment(Log, "the log"))
        Bug.Links.Add(New Hyperlink("http://example.org/crash") With {.Comment = "page"})
        Bug.Links.Add(New RelatedLink(Task.Id) With {.Comment = "fixed by"})
        Bug.Fields("State").Value = "Resolved"
        Bug.Save()
        Task.Fields("State").Value = "Closed"
        Task.Save()
        File.Delete(Log)
        Return {Bug.Id, Task.Id}
    End Function
End Class

''' <summary>
''' Rules the backup and restore rest on: the licence's refusal, Wi_Backup's per-type tables and
''' Bulk_copy's primary-key rethrow.
''' </summary>
Public Class BackupRulesTests

    <Fact>
    Public Sub Wi_Backup_MakesATablePerTypeAndASecondBackupRebuildsIt()
        Dim P As String = "WiTb" & BackupTests.Run
        Host.NewRun(P)
        BackupTests.MakeItems(P)
        BackupTests.Job(False, True)
        BackupTests.Job(False, True)
        Dim Columns = Function(Table As String) BackupTests.Rows("select * from " & BackupTests.Db(P) & ".dbo." & Table & " where 1 = 0").Columns.Cast(Of DataColumn).Select(Function(C) C.ColumnName).ToList()
        Assert.Contains("Resolved By", Columns("Bug"))
        Assert.DoesNotContain("Remaining Work", Columns("Bug"))
        Assert.Contains("Remaining Work", Columns("Task"))
        Assert.DoesNotContain("Resolved By", Columns("Task"))
        Assert.Equal("NewWID", Columns("Task").Last())
        For Each Table As String In {"Bug", "Task"}
            Assert.Equal(2, BackupTests.Rows("select count(*) from " & BackupTests.Db(P) & ".dbo." & Table).Rows(0)(0))
        Next
    End Sub

    <Fact>
    Public Sub Licence_IsRefusedWithoutARegistryAndWithAWrongKey()
        Dim Tfs As Microsoft.TeamFoundation.Client.TeamFoundationServer = Microsoft.TeamFoundation.Client.TeamFoundationServerFactory.GetServer("http://" & Servers(1) & ":8080")
        Tfs.Authenticate()
        Dim Key As New JalmedorLicense.TFSProductKey With {.ConectingString = "Data Source=" & Servers(1) & ";User Id=sa;Password=;", .GUID = Tfs.InstanceId.ToString, .Product = "ST"}
        Key.Get_AvailableLimits()
        Assert.Equal("Jalmedor Registry Not Found", Key.Validate)
        Key.CreateKey("garbage")
        Assert.Equal("<CreateKey> Failed", Key.Validate)
        Assert.Equal(0, BackupTests.Rows("select count(*) from TfsIntegration.dbo.tbl_registry_entry", 1).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub Bulk_copy_RethrowsAPrimaryKeyViolationOnlyWithoutPkeymsg()
        Dim P As String = "Bulk" & BackupTests.Run
        Host.NewRun(P)
        OnUI(Sub()
                 Dim Cs As String = SQLconnect.SQLConStr.Text
                 Qryexe("CREATE DATABASE [" & BackupTests.Db(P) & "]", Cs)
                 Using CN As New SqlClient.SqlConnection(Cs & ";Initial Catalog=" & BackupTests.Db(P) & ";")
                     CN.Open()
                     dbcreate.VersionBasic_DBcreate(CN)
                 End Using
                 Dim Copy = Sub(Source As String, Del As Boolean, Pkeymsg As Boolean) DBModule.Bulk_copy(Cs, Cs, Source, BackupTests.Db(P) & ".dbo.tbl_ChangeSet", Del, Pkeymsg)
                 Copy("select 1", False, False)
                 Assert.Contains("Violation of PRIMARY KEY constraint", Assert.ThrowsAny(Of Exception)(Sub() Copy("select 1", False, False)).Message)
                 Mymain.RichTextBox1.Clear()
                 Copy("select 1", False, True)
                 Copy("select * from Missing", False, False)
                 Copy("select 1", True, False)
                 Assert.Contains("Bulkcopy Violation of PRIMARY KEY constraint", Mymain.RichTextBox1.Text)
                 Assert.Contains("Bulkcopy Invalid object name", Mymain.RichTextBox1.Text)
                 Assert.Equal(1, Get_DataSet("select count(*) from " & BackupTests.Db(P) & ".dbo.tbl_ChangeSet", Cs).Tables(0).Rows(0)(0))
             End Sub)
    End Sub
End Class
