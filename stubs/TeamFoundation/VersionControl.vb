' Stand-in for the TFS client library and server (Microsoft.TeamFoundation.VersionControl.Client):
' version control in the TfsVersionControl database of the data tier. Each version of an item is
' a tbl_Version row (FullPath stored as "$\Team\a>b\"; ChangeType 0: moved with a renamed folder),
' tbl_Namespace holds each item's newest row. Server paths compare without case.
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports Microsoft.TeamFoundation.Client

Namespace Microsoft.TeamFoundation.VersionControl.Client

	Public Enum RecursionType
		None
		Full
	End Enum
	<Flags()> Public Enum GetOptions
		None
		Overwrite
		GetAll
	End Enum
	Public Enum ItemType
		Any = 0
		Folder = 1
		File = 2
	End Enum
	Public Enum DeletedState
		NonDeleted
		Deleted
		Any
	End Enum
	Public Enum LockLevel
		None
	End Enum
	Public Enum LabelChildOption
		Replace
		Merge
	End Enum
	' ToString gives e.g. "Add, Edit, Encoding" or "Edit, Rename".
	<Flags()> Public Enum ChangeType
		None = 1
		Add = 2
		Edit = 4
		Encoding = 8
		Rename = 16
		Delete = 32
		Undelete = 64
		Branch = 128
	End Enum

	' A tbl_Version row; in a workspace's view, with the item's pending change.
	Friend Class VRow
		Friend ItemId, VersionFrom, DeletionId, FileId As Integer
		Friend Path As String
		Friend ItemType As ItemType
		Friend Change As ChangeType
		Friend Pend As PRow
		Friend Sub New()
		End Sub
		Friend Sub New(ByVal r As DataRow)
			ItemId = r("ItemId")
			VersionFrom = r("VersionFrom")
			Path = Norm(r("FullPath"))
			ItemType = r("ItemType")
			DeletionId = r("DeletionId")
			FileId = r("FileId")
			Change = r("ChangeType")
		End Sub
	End Class

	' A tbl_PendingChange row; Committed is the item's server path before the change.
	Friend Class PRow
		Friend Id, ItemId, FileId As Integer
		Friend Target, Committed As String
		Friend Cmd As ChangeType
		Friend ItemType As ItemType
		Friend Sub New(ByVal r As DataRow)
			Id = r("PendingChangeId")
			ItemId = r("ItemId")
			FileId = r("FileId")
			Target = Norm(r("TargetServerItem"))
			If Not IsDBNull(r("CommittedServerItem")) Then Committed = Norm(r("CommittedServerItem"))
			Cmd = r("PendingCommand")
			ItemType = r("ItemType")
		End Sub
		Friend Function IsNew() As Boolean
			Return Has(Cmd, ChangeType.Add Or ChangeType.Branch Or ChangeType.Undelete)
		End Function
	End Class

	' Server paths "$/a/b" (stored as "$\a\b\": "_" becomes ">"), local paths with "/".
	Friend Module VcPath
		Friend Const MaxV As Integer = Integer.MaxValue
		' Also decodes the stored form.
		Function Norm(ByVal s As String) As String
			s = NormLocal(s.Replace(">", "_"))
			Return If(s = "$", "$/", s)
		End Function
		Function NormLocal(ByVal s As String) As String
			s = s.Replace("\", "/").TrimEnd("/"c)
			Return If(s = "", "/", s)
		End Function
		Function Enc(ByVal s As String) As String
			If s = "$/" Then Return "$\"
			Return "$\" & s.Substring(2).Replace("/", "\").Replace("_", ">") & "\"
		End Function
		Function Same(ByVal a As String, ByVal b As String) As Boolean
			Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
		End Function
		Function Under(ByVal a As String, ByVal b As String) As Boolean
			Return Same(a, b) OrElse a.StartsWith(If(b.EndsWith("/"), b, b & "/"), StringComparison.OrdinalIgnoreCase)
		End Function
		Function Parent(ByVal s As String) As String
			Dim i As Integer = s.LastIndexOf("/"c)
			If i <= 1 Then Return "$/"
			Return s.Substring(0, i)
		End Function
		Function Has(ByVal c As ChangeType, ByVal f As ChangeType) As Boolean
			Return (c And f) <> 0
		End Function
		Function ByPath(ByVal a As String, ByVal b As String) As Integer
			Return String.Compare(a, b, StringComparison.OrdinalIgnoreCase)
		End Function
	End Module

	Public Class VersionControlServer
		Private mTfs As TeamFoundationServer
		Private mCn As SqlConnection

		Friend Sub New(ByVal tfs As TeamFoundationServer)
			mTfs = tfs
		End Sub

		Public ReadOnly Property AuthenticatedUser() As String
			Get
				Return mTfs.AuthenticatedUserName
			End Get
		End Property

		' The tables; those VC_Backup copies have the columns of dbcreate.VersionALL_DBcreate.
		Friend Sub CreateSchema()
			Const CI As String = " COLLATE SQL_Latin1_General_CP1_CI_AS"
			For Each t As String In New String() { _
				"tbl_Identity (IdentityId int IDENTITY(1,1) PRIMARY KEY, DisplayName nvarchar(256))", _
				"tbl_ChangeSet (ChangeSetId int PRIMARY KEY, OwnerId int, CreationDate datetime, Comment nvarchar(2048), ExtendedComment ntext, CheckInNoteId int)", _
				"tbl_VersionedItem (ItemId int IDENTITY(1,1) PRIMARY KEY, BranchedFromItemId int, BranchedFromVersion int, ItemType tinyint)", _
				"tbl_Version (ItemId int, VersionFrom int, VersionTo int, FullPath nvarchar(1024)" & CI & ", ItemType tinyint, DeletionId int, FileId int, ChangeType int)", _
				"tbl_Namespace (FullPath nvarchar(1024)" & CI & ", VersionFrom int, ItemId int, DeletionId int, ItemType tinyint)", _
				"tbl_Content (FileId int PRIMARY KEY, Content image)", _
				"tbl_WorkingFolder (WorkspaceId int, ServerItem nvarchar(1024), LocalItem nvarchar(1024))", _
				"tbl_PolicyFailure (ChangeSetId int, PolicyName nvarchar(256), Message nvarchar(2048))", _
				"tbl_PolicyOverride (ChangeSetId int, Comment nvarchar(2048))", _
				"tbl_MergeHistory (SourceItemId int, SourceVersionFrom int, SourceVersionTo int, TargetItemId int, VersionLastMerged int, IgnoreMerge bit)", _
				"tbl_Label (LabelId int, LabelName nvarchar(64)" & CI & ", ItemId int, OwnerId int, Comment nvarchar(2048), LastModified datetime)", _
				"tbl_LabelEntry (LabelId int, ItemId int, [Recursive] bit, VersionFrom int)", _
				"tbl_ReleaseNote (ReleaseNoteId int, DateCreated datetime)", _
				"tbl_ReleaseNoteDefinition (AssociatedItem nvarchar(260), FieldName nvarchar(64), [Required] bit, DisplayOrder int)", _
				"tbl_ReleaseNoteDetails (ReleaseNoteId int, FieldName nvarchar(64), BaseValue nvarchar(2048), ExtendedValue ntext)", _
				"tbl_Workspace (WorkspaceId int, OwnerId int, WorkspaceName nvarchar(64), [Type] tinyint, Comment nvarchar(2048), CreationDate datetime, Computer nvarchar(31), PolicyOverrideComment nvarchar(2048), LastAccessDate datetime, CheckInNoteId int, DeletionId int)", _
				"tbl_PendingChange (PendingChangeId int, WorkspaceId int, TargetServerItem nvarchar(260), ItemId int, VersionFrom int, PendingCommand int, CreationDate datetime, ItemType tinyint, [Encoding] int, LockStatus tinyint, FileId int, BranchFromId int, BranchFromVersion int, TempFileId int, CommittedServerItem nvarchar(260), Depth int, IsPushed bit)", _
				"tbl_File (FileId int, ItemId int, VersionFrom int, HashValue binary(16), FileLength bigint, ContentType tinyint, CreationDate datetime, CompressedLength bigint, CompressionType tinyint)"}
				TfsSql.CreateTables(Cn(), "CREATE TABLE " & t)
			Next
		End Sub

		Friend Function Cn() As SqlConnection
			If mCn Is Nothing OrElse mCn.State <> ConnectionState.Open Then mCn = TfsSql.Open(mTfs, "TfsVersionControl")
			Return mCn
		End Function
		Friend Sub Close()
			If mCn IsNot Nothing Then mCn.Close()
		End Sub
		Friend Function Run(ByVal sql As String, ByVal ParamArray a() As Object) As Integer
			Return TfsSql.SqlRun(Cn(), sql, a)
		End Function
		Friend Function Tab(ByVal sql As String, ByVal ParamArray a() As Object) As DataTable
			Return TfsSql.SqlRows(Cn(), sql, a)
		End Function
		Friend Function Num(ByVal sql As String, ByVal ParamArray a() As Object) As Integer
			Dim v As Object = TfsSql.SqlValue(Cn(), sql, a)
			If v Is Nothing OrElse IsDBNull(v) Then Return 0
			Return CInt(v)
		End Function
		Friend Function NextId(ByVal table As String, ByVal col As String) As Integer
			Return Num("SELECT MAX(" & col & ") FROM " & table) + 1
		End Function
		Friend Function IdentityOf(ByVal name As String) As Integer
			Dim id As Integer = Num("SELECT IdentityId FROM tbl_Identity WHERE DisplayName = @p0", name)
			If id = 0 Then id = Num("INSERT INTO tbl_Identity (DisplayName) VALUES (@p0); SELECT SCOPE_IDENTITY()", name)
			Return id
		End Function
		Friend Function NewItem(ByVal t As ItemType, ByVal fromId As Integer, ByVal fromVersion As Integer) As Integer
			Return Num("INSERT INTO tbl_VersionedItem (BranchedFromItemId, BranchedFromVersion, ItemType) VALUES (@p0, @p1, @p2); SELECT SCOPE_IDENTITY()", _
				If(fromId = 0, Nothing, CObj(fromId)), If(fromId = 0, Nothing, CObj(fromVersion)), CInt(t))
		End Function
		Friend Sub NewChangeset(ByVal cs As Integer, ByVal owner As String, ByVal comment As String)
			Run("INSERT INTO tbl_ChangeSet VALUES (@p0, @p1, @p2, @p3, NULL, NULL)", cs, IdentityOf(owner), Now, If(comment, ""))
		End Sub
		Friend Sub WriteVersion(ByVal id As Integer, ByVal cs As Integer, ByVal path As String, ByVal t As ItemType, ByVal del As Integer, ByVal fid As Integer, ByVal ct As Integer)
			Run("UPDATE tbl_Version SET VersionTo = @p1 WHERE ItemId = @p0 AND VersionTo = @p2; DELETE FROM tbl_Namespace WHERE ItemId = @p0", id, cs - 1, MaxV)
			Run("INSERT INTO tbl_Version VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7); INSERT INTO tbl_Namespace VALUES (@p3, @p1, @p0, @p5, @p4)", _
				id, cs, MaxV, Enc(path), CInt(t), del, fid, ct)
		End Sub
		Friend Function StoreFile(ByVal b() As Byte) As Integer
			Dim fid As Integer = NextId("tbl_Content", "FileId")
			Run("INSERT INTO tbl_Content VALUES (@p0, @p1)", fid, b)
			Return fid
		End Function
		Friend Function Content(ByVal fid As Integer) As Byte()
			Dim v As Object = TfsSql.SqlValue(Cn(), "SELECT Content FROM tbl_Content WHERE FileId = @p0", fid)
			If TypeOf v Is Byte() Then Return v
			Return New Byte() {}
		End Function
		Friend Function Versions(ByVal where As String, ByVal ParamArray a() As Object) As List(Of VRow)
			Dim l As New List(Of VRow)
			For Each r As DataRow In Tab("SELECT * FROM tbl_Version WHERE " & where, a).Rows
				l.Add(New VRow(r))
			Next
			Return l
		End Function
		' The versions in effect at changeset v, by path.
		Friend Function ItemsAt(ByVal v As Integer, ByVal path As String, ByVal rec As RecursionType, ByVal del As DeletedState) As List(Of VRow)
			Dim l As List(Of VRow) = Versions("VersionFrom <= @p0 AND VersionTo >= @p0 AND FullPath LIKE @p1", v, Enc(Norm(path)) & If(rec = RecursionType.Full, "%", ""))
			l.RemoveAll(Function(x) del <> DeletedState.Any AndAlso (x.DeletionId <> 0) <> (del = DeletedState.Deleted))
			l.Sort(Function(a, b) ByPath(a.Path, b.Path))
			Return l
		End Function

		Public Function CreateWorkspace(ByVal name As String, ByVal owner As String) As Workspace
			If QueryWorkspaces(name, owner, Nothing).Length > 0 Then Throw New InvalidOperationException("The workspace " & name & ";" & owner & " already exists.")
			Dim id As Integer = NextId("tbl_Workspace", "WorkspaceId")
			Run("INSERT INTO tbl_Workspace VALUES (@p0, @p1, @p2, 0, '', @p3, @p4, NULL, @p3, NULL, 0)", _
				id, IdentityOf(owner), name, Now, Left(Environment.MachineName, 31))
			Return New Workspace(Me, id)
		End Function

		' Workspaces by name, owner and computer; Nothing or "" matches any.
		Public Function QueryWorkspaces(ByVal workspaceName As String, ByVal workspaceOwner As String, ByVal computer As String) As Workspace()
			Dim l As New List(Of Workspace)
			For Each r As DataRow In Tab("SELECT WorkspaceId, WorkspaceName, DisplayName, Computer FROM tbl_Workspace JOIN tbl_Identity ON IdentityId = OwnerId").Rows
				If Matches(workspaceName, r(1)) AndAlso Matches(workspaceOwner, r(2)) AndAlso Matches(Left(computer, 31), r(3)) Then l.Add(New Workspace(Me, r(0)))
			Next
			Return l.ToArray()
		End Function
		Private Shared Function Matches(ByVal want As String, ByVal have As Object) As Boolean
			Return String.IsNullOrEmpty(want) OrElse Same(want, have.ToString())
		End Function

		' Newest first, with the changes under the path (callers ask for all history with changes).
		Public Function QueryHistory(ByVal path As String, ByVal version As VersionSpec, ByVal deletionId As Integer, ByVal recursion As RecursionType, ByVal user As String, ByVal versionFrom As VersionSpec, ByVal versionTo As VersionSpec, ByVal maxCount As Integer, ByVal includeChanges As Boolean, ByVal slotMode As Boolean) As IEnumerable
			Dim ch As New Dictionary(Of Integer, List(Of Change))
			For Each x As VRow In Versions("ChangeType <> 0 AND VersionFrom <= @p0 AND FullPath LIKE @p1", version.Id, Enc(Norm(path)) & "%")
				If Not ch.ContainsKey(x.VersionFrom) Then ch(x.VersionFrom) = New List(Of Change)
				ch(x.VersionFrom).Add(New Change(New Item(x), x.Change))
			Next
			Dim res As New List(Of Changeset)
			For Each r As DataRow In Tab("SELECT ChangeSetId, Comment, DisplayName FROM tbl_ChangeSet JOIN tbl_Identity ON IdentityId = OwnerId ORDER BY ChangeSetId DESC").Rows
				Dim id As Integer = r(0)
				If Not ch.ContainsKey(id) Then Continue For
				ch(id).Sort(Function(a, b) ByPath(a.Item.ServerItem, b.Item.ServerItem))
				res.Add(New Changeset(id, r(1).ToString(), r(2).ToString(), ch(id).ToArray()))
			Next
			Return res
		End Function

		Public Function GetItems(ByVal path As String, ByVal recursion As RecursionType) As ItemSet
			Return GetItems(path, VersionSpec.Latest, recursion, DeletedState.NonDeleted, ItemType.Any)
		End Function

		''' <summary>
		''' The itemType argument is ignored here, so folders and files both come back. The
		''' library's GetItems returns only items of the requested type unless Any is passed.
		''' </summary>
		Public Function GetItems(ByVal path As String, ByVal version As VersionSpec, ByVal recursion As RecursionType, ByVal deletedState As DeletedState, ByVal itemType As ItemType) As ItemSet
			Return New ItemSet(ItemsAt(version.Id, path, recursion, deletedState).ConvertAll(Function(x) New Item(x)).ToArray())
		End Function

		Public Function GetItem(ByVal path As String, ByVal version As VersionSpec, ByVal deletionId As Integer) As Item
			For Each x As VRow In ItemsAt(version.Id, path, RecursionType.None, DeletedState.Any)
				If x.DeletionId = deletionId Then Return New Item(x)
			Next
			Throw New InvalidOperationException("The item " & path & " does not exist at the specified version.")
		End Function

		''' <summary>
		''' This stub ignores itemType and only checks for a non-deleted item at the path in the
		''' latest version. The library also requires the item to be of the given type, with Any
		''' matching both folders and files.
		''' </summary>
		Public Function ServerItemExists(ByVal path As String, ByVal itemType As ItemType) As Boolean
			Return ItemsAt(MaxV, path, RecursionType.None, DeletedState.NonDeleted).Count > 0
		End Function

		' The label belongs to the team project of its first item; Merge adds to one of the same name.
		Public Function CreateLabel(ByVal label As VersionControlLabel, ByVal items As LabelItemSpec(), ByVal options As LabelChildOption) As LabelResult()
			Dim found As New List(Of VRow)
			For Each s As LabelItemSpec In items
				Dim l As List(Of VRow) = ItemsAt(s.Version.Id, s.Item, s.Recursion, DeletedState.NonDeleted)
				If l.Count = 0 Then Throw New InvalidOperationException("The item " & s.Item & " could not be found at the specified version.")
				found.AddRange(l)
			Next
			Dim project As String = found(0).Path
			If project.IndexOf("/"c, 2) > 0 Then project = project.Substring(0, project.IndexOf("/"c, 2))
			Dim scopeId As Integer = Num("SELECT ItemId FROM tbl_Namespace WHERE FullPath = @p0 AND DeletionId = 0", Enc(project))
			Dim id As Integer = Num("SELECT LabelId FROM tbl_Label WHERE LabelName = @p0 AND ItemId = @p1", label.Name, scopeId)
			If id = 0 Then id = NextId("tbl_Label", "LabelId")
			If options = LabelChildOption.Replace Then Run("DELETE FROM tbl_LabelEntry WHERE LabelId = @p0", id)
			Run("DELETE FROM tbl_Label WHERE LabelId = @p0; INSERT INTO tbl_Label VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", _
				id, label.Name, scopeId, IdentityOf(If(label.Owner, AuthenticatedUser)), If(label.Comment, ""), Now)
			For Each x As VRow In found
				Run("DELETE FROM tbl_LabelEntry WHERE LabelId = @p0 AND ItemId = @p1; INSERT INTO tbl_LabelEntry VALUES (@p0, @p1, 0, @p2)", id, x.ItemId, x.VersionFrom)
			Next
			' This stub always returns one empty LabelResult, whatever was labelled. The library's
			' results carry the label's name, its scope and the status of the operation.
			Return New LabelResult() {New LabelResult}
		End Function
	End Class

	Public Class Workspace
		Private mVcs As VersionControlServer
		Private Id As Integer
		' The mappings as {server, local}.
		Private mMaps As List(Of String())
		' What Get wrote, by local path.
		Private mGot As New Dictionary(Of String, VRow)

		Friend Sub New(ByVal vcs As VersionControlServer, ByVal id As Integer)
			mVcs = vcs
			Me.Id = id
		End Sub

		Public ReadOnly Property VersionControlServer() As VersionControlServer
			Get
				Return mVcs
			End Get
		End Property

		Private Function Maps() As List(Of String())
			If mMaps IsNot Nothing Then Return mMaps
			mMaps = New List(Of String())
			For Each r As DataRow In mVcs.Tab("SELECT ServerItem, LocalItem FROM tbl_WorkingFolder WHERE WorkspaceId = @p0", Id).Rows
				mMaps.Add(New String() {r(0), r(1)})
			Next
			Return mMaps
		End Function
		Private Function ToServer(ByVal local As String) As String
			local = NormLocal(local)
			For Each m As String() In Maps()
				If Under(local, m(1)) Then Return Norm(m(0) & local.Substring(m(1).Length))
			Next
			Return Nothing
		End Function
		Private Function ToLocal(ByVal server As String) As String
			server = Norm(server)
			For Each m As String() In Maps()
				If Under(server, m(0)) Then Return NormLocal(m(1) & server.Substring(m(0).Length))
			Next
			Return Nothing
		End Function
		Private Function Resolve(ByVal path As String) As String
			If path.StartsWith("$") Then Return Norm(path)
			Return ToServer(path)
		End Function
		Private Shared Sub RemoveLocal(ByVal local As String)
			If File.Exists(local) Then
				File.Delete(local)
			ElseIf Directory.Exists(local) Then
				Directory.Delete(local, True)
			End If
		End Sub

		Private Function Pending() As List(Of PRow)
			Dim l As New List(Of PRow)
			For Each r As DataRow In mVcs.Tab("SELECT * FROM tbl_PendingChange WHERE WorkspaceId = @p0 ORDER BY PendingChangeId", Id).Rows
				l.Add(New PRow(r))
			Next
			Return l
		End Function

		' The newest items at, below and above the paths (and below pended renames), with the
		' pending changes applied, by path.
		Private Function View(ByVal ParamArray paths() As String) As Dictionary(Of String, VRow)
			Dim pend As List(Of PRow) = Pending()
			Dim a As New List(Of Object) From {MaxV}
			For Each pth As String In paths
				a.Add(Enc(pth) & "%")
				While pth <> "$/"
					pth = Parent(pth)
					a.Add(Enc(pth))
				End While
			Next
			For Each p As PRow In pend
				If Has(p.Cmd, ChangeType.Rename) Then a.Add(Enc(p.Committed) & "%")
			Next
			Dim sql As String = "VersionTo = @p0 AND DeletionId = 0 AND (FullPath = '-'"
			For i As Integer = 1 To a.Count - 1
				sql &= " OR FullPath LIKE @p" & i
			Next
			Dim d As New Dictionary(Of Integer, VRow)
			For Each x As VRow In mVcs.Versions(sql & ")", a.ToArray())
				d(x.ItemId) = x
			Next
			For Each p As PRow In pend
				If p.IsNew() Then
					d(p.ItemId) = New VRow With {.ItemId = p.ItemId, .Path = p.Target, .ItemType = p.ItemType, .Pend = p}
				ElseIf d.ContainsKey(p.ItemId) Then
					Dim it As VRow = d(p.ItemId)
					it.Pend = p
					If Has(p.Cmd, ChangeType.Delete) Then
						d.Remove(p.ItemId)
					ElseIf Has(p.Cmd, ChangeType.Rename) Then
						Dim old As String = it.Path
						For Each y As VRow In d.Values
							If Under(y.Path, old) Then y.Path = p.Target & y.Path.Substring(old.Length)
						Next
					End If
				End If
			Next
			Dim v As New Dictionary(Of String, VRow)(StringComparer.OrdinalIgnoreCase)
			For Each y As VRow In d.Values
				v(y.Path) = y
			Next
			Return v
		End Function

		Private Sub Pend(ByVal v As Dictionary(Of String, VRow), ByVal itemId As Integer, ByVal target As String, ByVal cmd As ChangeType, ByVal t As ItemType, ByVal ver As Integer, ByVal committed As String, Optional ByVal fid As Integer = 0)
			mVcs.Run("INSERT INTO tbl_PendingChange VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, 0, NULL, @p8, NULL, NULL, NULL, @p9, @p10, 0)", mVcs.NextId("tbl_PendingChange", "PendingChangeId"), _
				Id, Enc(target), itemId, ver, CInt(cmd), Now, CInt(t), fid, If(committed Is Nothing, Nothing, Enc(committed)), target.Split("/"c).Length - 1)
			If v IsNot Nothing AndAlso Not v.ContainsKey(target) Then v(target) = New VRow With {.ItemId = itemId, .Path = target, .ItemType = t}
		End Sub
		Private Sub SetPend(ByVal p As PRow, ByVal cmd As ChangeType, ByVal target As String)
			mVcs.Run("UPDATE tbl_PendingChange SET PendingCommand = @p1, TargetServerItem = @p2 WHERE PendingChangeId = @p0", p.Id, CInt(cmd), Enc(target))
		End Sub
		Private Sub DropPend(ByVal id As Integer)
			mVcs.Run("DELETE FROM tbl_PendingChange WHERE PendingChangeId = @p0", id)
		End Sub
		' Pends cmd on an item, or adds it to its pending change (an add stays one when renamed).
		Private Sub PendOn(ByVal it As VRow, ByVal cmd As ChangeType, ByVal target As String)
			If it.Pend Is Nothing Then
				Pend(Nothing, it.ItemId, target, cmd, it.ItemType, it.VersionFrom, it.Path)
			Else
				If it.Pend.IsNew() Then cmd = cmd And Not ChangeType.Rename
				SetPend(it.Pend, it.Pend.Cmd Or cmd, target)
			End If
		End Sub

		Private Function AddItem(ByVal v As Dictionary(Of String, VRow), ByVal path As String, ByVal t As ItemType) As Integer
			Dim n As Integer = AddParents(v, path)
			Pend(v, mVcs.NewItem(t, 0, 0), path, ChangeType.Add Or ChangeType.Encoding, t, 0, Nothing)
			Return n + 1
		End Function
		Private Function AddParents(ByVal v As Dictionary(Of String, VRow), ByVal path As String) As Integer
			Dim par As String = Parent(path)
			If par = "$/" OrElse v.ContainsKey(par) Then Return 0
			Return AddItem(v, par, ItemType.Folder)
		End Function

		Public Function PendAdd(ByVal path As String) As Integer
			Return PendAdd(path, False)
		End Function

		Public Function PendAdd(ByVal path As String, ByVal recursive As Boolean) As Integer
			Dim local As String = NormLocal(path)
			Dim s As String = ToServer(local)
			If s Is Nothing OrElse Not File.Exists(local) AndAlso Not Directory.Exists(local) Then Return 0
			Dim v As Dictionary(Of String, VRow) = View(s)
			Dim all As New List(Of String) From {local}
			If recursive AndAlso Directory.Exists(local) Then all.AddRange(Directory.GetFileSystemEntries(local, "*", SearchOption.AllDirectories))
			all.Sort(StringComparer.Ordinal)
			Dim n As Integer = 0
			For Each e As String In all
				s = ToServer(e)
				If Not v.ContainsKey(s) Then n += AddItem(v, s, If(Directory.Exists(e), ItemType.Folder, ItemType.File))
			Next
			Return n
		End Function

		Public Function PendEdit(ByVal path As String) As Integer
			Return PendEdit(path, RecursionType.None)
		End Function

		Public Function PendEdit(ByVal path As String, ByVal recursion As RecursionType) As Integer
			Dim s As String = Resolve(path)
			If s Is Nothing Then Return 0
			Dim n As Integer = 0
			For Each it As VRow In View(s).Values
				If it.ItemType = ItemType.File AndAlso (Same(it.Path, s) OrElse recursion = RecursionType.Full AndAlso Under(it.Path, s)) Then
					PendOn(it, ChangeType.Edit, it.Path)
					n += 1
				End If
			Next
			Return n
		End Function

		Public Function PendDelete(ByVal path As String) As Integer
			Return PendDelete(path, RecursionType.Full)
		End Function

		' Deletes everything below too; pended adds there are undone.
		Public Function PendDelete(ByVal path As String, ByVal recursion As RecursionType) As Integer
			Dim s As String = Resolve(path)
			If s Is Nothing Then Return 0
			Dim v As Dictionary(Of String, VRow) = View(s)
			If Not v.ContainsKey(s) Then Return 0
			Dim n As Integer = 0
			For Each y As VRow In v.Values
				If Not Under(y.Path, s) Then Continue For
				If y.Pend IsNot Nothing AndAlso y.Pend.IsNew() Then
					DropPend(y.Pend.Id)
				Else
					PendOn(y, ChangeType.Delete, y.Path)
				End If
				n += 1
			Next
			RemoveLocal(ToLocal(s))
			Return n
		End Function

		' deletionId 0: the newest deletion; what was deleted along with the item comes back too.
		Public Function PendUndelete(ByVal path As String, ByVal deletionId As Integer) As Integer
			Dim s As String = Resolve(path)
			If s Is Nothing Then Return 0
			Dim v As Dictionary(Of String, VRow) = View(s)
			If v.ContainsKey(s) Then Return 0
			Dim del As VRow = Nothing
			For Each x As VRow In mVcs.ItemsAt(MaxV, s, RecursionType.None, DeletedState.Deleted)
				If (deletionId = 0 OrElse x.DeletionId = deletionId) AndAlso (del Is Nothing OrElse x.DeletionId > del.DeletionId) Then del = x
			Next
			Dim pl As List(Of PRow) = Pending()
			If del Is Nothing OrElse pl.Exists(Function(q) q.ItemId = del.ItemId) Then Return 0
			Dim n As Integer = AddParents(v, s)
			For Each x As VRow In mVcs.ItemsAt(MaxV, s, RecursionType.Full, DeletedState.Deleted)
				If x.DeletionId <> del.DeletionId OrElse pl.Exists(Function(q) q.ItemId = x.ItemId) Then Continue For
				Pend(v, x.ItemId, x.Path, ChangeType.Undelete, x.ItemType, x.VersionFrom, x.Path)
				n += 1
			Next
			Return n
		End Function

		Public Function PendRename(ByVal oldPath As String, ByVal newPath As String) As Integer
			Dim os As String = Resolve(oldPath), ns As String = Resolve(newPath)
			If os Is Nothing OrElse ns Is Nothing OrElse ns = "$/" Then Return 0
			Dim v As Dictionary(Of String, VRow) = View(os, ns)
			Dim it As VRow = Nothing, other As VRow = Nothing
			If Not v.TryGetValue(os, it) OrElse v.TryGetValue(ns, other) AndAlso other IsNot it Then Return 0
			Dim old As String = it.Path
			If Under(ns, old) AndAlso Not Same(ns, old) Then Return 0
			Dim n As Integer = AddParents(v, ns)
			For Each q As PRow In Pending()
				If q.ItemId <> it.ItemId AndAlso Under(q.Target, old) Then SetPend(q, q.Cmd, ns & q.Target.Substring(old.Length))
			Next
			PendOn(it, ChangeType.Rename, ns)
			Dim ol As String = ToLocal(old), nl As String = ToLocal(ns)
			If ol IsNot Nothing AndAlso nl IsNot Nothing AndAlso ol <> nl AndAlso Not File.Exists(nl) AndAlso Not Directory.Exists(nl) Then
				Directory.CreateDirectory(System.IO.Path.GetDirectoryName(nl))
				If File.Exists(ol) Then File.Move(ol, nl)
				If Directory.Exists(ol) Then Directory.Move(ol, nl)
			End If
			Return n + 1
		End Function

		''' <summary>
		''' The lockLevel argument is ignored, so no lock is placed. The library pends the requested
		''' lock on the new branch items along with the branch.
		''' </summary>
		Public Function PendBranch(ByVal sourcePath As String, ByVal targetPath As String, ByVal version As VersionSpec, ByVal lockLevel As LockLevel, ByVal updateDisk As Boolean) As Integer
			Dim ss As String = Resolve(sourcePath), ts As String = Resolve(targetPath)
			If ss Is Nothing OrElse ts Is Nothing Then Return 0
			Dim src As List(Of VRow) = mVcs.ItemsAt(version.Id, ss, RecursionType.Full, DeletedState.NonDeleted)
			Dim v As Dictionary(Of String, VRow) = View(ts)
			If src.Count = 0 OrElse v.ContainsKey(ts) OrElse Under(ts, src(0).Path) Then Return 0
			Dim n As Integer = AddParents(v, ts)
			For Each x As VRow In src
				Dim t As String = ts & x.Path.Substring(src(0).Path.Length)
				Pend(v, mVcs.NewItem(x.ItemType, x.ItemId, x.VersionFrom), t, ChangeType.Branch, x.ItemType, 0, Nothing, x.FileId)
				If updateDisk Then Download(x, ToLocal(t))
				n += 1
			Next
			Return n
		End Function

		' A folder's add, branch, undelete or delete takes those below it along; a rename's undo
		' takes those below it back to the old path.
		Private Function UndoRows(ByVal sel As List(Of PRow)) As Integer
			Dim all As List(Of PRow) = Pending()
			Dim gone As New HashSet(Of Integer)
			For Each p As PRow In sel
				gone.Add(p.Id)
				If p.ItemType = ItemType.Folder AndAlso (p.IsNew() OrElse Has(p.Cmd, ChangeType.Delete)) Then
					For Each q As PRow In all
						If Under(q.Target, p.Target) Then gone.Add(q.Id)
					Next
				ElseIf Has(p.Cmd, ChangeType.Rename) Then
					For Each q As PRow In all
						If q.Id <> p.Id AndAlso Not gone.Contains(q.Id) AndAlso Under(q.Target, p.Target) Then SetPend(q, q.Cmd, p.Committed & q.Target.Substring(p.Target.Length))
					Next
				End If
			Next
			For Each i As Integer In gone
				DropPend(i)
			Next
			Return gone.Count
		End Function

		Public Function Undo(ByVal path As String) As Integer
			Return Undo(New String() {path}, RecursionType.None, True)
		End Function

		Public Function Undo(ByVal items As String(), ByVal updateDisk As Boolean) As Integer
			Return Undo(items, RecursionType.None, updateDisk)
		End Function

		Public Function Undo(ByVal items As String(), ByVal recursion As RecursionType, ByVal updateDisk As Boolean) As Integer
			Dim paths() As String = Array.ConvertAll(items, AddressOf Resolve)
			Return UndoRows(Pending().FindAll(Function(p) Array.Exists(paths, _
				Function(s) s IsNot Nothing AndAlso (Same(p.Target, s) OrElse recursion = RecursionType.Full AndAlso Under(p.Target, s)))))
		End Function

		Public Sub Undo(ByVal changes As PendingChange())
			UndoRows(Pending().FindAll(Function(p) Array.Exists(changes, Function(c) c.Id = p.Id)))
		End Sub

		Public Function GetPendingChanges() As PendingChange()
			Return Pending().ConvertAll(Function(p) New PendingChange(p.Id, p.Target)).ToArray()
		End Function

		' A file's content is read from its local file.
		Public Function CheckIn(ByVal changes As PendingChange(), ByVal author As String, ByVal comment As String, ByVal checkinNote As Object, ByVal workItemChanges As Object, ByVal policyOverride As Object) As Integer
			Dim rows As List(Of PRow) = Pending().FindAll(Function(p) Array.Exists(changes, Function(c) c.Id = p.Id))
			If rows.Count = 0 Then Return 0
			rows.Sort(Function(a, b) ByPath(a.Target, b.Target))
			Dim cs As Integer = mVcs.NextId("tbl_ChangeSet", "ChangeSetId")
			mVcs.NewChangeset(cs, If(author, mVcs.AuthenticatedUser), comment)
			Dim done As New HashSet(Of Integer)(rows.ConvertAll(Function(p) p.ItemId))
			For Each p As PRow In rows
				Dim prev As VRow = mVcs.Versions("ItemId = @p0 AND VersionTo = @p1", p.ItemId, MaxV).FirstOrDefault()
				Dim ct As ChangeType = p.Cmd
				Dim fid As Integer = If(prev Is Nothing, p.FileId, prev.FileId)
				Dim del As Integer = 0
				Dim local As String = ToLocal(p.Target)
				If Has(ct, ChangeType.Add) Then
					ct = If(p.ItemType = ItemType.File, ChangeType.Add Or ChangeType.Edit Or ChangeType.Encoding, ChangeType.Add Or ChangeType.Encoding)
				ElseIf Has(ct, ChangeType.Delete) Then
					ct = ct And (ChangeType.Delete Or ChangeType.Rename)
					del = cs
				End If
				If p.ItemType = ItemType.File AndAlso Has(ct, ChangeType.Edit) AndAlso File.Exists(local) Then fid = mVcs.StoreFile(File.ReadAllBytes(local))
				If prev IsNot Nothing AndAlso Has(ct, ChangeType.Rename) Then
					' What is below a renamed folder moves along.
					For Each c As VRow In mVcs.ItemsAt(MaxV, prev.Path, RecursionType.Full, DeletedState.Any)
						If done.Add(c.ItemId) Then mVcs.WriteVersion(c.ItemId, cs, p.Target & c.Path.Substring(prev.Path.Length), c.ItemType, c.DeletionId, c.FileId, 0)
					Next
				End If
				mVcs.WriteVersion(p.ItemId, cs, p.Target, p.ItemType, del, fid, ct)
				DropPend(p.Id)
			Next
			Return cs
		End Function

		Public Sub CreateMapping(ByVal workingFolder As WorkingFolder)
			mMaps = Nothing
			mVcs.Run("INSERT INTO tbl_WorkingFolder VALUES (@p0, @p1, @p2)", Id, Norm(workingFolder.ServerItem), NormLocal(workingFolder.LocalItem))
		End Sub

		Public Function GetWorkingFolderForServerItem(ByVal serverItem As String) As WorkingFolder
			Dim l As String = ToLocal(serverItem)
			If l Is Nothing Then Return Nothing
			Return New WorkingFolder(Norm(serverItem), l)
		End Function

		Private Sub Download(ByVal x As VRow, ByVal local As String)
			If local Is Nothing Then Return
			If x.ItemType = ItemType.Folder Then
				Directory.CreateDirectory(local)
			Else
				Directory.CreateDirectory(System.IO.Path.GetDirectoryName(local))
				File.WriteAllBytes(local, mVcs.Content(x.FileId))
			End If
		End Sub

		Public Sub [Get]()
			[Get](VersionSpec.Latest, GetOptions.None)
		End Sub

		' Writes what changed or is missing on disk, removes what was got before and is gone.
		Public Sub [Get](ByVal version As VersionSpec, ByVal options As GetOptions)
			Dim want As New Dictionary(Of String, VRow)
			For Each m As String() In Maps()
				For Each x As VRow In mVcs.ItemsAt(version.Id, m(0), RecursionType.Full, DeletedState.NonDeleted)
					want(ToLocal(x.Path)) = x
				Next
			Next
			For Each l As String In mGot.Keys
				If Not want.ContainsKey(l) OrElse want(l).ItemId <> mGot(l).ItemId Then RemoveLocal(l)
			Next
			For Each l As String In want.Keys
				If Not mGot.ContainsKey(l) OrElse mGot(l).VersionFrom <> want(l).VersionFrom OrElse Not File.Exists(l) AndAlso Not Directory.Exists(l) Then Download(want(l), l)
			Next
			mGot = want
		End Sub

		''' <summary>
		''' This stub ignores options and always returns an empty GetStatus. The library's GetStatus
		''' reports the number of operations, conflicts and failures of the get.
		''' </summary>
		Public Function [Get](ByVal items As String(), ByVal version As VersionSpec, ByVal recursion As RecursionType, ByVal options As GetOptions) As GetStatus
			For Each i As String In items
				Dim s As String = Resolve(i)
				If s Is Nothing Then Continue For
				For Each x As VRow In mVcs.ItemsAt(version.Id, s, recursion, DeletedState.NonDeleted)
					Download(x, ToLocal(x.Path))
				Next
			Next
			Return New GetStatus
		End Function

		Public Sub Delete()
			For Each t As String In New String() {"tbl_PendingChange", "tbl_WorkingFolder", "tbl_Workspace"}
				mVcs.Run("DELETE FROM " & t & " WHERE WorkspaceId = @p0", Id)
			Next
		End Sub
	End Class

	Public Class WorkingFolder
		Public ReadOnly Property ServerItem As String
		Public ReadOnly Property LocalItem As String
		Public Sub New(ByVal serverItem As String, ByVal localItem As String)
			Me.ServerItem = serverItem
			Me.LocalItem = localItem
		End Sub
	End Class

	Public Class Changeset
		Public ReadOnly Property ChangesetId As Integer
		Public ReadOnly Property Comment As String
		Public ReadOnly Property Committer As String
		Public ReadOnly Property Changes As Change()
		Friend Sub New(ByVal id As Integer, ByVal comment As String, ByVal committer As String, ByVal changes As Change())
			ChangesetId = id
			Me.Comment = comment
			Me.Committer = committer
			Me.Changes = changes
		End Sub
	End Class

	Public Class Change
		Public ReadOnly Property Item As Item
		Public ReadOnly Property ChangeType As ChangeType
		Friend Sub New(ByVal item As Item, ByVal type As ChangeType)
			Me.Item = item
			ChangeType = type
		End Sub
	End Class

	Public Class Item
		Public ReadOnly Property ServerItem As String
		Public ReadOnly Property ItemId As Integer
		Public ReadOnly Property ItemType As ItemType
		Public ReadOnly Property ChangesetId As Integer
		Public ReadOnly Property DeletionId As Integer
		Friend Sub New(ByVal v As VRow)
			ServerItem = v.Path
			ItemId = v.ItemId
			ItemType = v.ItemType
			ChangesetId = v.VersionFrom
			DeletionId = v.DeletionId
		End Sub
	End Class

	Public Class ItemSet
		Public ReadOnly Property Items As Item()
		Friend Sub New(ByVal items As Item())
			Me.Items = items
		End Sub
	End Class

	Public Class ItemSpec
		Friend Item As String
		Friend Recursion As RecursionType
		Public Sub New(ByVal item As String, ByVal recursion As RecursionType)
			Me.Item = item
			Me.Recursion = recursion
		End Sub
	End Class

	' A changeset number; Latest lies past every changeset.
	Public Class VersionSpec
		Friend Id As Integer
		Public Shared ReadOnly Property Latest As VersionSpec = New VersionSpec(MaxV)
		Friend Sub New(ByVal id As Integer)
			Me.Id = id
		End Sub
		Public Shared Function ParseSingleSpec(ByVal versionSpec As String, ByVal user As String) As VersionSpec
			Dim n As Integer
			' Only changeset specifications are accepted here, as a number with any number of
			' leading uppercase C characters stripped. The library also parses T for the latest
			' version, D for dates, L for labels and W for workspace versions, and uses user as
			' the owner for a workspace version that names none. This stub ignores user.
			If Not Integer.TryParse(versionSpec.TrimStart("C"c), n) OrElse n <= 0 Then Throw New ArgumentException("The version specification " & versionSpec & " is not valid.")
			Return New VersionSpec(n)
		End Function
	End Class

	Public Class PendingChange
		Friend Id As Integer
		Public ReadOnly Property ServerItem As String
		Friend Sub New(ByVal id As Integer, ByVal serverItem As String)
			Me.Id = id
			Me.ServerItem = serverItem
		End Sub
	End Class

	Public Class GetStatus
	End Class

	Public Class LabelItemSpec
		Friend Item As String
		Friend Recursion As RecursionType
		Friend Version As VersionSpec
		''' <summary>
		''' The exclude argument is ignored, so every spec adds items to the label. In the library,
		''' an excluded spec removes those items from the label instead.
		''' </summary>
		Public Sub New(ByVal itemSpec As ItemSpec, ByVal version As VersionSpec, ByVal exclude As Boolean)
			Item = itemSpec.Item
			Recursion = itemSpec.Recursion
			Me.Version = version
		End Sub
	End Class

	Public Class VersionControlLabel
		Friend Name, Owner, Comment As String
		''' <summary>
		''' This stub ignores sourceControl and scope. CreateLabel takes the team project of the
		''' first labelled item as the label's scope, where the library uses the scope given here.
		''' </summary>
		Public Sub New(ByVal sourceControl As VersionControlServer, ByVal name As String, ByVal owner As String, ByVal scope As String, ByVal comment As String)
			Me.Name = name
			Me.Owner = owner
			Me.Comment = comment
		End Sub
	End Class

	Public Class LabelResult
	End Class
End Namespace
