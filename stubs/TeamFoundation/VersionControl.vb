' Stand-in for the TFS client library and server (Microsoft.TeamFoundation.VersionControl.Client):
' version control kept in the TfsVersionControl database of the data tier (SQL Server).
' Every version of an item is a tbl_Version row (VersionFrom..VersionTo, FullPath in the stored
' form "$\Team\a>b\": "/" becomes "\", "_" becomes ">", a trailing "\"); its change type says what
' the changeset did to it (0: moved along with a renamed folder). tbl_Namespace holds each item's
' newest row. File contents are kept in tbl_File (one row per stored content) and tbl_Content.
' Workspaces, mappings, local versions and pending changes live in tbl_Workspace,
' tbl_WorkingFolder, tbl_LocalVersion and tbl_PendingChange. Server paths compare without case;
' local paths may come with "\" separators.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports Microsoft.TeamFoundation.Client

Namespace Microsoft.TeamFoundation.VersionControl.Client

    Public Enum RecursionType
        None = 0
        OneLevel = 1
        Full = 2
    End Enum
    <Flags()> Public Enum GetOptions
        None = 0
        Overwrite = 1
        GetAll = 2
    End Enum
    Public Enum ItemType
        Any = 0
        Folder = 1
        File = 2
    End Enum
    Public Enum DeletedState
        NonDeleted = 0
        Deleted = 1
        Any = 2
    End Enum
    Public Enum LockLevel
        None = 0
    End Enum
    Public Enum LabelChildOption
        Fail = 0
        Replace = 1
        Merge = 2
    End Enum
    ''' <summary>ToString gives the change text, e.g. "Add, Edit, Encoding" or "Edit, Rename".</summary>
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

    ''' <summary>One version of an item (a tbl_Version row).</summary>
    Friend Class VRow
        Friend ItemId, VersionFrom, DeletionId, FileId As Integer
        Friend Path As String
        Friend ItemType As ItemType
        Friend Change As ChangeType
        Friend Sub New(ByVal r As DataRow)
            ItemId = CInt(r("ItemId"))
            VersionFrom = CInt(r("VersionFrom"))
            Path = Dec(r("FullPath").ToString())
            ItemType = CType(CInt(r("ItemType")), ItemType)
            DeletionId = CInt(r("DeletionId"))
            FileId = If(IsDBNull(r("FileId")), 0, CInt(r("FileId")))
            Change = CType(CInt(r("ChangeType")), ChangeType)
        End Sub
    End Class

    ''' <summary>A pending change (a tbl_PendingChange row).</summary>
    Friend Class PRow
        Friend Id, ItemId, VersionFrom, FileId, BranchFromId, BranchFromVersion As Integer
        Friend Target, Committed As String
        Friend Cmd As ChangeType
        Friend ItemType As ItemType
        Friend Sub New(ByVal r As DataRow)
            Id = CInt(r("PendingChangeId"))
            ItemId = CInt(r("ItemId"))
            VersionFrom = CInt(r("VersionFrom"))
            FileId = If(IsDBNull(r("FileId")), 0, CInt(r("FileId")))
            BranchFromId = If(IsDBNull(r("BranchFromId")), 0, CInt(r("BranchFromId")))
            BranchFromVersion = If(IsDBNull(r("BranchFromVersion")), 0, CInt(r("BranchFromVersion")))
            Target = Dec(r("TargetServerItem").ToString())
            Committed = If(IsDBNull(r("CommittedServerItem")), Nothing, Dec(r("CommittedServerItem").ToString()))
            Cmd = CType(CInt(r("PendingCommand")), ChangeType)
            ItemType = CType(CInt(r("ItemType")), ItemType)
        End Sub
    End Class

    ''' <summary>An item as a workspace sees it: the newest version with its pending change applied.</summary>
    Friend Class VItem
        Friend ItemId As Integer
        Friend Path As String
        Friend ItemType As ItemType
        Friend Ver As VRow
        Friend Pend As PRow
    End Class

    ''' <summary>Path rules: server paths "$/a/b" (no trailing "/"), stored form "$\a\b\", local paths with "/".</summary>
    Friend Module VcPath
        Friend Const MaxV As Integer = Integer.MaxValue
        Friend Const VSel As String = "SELECT ItemId, VersionFrom, FullPath, ItemType, DeletionId, FileId, ChangeType FROM tbl_Version "
        Friend Function Norm(ByVal s As String) As String
            s = s.Replace("\", "/").Replace(">", "_")
            While s.Length > 2 AndAlso s.EndsWith("/")
                s = s.Substring(0, s.Length - 1)
            End While
            If s = "$" Then s = "$/"
            Return s
        End Function
        Friend Function NormLocal(ByVal s As String) As String
            s = s.Replace("\", "/")
            While s.Length > 1 AndAlso s.EndsWith("/")
                s = s.Substring(0, s.Length - 1)
            End While
            Return s
        End Function
        Friend Function Enc(ByVal s As String) As String
            If s = "$/" Then Return "$\"
            Return "$\" & s.Substring(2).Replace("/", "\").Replace("_", ">") & "\"
        End Function
        Friend Function Dec(ByVal s As String) As String
            Return Norm(s.TrimEnd("\"c))
        End Function
        Friend Function Same(ByVal a As String, ByVal b As String) As Boolean
            Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
        End Function
        ''' <summary>True when a is b or lies below it.</summary>
        Friend Function Under(ByVal a As String, ByVal b As String) As Boolean
            If Same(a, b) Then Return True
            Return a.StartsWith(If(b.EndsWith("/"), b, b & "/"), StringComparison.OrdinalIgnoreCase)
        End Function
        Friend Function Parent(ByVal s As String) As String
            Dim i As Integer = s.LastIndexOf("/"c)
            If i <= 1 Then Return "$/"
            Return s.Substring(0, i)
        End Function
        Friend Function Has(ByVal c As ChangeType, ByVal f As ChangeType) As Boolean
            Return (c And f) <> 0
        End Function
        Friend Function ByPath(ByVal a As String, ByVal b As String) As Integer
            Return String.Compare(a, b, StringComparison.OrdinalIgnoreCase)
        End Function
    End Module

    Public Class VersionControlServer
        Friend Tfs As TeamFoundationServer
        Private mCn As SqlConnection

        Friend Sub New(ByVal tfs As TeamFoundationServer)
            Me.Tfs = tfs
        End Sub

        Public ReadOnly Property AuthenticatedUser() As String
            Get
                Return Tfs.AuthenticatedUserName
            End Get
        End Property

        ''' <summary>Creates the version control tables when missing, and changeset 1 with the root "$/".</summary>
        Friend Shared Sub CreateSchema(ByVal tfs As TeamFoundationServer)
            Const CI As String = " COLLATE SQL_Latin1_General_CP1_CI_AS"
            Using cn As SqlConnection = TfsSql.Open(tfs, "TfsVersionControl")
                TfsSql.CreateTables(cn, _
                    "CREATE TABLE [dbo].[tbl_Identity]([IdentityId] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY,[DisplayName] [nvarchar](256)" & CI & " NOT NULL)", _
                    "CREATE TABLE [dbo].[tbl_ChangeSet]([ChangeSetId] [int] NOT NULL,[OwnerId] [int] ,[CreationDate] [datetime] ,[Comment] [nvarchar](2048)" & CI & " NULL,[ExtendedComment] [ntext] NULL,[CheckInNoteId] [int] NULL,CONSTRAINT [PK_tbl_ChangeSet] PRIMARY KEY CLUSTERED (ChangeSetId))", _
                    "CREATE TABLE [dbo].[tbl_ChangeSetCommitter]([ChangeSetId] [int] NOT NULL PRIMARY KEY,[CommitterId] [int] NOT NULL)", _
                    "CREATE TABLE [dbo].[tbl_VersionedItem]([ItemId] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY,[BranchedFromItemId] [int] NULL,[BranchedFromVersion] [int] NULL,[ItemType] [tinyint] NOT NULL)", _
                    "CREATE TABLE [dbo].[tbl_Version]([ItemId] [int] NOT NULL,[VersionFrom] [int] NOT NULL,[VersionTo] [int] NOT NULL,[FullPath] [nvarchar](1024)" & CI & " NOT NULL,[ItemType] [tinyint] NOT NULL,[DeletionId] [int] NOT NULL,[FileId] [int] NULL,[ChangeType] [int] NOT NULL,PRIMARY KEY ([ItemId],[VersionFrom]))", _
                    "CREATE TABLE [dbo].[tbl_Namespace]([FullPath] [nvarchar](1024)" & CI & " NOT NULL,[VersionFrom] [int] NOT NULL,[ItemId] [int] NOT NULL,[DeletionId] [int] NOT NULL,[ItemType] [tinyint] NOT NULL)", _
                    "CREATE TABLE [dbo].[tbl_Content]([FileId] [int] NOT NULL PRIMARY KEY,[Content] [image] NULL)", _
                    "CREATE TABLE [dbo].[tbl_WorkingFolder]([WorkspaceId] [int] NOT NULL,[ServerItem] [nvarchar](1024) NOT NULL,[LocalItem] [nvarchar](1024) NOT NULL)", _
                    "CREATE TABLE [dbo].[tbl_LocalVersion]([WorkspaceId] [int] NOT NULL,[ItemId] [int] NOT NULL,[LocalItem] [nvarchar](1024) NOT NULL,[VersionLocal] [int] NOT NULL)", _
                    "CREATE TABLE [dbo].[tbl_PolicyFailure]([ChangeSetId] [int] NOT NULL,[PolicyName] [nvarchar](256) NOT NULL,[Message] [nvarchar](2048) NOT NULL)", _
                    "CREATE TABLE [dbo].[tbl_PolicyOverride]([ChangeSetId] [int] NOT NULL,[Comment] [nvarchar](2048) NOT NULL,CONSTRAINT [PK_tbl_PolicyOverride] PRIMARY KEY CLUSTERED ([ChangeSetId]))", _
                    "CREATE TABLE [dbo].[tbl_MergeHistory]([SourceItemId] [int] NOT NULL,[SourceVersionFrom] [int] NOT NULL,[SourceVersionTo] [int] NOT NULL,[TargetItemId] [int] NOT NULL,[VersionLastMerged] [int] NOT NULL,[IgnoreMerge] [bit] NOT NULL)", _
                    "CREATE TABLE [dbo].[tbl_Label]([LabelId] [int] NOT NULL,[LabelName] [nvarchar](64)" & CI & " NOT NULL,[ItemId] [int] NOT NULL,[OwnerId] [int] NOT NULL,[Comment] [nvarchar](2048) NOT NULL,[LastModified] [datetime] NOT NULL,CONSTRAINT [PK_tbl_Label] PRIMARY KEY CLUSTERED ([LabelId]))", _
                    "CREATE TABLE [dbo].[tbl_LabelEntry]([LabelId] [int] NOT NULL,[ItemId] [int] NOT NULL,[Recursive] [bit] NOT NULL,[VersionFrom] [int] NOT NULL,CONSTRAINT [PK_tbl_LabelEntry] PRIMARY KEY CLUSTERED ([LabelId],[ItemId],[Recursive]))", _
                    "CREATE TABLE [dbo].[tbl_ReleaseNote]([ReleaseNoteId] [int] NOT NULL,[DateCreated] [datetime] NOT NULL,CONSTRAINT [PK_tbl_ReleaseNote] PRIMARY KEY CLUSTERED ([ReleaseNoteId]))", _
                    "CREATE TABLE [dbo].[tbl_ReleaseNoteDefinition]([AssociatedItem] [nvarchar](260)" & CI & " NOT NULL,[FieldName] [nvarchar](64) NOT NULL,[Required] [bit] NOT NULL,[DisplayOrder] [int] NULL,CONSTRAINT [PK_tbl_ReleaseNoteDefinition] PRIMARY KEY CLUSTERED ([AssociatedItem],[FieldName]))", _
                    "CREATE TABLE [dbo].[tbl_ReleaseNoteDetails]([ReleaseNoteId] [int] NOT NULL,[FieldName] [nvarchar](64) NOT NULL,[BaseValue] [nvarchar](2048) NOT NULL,[ExtendedValue] [ntext] NULL,CONSTRAINT [PK_tbl_ReleaseNoteDetails] PRIMARY KEY CLUSTERED ([ReleaseNoteId],[FieldName]))", _
                    "CREATE TABLE [dbo].[tbl_Workspace]([WorkspaceId] [int] NOT NULL,[OwnerId] [int] NOT NULL,[WorkspaceName] [nvarchar](64)" & CI & " NOT NULL,[Type] [tinyint] NOT NULL,[Comment] [nvarchar](2048) NULL,[CreationDate] [datetime] NOT NULL,[Computer] [nvarchar](31)" & CI & " NULL,[PolicyOverrideComment] [nvarchar](2048) NULL,[LastAccessDate] [datetime] NOT NULL,[CheckInNoteId] [int] NULL,[DeletionId] [int] NOT NULL DEFAULT ((0)),CONSTRAINT [PK_tbl_Workspace] PRIMARY KEY CLUSTERED ([WorkspaceId]))", _
                    "CREATE TABLE [dbo].[tbl_PendingChange]([PendingChangeId] [int] NOT NULL,[WorkspaceId] [int] NOT NULL,[TargetServerItem] [nvarchar](260)" & CI & " NOT NULL,[ItemId] [int] NOT NULL,[VersionFrom] [int] NOT NULL,[PendingCommand] [int] NOT NULL,[CreationDate] [datetime] NOT NULL,[ItemType] [tinyint] NOT NULL,[Encoding] [int] NOT NULL,[LockStatus] [tinyint] NULL,[FileId] [int] NULL,[BranchFromId] [int] NULL,[BranchFromVersion] [int] NULL,[TempFileId] [int] NULL,[CommittedServerItem] [nvarchar](260)" & CI & " NULL,[Depth] [int] NOT NULL,[IsPushed] [bit] NOT NULL DEFAULT ((0)),CONSTRAINT [PK_tbl_PendingChange] PRIMARY KEY CLUSTERED ([PendingChangeId]))", _
                    "CREATE TABLE [dbo].[tbl_File]([FileId] [int] NOT NULL,[ItemId] [int] NOT NULL,[VersionFrom] [int] NULL,[HashValue] [binary](16) NOT NULL,[FileLength] [bigint] NOT NULL,[ContentType] [tinyint] NOT NULL,[CreationDate] [datetime] NOT NULL,[CompressedLength] [bigint] NOT NULL,[CompressionType] [tinyint] NOT NULL,PRIMARY KEY CLUSTERED ([FileId]))")
                If CInt(TfsSql.SqlValue(cn, "SELECT COUNT(*) FROM tbl_ChangeSet")) = 0 Then
                    Dim v As New VersionControlServer(tfs)
                    v.mCn = cn
                    v.NewChangeset(1, tfs.AuthenticatedUserName, "")
                    v.WriteVersion(v.NewItem(ItemType.Folder, 0, 0), 1, "$/", ItemType.Folder, 0, 0, ChangeType.Add Or ChangeType.Encoding)
                End If
            End Using
        End Sub

#Region "data tier"
        Friend Function Cn() As SqlConnection
            If mCn Is Nothing OrElse mCn.State <> ConnectionState.Open Then mCn = TfsSql.Open(Tfs, "TfsVersionControl")
            Return mCn
        End Function
        Friend Sub Close()
            If mCn IsNot Nothing Then mCn.Close()
            mCn = Nothing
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
        Friend Function Latest() As Integer
            Return Num("SELECT MAX(ChangeSetId) FROM tbl_ChangeSet")
        End Function
        Friend Function VerNum(ByVal vs As VersionSpec) As Integer
            If vs Is Nothing OrElse vs.Id = 0 Then Return Latest()
            Return vs.Id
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
            Dim o As Integer = IdentityOf(owner)
            Run("INSERT INTO tbl_ChangeSet (ChangeSetId, OwnerId, CreationDate, Comment, ExtendedComment, CheckInNoteId) VALUES (@p0, @p1, @p2, @p3, NULL, NULL)", cs, o, DateTime.Now, If(comment, ""))
            Run("INSERT INTO tbl_ChangeSetCommitter (ChangeSetId, CommitterId) VALUES (@p0, @p1)", cs, o)
        End Sub
        ''' <summary>Closes the item's newest version and writes the one of changeset cs.</summary>
        Friend Sub WriteVersion(ByVal id As Integer, ByVal cs As Integer, ByVal path As String, ByVal t As ItemType, ByVal del As Integer, ByVal fid As Integer, ByVal ct As Integer)
            Run("UPDATE tbl_Version SET VersionTo = @p1 WHERE ItemId = @p0 AND VersionTo = @p2; DELETE FROM tbl_Namespace WHERE ItemId = @p0", id, cs - 1, MaxV)
            Run("INSERT INTO tbl_Version (ItemId, VersionFrom, VersionTo, FullPath, ItemType, DeletionId, FileId, ChangeType) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7); " & _
                "INSERT INTO tbl_Namespace (FullPath, VersionFrom, ItemId, DeletionId, ItemType) VALUES (@p3, @p1, @p0, @p5, @p4)", _
                id, cs, MaxV, Enc(path), CInt(t), del, If(fid = 0, Nothing, CObj(fid)), ct)
        End Sub
        Friend Function StoreFile(ByVal id As Integer, ByVal cs As Integer, ByVal b() As Byte) As Integer
            Dim fid As Integer = NextId("tbl_File", "FileId")
            Dim h() As Byte = System.Security.Cryptography.MD5.Create().ComputeHash(b)
            Run("INSERT INTO tbl_File (FileId, ItemId, VersionFrom, HashValue, FileLength, ContentType, CreationDate, CompressedLength, CompressionType) VALUES (@p0, @p1, @p2, @p3, @p4, 0, @p5, @p4, 0)", _
                fid, id, cs, h, CLng(b.Length), DateTime.Now)
            Run("INSERT INTO tbl_Content (FileId, Content) VALUES (@p0, @p1)", fid, b)
            Return fid
        End Function
        Friend Function Content(ByVal fid As Integer) As Byte()
            If fid = 0 Then Return New Byte() {}
            Dim v As Object = TfsSql.SqlValue(Cn(), "SELECT Content FROM tbl_Content WHERE FileId = @p0", fid)
            If v Is Nothing OrElse IsDBNull(v) Then Return New Byte() {}
            Return DirectCast(v, Byte())
        End Function
        ''' <summary>The versions in effect at changeset v at the path (and below it unless recursion is None).</summary>
        Friend Function ItemsAt(ByVal v As Integer, ByVal path As String, ByVal rec As RecursionType, ByVal del As DeletedState) As List(Of VRow)
            Dim pth As String = Norm(path)
            Dim l As New List(Of VRow)
            For Each r As DataRow In Tab(VSel & "WHERE VersionFrom <= @p0 AND VersionTo >= @p0 AND FullPath LIKE @p1", v, Enc(pth) & If(rec = RecursionType.None, "", "%")).Rows
                Dim x As New VRow(r)
                If del = DeletedState.NonDeleted And x.DeletionId <> 0 Then Continue For
                If del = DeletedState.Deleted And x.DeletionId = 0 Then Continue For
                If rec = RecursionType.OneLevel AndAlso Not (Same(x.Path, pth) OrElse Same(Parent(x.Path), pth)) Then Continue For
                l.Add(x)
            Next
            l.Sort(Function(a, b) ByPath(a.Path, b.Path))
            Return l
        End Function
        Friend Function Current(ByVal id As Integer) As VRow
            Dim t As DataTable = Tab(VSel & "WHERE ItemId = @p0 AND VersionTo = @p1", id, MaxV)
            If t.Rows.Count = 0 Then Return Nothing
            Return New VRow(t.Rows(0))
        End Function
        Private Function ToItems(ByVal l As List(Of VRow)) As Item()
            Dim a As New List(Of Item)
            For Each x As VRow In l
                a.Add(New Item(x))
            Next
            Return a.ToArray()
        End Function
#End Region

        Public Function CreateWorkspace(ByVal name As String, ByVal owner As String) As Workspace
            If QueryWorkspaces(name, owner, Nothing).Length > 0 Then Throw New InvalidOperationException("The workspace " & name & ";" & owner & " already exists.")
            Dim id As Integer = NextId("tbl_Workspace", "WorkspaceId")
            Dim pc As String = Environment.MachineName
            If pc.Length > 31 Then pc = pc.Substring(0, 31)
            Run("INSERT INTO tbl_Workspace (WorkspaceId, OwnerId, WorkspaceName, Type, Comment, CreationDate, Computer, PolicyOverrideComment, LastAccessDate, CheckInNoteId, DeletionId) VALUES (@p0, @p1, @p2, 0, '', @p3, @p4, NULL, @p3, NULL, 0)", _
                id, IdentityOf(owner), name, DateTime.Now, pc)
            Return New Workspace(Me, id)
        End Function

        ''' <summary>Workspaces by name, owner and computer; Nothing or "" matches any.</summary>
        Public Function QueryWorkspaces(ByVal workspaceName As String, ByVal workspaceOwner As String, ByVal computer As String) As Workspace()
            Dim l As New List(Of Workspace)
            If computer IsNot Nothing AndAlso computer.Length > 31 Then computer = computer.Substring(0, 31)
            For Each r As DataRow In Tab("SELECT w.WorkspaceId, w.WorkspaceName, w.Computer, i.DisplayName FROM tbl_Workspace w INNER JOIN tbl_Identity i ON i.IdentityId = w.OwnerId").Rows
                If Not String.IsNullOrEmpty(workspaceName) AndAlso Not Same(workspaceName, r(1).ToString()) Then Continue For
                If Not String.IsNullOrEmpty(computer) AndAlso Not Same(computer, r(2).ToString()) Then Continue For
                If Not String.IsNullOrEmpty(workspaceOwner) AndAlso Not Same(workspaceOwner, r(3).ToString()) Then Continue For
                l.Add(New Workspace(Me, CInt(r(0))))
            Next
            Return l.ToArray()
        End Function

        ''' <summary>Changesets with changes under the path (newest first), each with its changes under the path.</summary>
        Public Function QueryHistory(ByVal path As String, ByVal version As VersionSpec, ByVal deletionId As Integer, ByVal recursion As RecursionType, ByVal user As String, ByVal versionFrom As VersionSpec, ByVal versionTo As VersionSpec, ByVal maxCount As Integer, ByVal includeChanges As Boolean, ByVal slotMode As Boolean) As IEnumerable
            Dim pth As String = Norm(path)
            Dim a As Integer = If(versionFrom Is Nothing, 1, VerNum(versionFrom))
            Dim b As Integer = Math.Min(VerNum(version), If(versionTo Is Nothing, Integer.MaxValue, VerNum(versionTo)))
            Dim ch As New SortedDictionary(Of Integer, List(Of Change))
            For Each r As DataRow In Tab(VSel & "WHERE ChangeType <> 0 AND VersionFrom >= @p0 AND VersionFrom <= @p1 AND FullPath LIKE @p2", a, b, Enc(pth) & If(recursion = RecursionType.None, "", "%")).Rows
                Dim x As New VRow(r)
                If Not ch.ContainsKey(x.VersionFrom) Then ch.Add(x.VersionFrom, New List(Of Change))
                ch(x.VersionFrom).Add(New Change(New Item(x), x.Change))
            Next
            Dim res As New List(Of Changeset)
            If ch.Count = 0 Then Return res
            Dim hd As DataTable = Tab("SELECT c.ChangeSetId, c.Comment, c.CreationDate, o.DisplayName AS OwnerName, m.DisplayName AS CommitterName FROM tbl_ChangeSet c " & _
                "LEFT JOIN tbl_Identity o ON o.IdentityId = c.OwnerId LEFT JOIN tbl_ChangeSetCommitter k ON k.ChangeSetId = c.ChangeSetId " & _
                "LEFT JOIN tbl_Identity m ON m.IdentityId = k.CommitterId WHERE c.ChangeSetId >= @p0 AND c.ChangeSetId <= @p1 ORDER BY c.ChangeSetId DESC", a, b)
            For Each r As DataRow In hd.Rows
                Dim id As Integer = CInt(r("ChangeSetId"))
                If Not ch.ContainsKey(id) Then Continue For
                If Not String.IsNullOrEmpty(user) AndAlso Not Same(user, r("OwnerName").ToString()) Then Continue For
                If res.Count >= maxCount Then Exit For
                ch(id).Sort(Function(x, y) ByPath(x.Item.ServerItem, y.Item.ServerItem))
                res.Add(New Changeset(id, r("Comment").ToString(), r("CommitterName").ToString(), If(includeChanges, ch(id).ToArray(), New Change() {})))
            Next
            Return res
        End Function

        Public Function GetItems(ByVal path As String, ByVal recursion As RecursionType) As ItemSet
            Return GetItems(path, VersionSpec.Latest, recursion, DeletedState.NonDeleted, ItemType.Any)
        End Function

        Public Function GetItems(ByVal path As String, ByVal version As VersionSpec, ByVal recursion As RecursionType, ByVal deletedState As DeletedState, ByVal itemType As ItemType) As ItemSet
            Dim l As List(Of VRow) = ItemsAt(VerNum(version), path, recursion, deletedState)
            l.RemoveAll(Function(x) itemType <> ItemType.Any And x.ItemType <> itemType)
            Return New ItemSet(ToItems(l))
        End Function

        Public Function GetItem(ByVal path As String, ByVal version As VersionSpec, ByVal deletionId As Integer) As Item
            For Each x As VRow In ItemsAt(VerNum(version), path, RecursionType.None, DeletedState.Any)
                If x.DeletionId = deletionId Then Return New Item(x)
            Next
            Throw New InvalidOperationException("The item " & path & " does not exist at the specified version.")
        End Function

        Public Function ServerItemExists(ByVal path As String, ByVal itemType As ItemType) As Boolean
            Return GetItems(path, VersionSpec.Latest, RecursionType.None, DeletedState.NonDeleted, itemType).Items.Length > 0
        End Function

        ''' <summary>Labels each item of the specs at its version (one tbl_LabelEntry per item); Merge adds to a label of the same name.</summary>
        Public Function CreateLabel(ByVal label As VersionControlLabel, ByVal items As LabelItemSpec(), ByVal options As LabelChildOption) As LabelResult()
            Dim found As New List(Of VRow)
            For Each s As LabelItemSpec In items
                If Not s.Spec.Item.StartsWith("$") Then Throw New InvalidOperationException("The item " & s.Spec.Item & " is not a server path.")
                Dim l As List(Of VRow) = ItemsAt(VerNum(s.Version), s.Spec.Item, s.Spec.Recursion, DeletedState.NonDeleted)
                If l.Count = 0 Then Throw New InvalidOperationException("The item " & s.Spec.Item & " could not be found at the specified version.")
                found.AddRange(l)
            Next
            ' The scope (default: the team project of the first item) keeps label names apart.
            Dim scope As String = If(String.IsNullOrEmpty(label.Scope), found(0).Path, Norm(label.Scope))
            If String.IsNullOrEmpty(label.Scope) AndAlso scope.IndexOf("/"c, 2) > 0 Then scope = scope.Substring(0, scope.IndexOf("/"c, 2))
            Dim sc As List(Of VRow) = ItemsAt(Latest(), scope, RecursionType.None, DeletedState.NonDeleted)
            Dim scopeId As Integer = If(sc.Count > 0, sc(0).ItemId, found(0).ItemId)
            Dim id As Integer = Num("SELECT LabelId FROM tbl_Label WHERE LabelName = @p0 AND ItemId = @p1", label.Name, scopeId)
            If id <> 0 And options = LabelChildOption.Fail Then Throw New InvalidOperationException("The label " & label.Name & " already exists.")
            Dim owner As Integer = IdentityOf(If(String.IsNullOrEmpty(label.Owner), AuthenticatedUser, label.Owner))
            If id = 0 Then
                id = NextId("tbl_Label", "LabelId")
                Run("INSERT INTO tbl_Label (LabelId, LabelName, ItemId, OwnerId, Comment, LastModified) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", _
                    id, label.Name, scopeId, owner, If(label.Comment, ""), DateTime.Now)
            Else
                If options = LabelChildOption.Replace Then Run("DELETE FROM tbl_LabelEntry WHERE LabelId = @p0", id)
                Run("UPDATE tbl_Label SET OwnerId = @p1, Comment = @p2, LastModified = @p3 WHERE LabelId = @p0", id, owner, If(label.Comment, ""), DateTime.Now)
            End If
            For Each x As VRow In found
                Run("DELETE FROM tbl_LabelEntry WHERE LabelId = @p0 AND ItemId = @p1; INSERT INTO tbl_LabelEntry (LabelId, ItemId, Recursive, VersionFrom) VALUES (@p0, @p1, @p2, @p3)", id, x.ItemId, False, x.VersionFrom)
            Next
            Return New LabelResult() {New LabelResult}
        End Function
    End Class

    Public Class Workspace
        Private mVcs As VersionControlServer
        Friend Id As Integer

        Friend Sub New(ByVal vcs As VersionControlServer, ByVal id As Integer)
            mVcs = vcs
            Me.Id = id
        End Sub

        Public ReadOnly Property VersionControlServer() As VersionControlServer
            Get
                Return mVcs
            End Get
        End Property

#Region "paths"
        ''' <summary>The mappings as {server, local}, the longest local path first.</summary>
        Private mMaps As List(Of String())
        Private Function Maps() As List(Of String())
            If mMaps IsNot Nothing Then Return mMaps
            Dim l As New List(Of String())
            For Each r As DataRow In mVcs.Tab("SELECT ServerItem, LocalItem FROM tbl_WorkingFolder WHERE WorkspaceId = @p0", Id).Rows
                l.Add(New String() {r(0).ToString(), r(1).ToString()})
            Next
            l.Sort(Function(a, b) b(1).Length.CompareTo(a(1).Length))
            mMaps = l
            Return l
        End Function
        Friend Function ToServer(ByVal local As String) As String
            local = NormLocal(local)
            For Each m As String() In Maps()
                If Under(local, m(1)) Then Return Norm(m(0) & local.Substring(m(1).Length))
            Next
            Return Nothing
        End Function
        Friend Function ToLocal(ByVal server As String) As String
            server = Norm(server)
            For Each m As String() In Maps()
                If Under(server, m(0)) Then Return NormLocal(m(1) & server.Substring(m(0).Length))
            Next
            Return Nothing
        End Function
        ''' <summary>A server path as it is, a local path through the mappings (Nothing when not mapped).</summary>
        Friend Function Resolve(ByVal path As String) As String
            If path Is Nothing Then Return Nothing
            If path.StartsWith("$") Then Return Norm(path)
            Return ToServer(path)
        End Function
#End Region

#Region "pending changes"
        Friend Function Pending() As List(Of PRow)
            Dim l As New List(Of PRow)
            For Each r As DataRow In mVcs.Tab("SELECT PendingChangeId, ItemId, VersionFrom, FileId, BranchFromId, BranchFromVersion, TargetServerItem, CommittedServerItem, PendingCommand, ItemType FROM tbl_PendingChange WHERE WorkspaceId = @p0 ORDER BY PendingChangeId", Id).Rows
                l.Add(New PRow(r))
            Next
            Return l
        End Function

        ''' <summary>The newest items at, below and above the paths (and below pended renames), with
        ''' this workspace's pending changes applied, by path.</summary>
        Private Function View(ByVal ParamArray paths() As String) As Dictionary(Of String, VItem)
            Dim pend As List(Of PRow) = Pending()
            Dim a As New List(Of Object)
            a.Add(MaxV)
            Dim sql As String = VSel & "WHERE VersionTo = @p0 AND DeletionId = 0 AND (FullPath = '-'"
            For Each pth As String In paths
                a.Add(Enc(pth) & "%")
                While pth <> "$/"
                    pth = Parent(pth)
                    a.Add(Enc(pth))
                End While
            Next
            For Each p As PRow In pend
                If Has(p.Cmd, ChangeType.Rename) AndAlso p.Committed IsNot Nothing Then a.Add(Enc(p.Committed) & "%")
            Next
            For i As Integer = 1 To a.Count - 1
                sql &= " OR FullPath LIKE @p" & i
            Next
            Dim d As New Dictionary(Of Integer, VItem)
            For Each r As DataRow In mVcs.Tab(sql & ")", a.ToArray()).Rows
                Dim x As New VRow(r)
                d(x.ItemId) = New VItem With {.ItemId = x.ItemId, .Path = x.Path, .ItemType = x.ItemType, .Ver = x}
            Next
            For Each p As PRow In pend
                If Has(p.Cmd, ChangeType.Add Or ChangeType.Branch Or ChangeType.Undelete) Then
                    d(p.ItemId) = New VItem With {.ItemId = p.ItemId, .Path = p.Target, .ItemType = p.ItemType, .Pend = p}
                ElseIf d.ContainsKey(p.ItemId) Then
                    Dim it As VItem = d(p.ItemId)
                    it.Pend = p
                    If Has(p.Cmd, ChangeType.Delete) Then
                        d.Remove(p.ItemId)
                    ElseIf Has(p.Cmd, ChangeType.Rename) Then
                        Dim old As String = it.Path
                        For Each y As VItem In d.Values
                            If Under(y.Path, old) Then y.Path = p.Target & y.Path.Substring(old.Length)
                        Next
                    End If
                End If
            Next
            Dim v As New Dictionary(Of String, VItem)(StringComparer.OrdinalIgnoreCase)
            For Each y As VItem In d.Values
                v(y.Path) = y
            Next
            Return v
        End Function
        Private Function Find(ByVal v As Dictionary(Of String, VItem), ByVal path As String) As VItem
            If v.ContainsKey(path) Then Return v(path)
            Return Nothing
        End Function

        Private Sub Pend(ByVal v As Dictionary(Of String, VItem), ByVal itemId As Integer, ByVal target As String, ByVal cmd As ChangeType, ByVal t As ItemType, ByVal ver As Integer, ByVal committed As String, Optional ByVal fid As Integer = 0, Optional ByVal bfId As Integer = 0, Optional ByVal bfVer As Integer = 0)
            Dim pid As Integer = mVcs.NextId("tbl_PendingChange", "PendingChangeId")
            mVcs.Run("INSERT INTO tbl_PendingChange (PendingChangeId, WorkspaceId, TargetServerItem, ItemId, VersionFrom, PendingCommand, CreationDate, ItemType, Encoding, LockStatus, FileId, BranchFromId, BranchFromVersion, TempFileId, CommittedServerItem, Depth, IsPushed) " & _
                "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, 0, NULL, @p8, @p9, @p10, NULL, @p11, @p12, 0)", _
                pid, Id, Enc(target), itemId, ver, CInt(cmd), DateTime.Now, CInt(t), If(fid = 0, Nothing, CObj(fid)), If(bfId = 0, Nothing, CObj(bfId)), If(bfId = 0, Nothing, CObj(bfVer)), _
                If(committed Is Nothing, Nothing, Enc(committed)), target.Split("/"c).Length - 1)
            If v IsNot Nothing AndAlso Find(v, target) Is Nothing Then v(target) = New VItem With {.ItemId = itemId, .Path = target, .ItemType = t}
        End Sub
        Private Sub SetPend(ByVal p As PRow, ByVal cmd As ChangeType, ByVal target As String)
            mVcs.Run("UPDATE tbl_PendingChange SET PendingCommand = @p1, TargetServerItem = @p2 WHERE PendingChangeId = @p0", p.Id, CInt(cmd), Enc(target))
        End Sub

        ''' <summary>Pends adds of the missing folders above the path.</summary>
        Private Function AddParents(ByVal v As Dictionary(Of String, VItem), ByVal path As String) As Integer
            Dim par As String = Parent(path)
            If par = "$/" OrElse Find(v, par) IsNot Nothing Then Return 0
            Dim n As Integer = AddParents(v, par)
            Pend(v, mVcs.NewItem(ItemType.Folder, 0, 0), par, ChangeType.Add Or ChangeType.Encoding, ItemType.Folder, 0, Nothing)
            Return n + 1
        End Function
        Private Function AddOne(ByVal v As Dictionary(Of String, VItem), ByVal local As String) As Integer
            Dim s As String = ToServer(local)
            If s Is Nothing OrElse Find(v, s) IsNot Nothing Then Return 0
            Dim t As ItemType = If(Directory.Exists(local), ItemType.Folder, ItemType.File)
            Dim n As Integer = AddParents(v, s)
            Pend(v, mVcs.NewItem(t, 0, 0), s, If(t = ItemType.File, ChangeType.Add Or ChangeType.Edit Or ChangeType.Encoding, ChangeType.Add Or ChangeType.Encoding), t, 0, Nothing)
            Return n + 1
        End Function

        Public Function PendAdd(ByVal path As String) As Integer
            Return PendAdd(path, False)
        End Function

        ''' <summary>Pends an add of a local file or folder (recursive: with everything under it on disk).</summary>
        Public Function PendAdd(ByVal path As String, ByVal recursive As Boolean) As Integer
            Dim local As String = NormLocal(path)
            If Not File.Exists(local) AndAlso Not Directory.Exists(local) OrElse ToServer(local) Is Nothing Then Return 0
            Dim v As Dictionary(Of String, VItem) = View(ToServer(local))
            Dim n As Integer = AddOne(v, local)
            If recursive AndAlso Directory.Exists(local) Then
                Dim all As New List(Of String)(Directory.GetFileSystemEntries(local, "*", SearchOption.AllDirectories))
                all.Sort(StringComparer.Ordinal)
                For Each e As String In all
                    n += AddOne(v, e)
                Next
            End If
            Return n
        End Function

        Public Function PendEdit(ByVal path As String) As Integer
            Return PendEdit(path, RecursionType.None)
        End Function

        ''' <summary>Pends edits of the files at (or below) the path; 0 when there is none.</summary>
        Public Function PendEdit(ByVal path As String, ByVal recursion As RecursionType) As Integer
            Dim s As String = Resolve(path)
            If s Is Nothing Then Return 0
            Dim n As Integer = 0
            For Each it As VItem In View(s).Values
                If it.ItemType <> ItemType.File Then Continue For
                If Not (Same(it.Path, s) OrElse (recursion <> RecursionType.None AndAlso Under(it.Path, s))) Then Continue For
                If it.Pend Is Nothing Then
                    Pend(Nothing, it.ItemId, it.Path, ChangeType.Edit, it.ItemType, it.Ver.VersionFrom, it.Path)
                ElseIf Not Has(it.Pend.Cmd, ChangeType.Edit) Then
                    SetPend(it.Pend, it.Pend.Cmd Or ChangeType.Edit, it.Pend.Target)
                End If
                n += 1
            Next
            Return n
        End Function

        Public Function PendDelete(ByVal path As String) As Integer
            Return PendDelete(path, RecursionType.Full)
        End Function

        ''' <summary>Pends deletes of the item and everything below it; pended adds there are undone.</summary>
        Public Function PendDelete(ByVal path As String, ByVal recursion As RecursionType) As Integer
            Dim s As String = Resolve(path)
            If s Is Nothing Then Return 0
            Dim v As Dictionary(Of String, VItem) = View(s)
            Dim it As VItem = Find(v, s)
            If it Is Nothing Then Return 0
            Dim n As Integer = 0
            For Each y As VItem In v.Values
                If Not Under(y.Path, it.Path) Then Continue For
                If y.Pend Is Nothing Then
                    Pend(Nothing, y.ItemId, y.Path, ChangeType.Delete, y.ItemType, y.Ver.VersionFrom, y.Path)
                ElseIf Has(y.Pend.Cmd, ChangeType.Add Or ChangeType.Branch Or ChangeType.Undelete) Then
                    mVcs.Run("DELETE FROM tbl_PendingChange WHERE PendingChangeId = @p0", y.Pend.Id)
                Else
                    SetPend(y.Pend, (y.Pend.Cmd And ChangeType.Rename) Or ChangeType.Delete, y.Pend.Target)
                End If
                n += 1
            Next
            Dim local As String = ToLocal(s)
            If local IsNot Nothing Then
                If File.Exists(local) Then
                    File.SetAttributes(local, FileAttributes.Normal)
                    File.Delete(local)
                ElseIf Directory.Exists(local) Then
                    Directory.Delete(local, True)
                End If
            End If
            Return n
        End Function

        ''' <summary>Pends an undelete of the deleted item at the path (deletionId 0: the newest deletion), with what was deleted along with it.</summary>
        Public Function PendUndelete(ByVal path As String, ByVal deletionId As Integer) As Integer
            Dim s As String = Resolve(path)
            If s Is Nothing Then Return 0
            Dim v As Dictionary(Of String, VItem) = View(s)
            If Find(v, s) IsNot Nothing Then Return 0
            Dim del As VRow = Nothing
            For Each x As VRow In mVcs.ItemsAt(MaxV, s, RecursionType.None, DeletedState.Deleted)
                If (deletionId = 0 OrElse x.DeletionId = deletionId) AndAlso (del Is Nothing OrElse x.DeletionId > del.DeletionId) Then del = x
            Next
            If del Is Nothing Then Return 0
            Dim pl As List(Of PRow) = Pending()
            If pl.Exists(Function(q) q.ItemId = del.ItemId) Then Return 0
            Dim n As Integer = AddParents(v, s)
            For Each x As VRow In mVcs.ItemsAt(MaxV, s, RecursionType.Full, DeletedState.Deleted)
                If x.DeletionId <> del.DeletionId OrElse pl.Exists(Function(q) q.ItemId = x.ItemId) Then Continue For
                Pend(v, x.ItemId, x.Path, ChangeType.Undelete, x.ItemType, x.VersionFrom, x.Path)
                n += 1
            Next
            Return n
        End Function

        ''' <summary>Pends a rename (move) of the item and moves its local file or folder.</summary>
        Public Function PendRename(ByVal oldPath As String, ByVal newPath As String) As Integer
            Dim os As String = Resolve(oldPath), ns As String = Resolve(newPath)
            If os Is Nothing OrElse ns Is Nothing OrElse ns = "$/" Then Return 0
            Dim v As Dictionary(Of String, VItem) = View(os, ns)
            Dim it As VItem = Find(v, os)
            If it Is Nothing OrElse Under(ns, it.Path) AndAlso Not Same(ns, it.Path) Then Return 0
            Dim other As VItem = Find(v, ns)
            If other IsNot Nothing AndAlso other IsNot it Then Return 0
            Dim n As Integer = AddParents(v, ns)
            Dim old As String = it.Path
            For Each q As PRow In Pending()
                If q.ItemId <> it.ItemId AndAlso Under(q.Target, old) Then SetPend(q, q.Cmd, ns & q.Target.Substring(old.Length))
            Next
            If it.Pend Is Nothing Then
                Pend(Nothing, it.ItemId, ns, ChangeType.Rename, it.ItemType, it.Ver.VersionFrom, old)
            ElseIf Has(it.Pend.Cmd, ChangeType.Add Or ChangeType.Branch Or ChangeType.Undelete) Then
                SetPend(it.Pend, it.Pend.Cmd, ns)
            Else
                SetPend(it.Pend, it.Pend.Cmd Or ChangeType.Rename, ns)
            End If
            Dim ol As String = ToLocal(old), nl As String = ToLocal(ns)
            If ol IsNot Nothing AndAlso nl IsNot Nothing AndAlso ol <> nl Then
                If File.Exists(ol) AndAlso Not File.Exists(nl) Then
                    Directory.CreateDirectory(System.IO.Path.GetDirectoryName(nl))
                    File.Move(ol, nl)
                ElseIf Directory.Exists(ol) AndAlso Not Directory.Exists(nl) Then
                    Directory.CreateDirectory(System.IO.Path.GetDirectoryName(nl))
                    Directory.Move(ol, nl)
                End If
            End If
            Return n + 1
        End Function

        ''' <summary>Pends a branch of the source (at the version, with everything below it) to the target.</summary>
        Public Function PendBranch(ByVal sourcePath As String, ByVal targetPath As String, ByVal version As VersionSpec, ByVal lockLevel As LockLevel, ByVal updateDisk As Boolean) As Integer
            Dim ss As String = Resolve(sourcePath), ts As String = Resolve(targetPath)
            If ss Is Nothing OrElse ts Is Nothing Then Return 0
            Dim src As List(Of VRow) = mVcs.ItemsAt(mVcs.VerNum(version), ss, RecursionType.Full, DeletedState.NonDeleted)
            Dim v As Dictionary(Of String, VItem) = View(ts)
            If src.Count = 0 OrElse Find(v, ts) IsNot Nothing OrElse Under(ts, src(0).Path) Then Return 0
            Dim n As Integer = AddParents(v, ts)
            For Each x As VRow In src
                Dim t As String = ts & x.Path.Substring(src(0).Path.Length)
                Pend(v, mVcs.NewItem(x.ItemType, x.ItemId, x.VersionFrom), t, ChangeType.Branch, x.ItemType, 0, Nothing, x.FileId, x.ItemId, x.VersionFrom)
                If updateDisk Then Download(x, ToLocal(t))
                n += 1
            Next
            Return n
        End Function

        ''' <summary>Undoes pending changes; a folder's add, branch, undelete or delete takes those below it along.</summary>
        Private Function UndoRows(ByVal sel As List(Of PRow)) As Integer
            Dim all As List(Of PRow) = Pending()
            Dim gone As New HashSet(Of Integer)
            For Each p As PRow In sel
                gone.Add(p.Id)
                If p.ItemType = ItemType.Folder AndAlso Has(p.Cmd, ChangeType.Add Or ChangeType.Branch Or ChangeType.Undelete Or ChangeType.Delete) Then
                    For Each q As PRow In all
                        If Under(q.Target, p.Target) Then gone.Add(q.Id)
                    Next
                ElseIf Has(p.Cmd, ChangeType.Rename) AndAlso p.Committed IsNot Nothing Then
                    For Each q As PRow In all
                        If q.Id <> p.Id AndAlso Not gone.Contains(q.Id) AndAlso Under(q.Target, p.Target) Then SetPend(q, q.Cmd, p.Committed & q.Target.Substring(p.Target.Length))
                    Next
                End If
            Next
            For Each i As Integer In gone
                mVcs.Run("DELETE FROM tbl_PendingChange WHERE PendingChangeId = @p0", i)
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
            Dim sel As New List(Of PRow)
            For Each p As PRow In Pending()
                For Each i As String In items
                    Dim s As String = Resolve(i)
                    If s IsNot Nothing AndAlso (Same(p.Target, s) OrElse (recursion <> RecursionType.None AndAlso Under(p.Target, s))) Then
                        sel.Add(p)
                        Exit For
                    End If
                Next
            Next
            If sel.Count = 0 Then Return 0
            Return UndoRows(sel)
        End Function

        Public Sub Undo(ByVal changes As PendingChange())
            If changes Is Nothing Then Return
            Dim sel As New List(Of PRow)
            For Each p As PRow In Pending()
                If Array.Exists(changes, Function(c) c.Id = p.Id) Then sel.Add(p)
            Next
            If sel.Count > 0 Then UndoRows(sel)
        End Sub

        Public Function GetPendingChanges() As PendingChange()
            Dim l As New List(Of PendingChange)
            For Each p As PRow In Pending()
                l.Add(New PendingChange(p.Id, p.Target, p.Cmd))
            Next
            Return l.ToArray()
        End Function

        ''' <summary>Checks the given pending changes in as a new changeset (owner and committer: the
        ''' author when given) and returns its number; a file's content is read from its local file.</summary>
        Public Function CheckIn(ByVal changes As PendingChange(), ByVal author As String, ByVal comment As String, ByVal checkinNote As Object, ByVal workItemChanges As Object, ByVal policyOverride As Object) As Integer
            If changes Is Nothing Then Return 0
            Dim rows As List(Of PRow) = Pending().FindAll(Function(p) Array.Exists(changes, Function(c) c.Id = p.Id))
            If rows.Count = 0 Then Return 0
            rows.Sort(Function(a, b) ByPath(a.Target, b.Target))
            Dim cs As Integer = mVcs.Latest() + 1
            mVcs.NewChangeset(cs, If(String.IsNullOrEmpty(author), mVcs.AuthenticatedUser, author), comment)
            Dim done As New HashSet(Of Integer)
            For Each p As PRow In rows
                done.Add(p.ItemId)
            Next
            For Each p As PRow In rows
                Dim prev As VRow = mVcs.Current(p.ItemId)
                Dim ct As ChangeType = p.Cmd
                Dim fid As Integer = If(prev Is Nothing, 0, prev.FileId)
                Dim del As Integer = 0
                Dim isFile As Boolean = p.ItemType = ItemType.File
                If Has(ct, ChangeType.Add) Then
                    ct = If(isFile, ChangeType.Add Or ChangeType.Edit Or ChangeType.Encoding, ChangeType.Add Or ChangeType.Encoding)
                    If isFile Then fid = mVcs.StoreFile(p.ItemId, cs, ReadLocal(p.Target))
                ElseIf Has(ct, ChangeType.Delete) Then
                    ct = ct And (ChangeType.Delete Or ChangeType.Rename)
                    del = cs
                Else
                    If Has(ct, ChangeType.Branch) Then fid = p.FileId
                    If isFile AndAlso Has(ct, ChangeType.Edit) AndAlso File.Exists(ToLocal(p.Target)) Then fid = mVcs.StoreFile(p.ItemId, cs, ReadLocal(p.Target))
                End If
                If prev IsNot Nothing AndAlso Has(ct, ChangeType.Rename) Then
                    For Each c As VRow In mVcs.ItemsAt(MaxV, prev.Path, RecursionType.Full, DeletedState.Any)
                        If done.Contains(c.ItemId) Then Continue For
                        mVcs.WriteVersion(c.ItemId, cs, p.Target & c.Path.Substring(prev.Path.Length), c.ItemType, c.DeletionId, c.FileId, 0)
                        done.Add(c.ItemId)
                    Next
                End If
                mVcs.WriteVersion(p.ItemId, cs, p.Target, p.ItemType, del, fid, ct)
                mVcs.Run("DELETE FROM tbl_PendingChange WHERE PendingChangeId = @p0", p.Id)
            Next
            Return cs
        End Function
        Private Function ReadLocal(ByVal server As String) As Byte()
            Dim l As String = ToLocal(server)
            If l IsNot Nothing AndAlso File.Exists(l) Then Return File.ReadAllBytes(l)
            Return New Byte() {}
        End Function
#End Region

#Region "mappings and get"
        Public Sub CreateMapping(ByVal workingFolder As WorkingFolder)
            mMaps = Nothing
            Dim s As String = Norm(workingFolder.ServerItem)
            mVcs.Run("DELETE FROM tbl_WorkingFolder WHERE WorkspaceId = @p0 AND ServerItem = @p1; INSERT INTO tbl_WorkingFolder (WorkspaceId, ServerItem, LocalItem) VALUES (@p0, @p1, @p2)", _
                Id, s, NormLocal(workingFolder.LocalItem))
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
                If File.Exists(local) Then File.SetAttributes(local, FileAttributes.Normal)
                File.WriteAllBytes(local, mVcs.Content(x.FileId))
            End If
        End Sub

        Public Sub [Get]()
            [Get](VersionSpec.Latest, GetOptions.None)
        End Sub

        ''' <summary>Brings the mapped folders to the version: writes what changed or is missing on disk,
        ''' removes what the workspace got before and is gone at that version.</summary>
        Public Sub [Get](ByVal version As VersionSpec, ByVal options As GetOptions)
            Dim v As Integer = mVcs.VerNum(version)
            Dim want As New Dictionary(Of Integer, KeyValuePair(Of VRow, String))
            For Each m As String() In Maps()
                For Each x As VRow In mVcs.ItemsAt(v, m(0), RecursionType.Full, DeletedState.NonDeleted)
                    want(x.ItemId) = New KeyValuePair(Of VRow, String)(x, ToLocal(x.Path))
                Next
            Next
            Dim had As New Dictionary(Of Integer, DataRow)
            Dim stale As New List(Of String)
            For Each r As DataRow In mVcs.Tab("SELECT ItemId, LocalItem, VersionLocal FROM tbl_LocalVersion WHERE WorkspaceId = @p0", Id).Rows
                Dim i As Integer = CInt(r(0))
                had(i) = r
                If Not want.ContainsKey(i) OrElse want(i).Value <> r(1).ToString() Then stale.Add(r(1).ToString())
            Next
            stale.Sort()
            stale.Reverse()
            For Each l As String In stale
                If File.Exists(l) Then
                    File.SetAttributes(l, FileAttributes.Normal)
                    File.Delete(l)
                ElseIf Directory.Exists(l) Then
                    Directory.Delete(l, True)
                End If
            Next
            Dim items As New List(Of KeyValuePair(Of VRow, String))(want.Values)
            items.Sort(Function(a, b) ByPath(a.Key.Path, b.Key.Path))
            For Each kv As KeyValuePair(Of VRow, String) In items
                Dim x As VRow = kv.Key
                Dim fresh As Boolean = had.ContainsKey(x.ItemId) AndAlso had(x.ItemId)(1).ToString() = kv.Value AndAlso CInt(had(x.ItemId)(2)) = x.VersionFrom
                If fresh AndAlso (options And GetOptions.GetAll) = 0 AndAlso (File.Exists(kv.Value) OrElse Directory.Exists(kv.Value)) Then Continue For
                Download(x, kv.Value)
                If Not fresh Then mVcs.Run("DELETE FROM tbl_LocalVersion WHERE WorkspaceId = @p0 AND ItemId = @p1; INSERT INTO tbl_LocalVersion (WorkspaceId, ItemId, LocalItem, VersionLocal) VALUES (@p0, @p1, @p2, @p3)", Id, x.ItemId, kv.Value, x.VersionFrom)
            Next
            For Each i As Integer In had.Keys
                If Not want.ContainsKey(i) Then mVcs.Run("DELETE FROM tbl_LocalVersion WHERE WorkspaceId = @p0 AND ItemId = @p1", Id, i)
            Next
        End Sub

        ''' <summary>Writes the given items (server or local paths) at the version to their local paths.</summary>
        Public Function [Get](ByVal items As String(), ByVal version As VersionSpec, ByVal recursion As RecursionType, ByVal options As GetOptions) As GetStatus
            Dim v As Integer = mVcs.VerNum(version)
            For Each i As String In items
                Dim s As String = Resolve(i)
                If s Is Nothing Then Continue For
                For Each x As VRow In mVcs.ItemsAt(v, s, recursion, DeletedState.NonDeleted)
                    Download(x, ToLocal(x.Path))
                Next
            Next
            Return New GetStatus
        End Function
#End Region

        Public Sub Delete()
            For Each t As String In New String() {"tbl_PendingChange", "tbl_WorkingFolder", "tbl_LocalVersion", "tbl_Workspace"}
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

    ''' <summary>An item at a version; ChangesetId is the changeset of that version.</summary>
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

    ''' <summary>A changeset number; 0 stands for the latest version.</summary>
    Public Class VersionSpec
        Friend Id As Integer
        Private Shared mLatest As New VersionSpec(0)
        Friend Sub New(ByVal id As Integer)
            Me.Id = id
        End Sub
        Public Shared ReadOnly Property Latest() As VersionSpec
            Get
                Return mLatest
            End Get
        End Property
        ''' <summary>"C12" (or "12") is changeset 12, "T" the latest version.</summary>
        Public Shared Function ParseSingleSpec(ByVal versionSpec As String, ByVal user As String) As VersionSpec
            Dim s As String = versionSpec.Trim().ToUpperInvariant()
            If s = "T" Then Return mLatest
            If s.StartsWith("C") Then s = s.Substring(1)
            Dim n As Integer
            If Not Integer.TryParse(s, n) OrElse n <= 0 Then Throw New ArgumentException("The version specification " & versionSpec & " is not valid.")
            Return New VersionSpec(n)
        End Function
    End Class

    Public Class PendingChange
        Friend Id As Integer
        Friend Type As ChangeType
        Public ReadOnly Property ServerItem As String
        Friend Sub New(ByVal id As Integer, ByVal serverItem As String, ByVal type As ChangeType)
            Me.Id = id
            Me.ServerItem = serverItem
            Me.Type = type
        End Sub
    End Class

    Public Class GetStatus
    End Class

    Public Class LabelItemSpec
        Friend Spec As ItemSpec
        Friend Version As VersionSpec
        Friend Exclude As Boolean
        Public Sub New(ByVal itemSpec As ItemSpec, ByVal version As VersionSpec, ByVal exclude As Boolean)
            Spec = itemSpec
            Me.Version = version
            Me.Exclude = exclude
        End Sub
    End Class

    Public Class VersionControlLabel
        Friend Name, Owner, Scope, Comment As String
        Public Sub New(ByVal sourceControl As VersionControlServer, ByVal name As String, ByVal owner As String, ByVal scope As String, ByVal comment As String)
            Me.Name = name
            Me.Owner = owner
            Me.Scope = scope
            Me.Comment = comment
        End Sub
    End Class

    Public Class LabelResult
    End Class
End Namespace
