' Builds the schema of a migration database on SQL Server. Create_DataBase has Create_NewDB make
' the database named by MigrationDB from the connection string typed in SQLconnect. It then opens
' one connection into that database and passes it to each table builder in turn, closing it at the
' end. The general tables come first. Which further tables follow depends on the selected tab of
' Mymain and on its check boxes. Each builder runs its CREATE TABLE statements in order through
' Qryexe. On an exception it writes the message to the console and returns False.
Imports Microsoft.TeamFoundation.Client
Imports Microsoft.TeamFoundation.VersionControl.Client
Imports Microsoft.TeamFoundation.WorkItemTracking.Client
Imports System
Imports System.Text
Imports System.Collections.Generic

Module dbcreate
    ''' <summary>
    ''' Read by Create_DataBase both when creating the database and as the Initial Catalog of the
    ''' connection, so both steps target the same name.
    ''' </summary>
    Public MigrationDB As String = ""
    Public DBpreFix As String = "Jalmedor_TeamProject_"
    Public UserNameMap As New Dictionary(Of String, String)
    Public UserIDMap As New Dictionary(Of String, String)
    Public Function Create_DataBase() As Boolean
        Dim CN As SqlClient.SqlConnection = Nothing
        ' Starts as False so that the early Exit Function below reports failure.
        Create_DataBase = False
        Try
            ' When Create_NewDB reports failure the function leaves before any connection is
            ' opened.
            If Not Create_NewDB(SQLconnect.SQLConStr.Text, MigrationDB) Then Exit Function  ' MigrationDB Name is Global: 
            ' Appending Initial Catalog makes every following CREATE TABLE run inside the new
            ' database rather than the login's default one.
            CN = New SqlClient.SqlConnection(SQLconnect.SQLConStr.Text + ";Initial Catalog=" + MigrationDB + ";")
            CN.Open()
            General_DBcreate(CN)
            ' The tab name picks the schema. "SVN" adds only versionfile and tbl_ChangeSet.
            ' "Backup" adds the full version-control set, preceded by the work item tables when
            ' the workitems box is checked. Any other tab gets only the general tables.
            Select Case Mymain.TabControl1.SelectedTab.Name
                Case "SVN"
                    VersionBasic_DBcreate(CN)
                Case "Backup"
                    If Mymain.workitems.Checked = True Then WorkItemBasic_DBcreate(CN)
                    VersionALL_DBcreate(CN)
            End Select
            ' The builders' Boolean results are not examined, so True here means the database was
            ' created, the connection opened and no exception reached this Try.
            Create_DataBase = True
        Catch ex As Exception
            Console.Write(ex.Message)
            Create_DataBase = False
        Finally
            ' Runs on success and failure alike, so the connection is closed even when a builder
            ' throws.
            If CN IsNot Nothing Then CN.Close()
            CN = Nothing
        End Try
    End Function
    Public Function General_DBcreate(ByVal CN As SqlClient.SqlConnection) As Boolean
        Dim Str As String = ""
        Try
            ' UserFrom is the key, so each source user can be mapped at most once; the target id,
            ' target name and OwnerID may stay null.
            Str = "CREATE TABLE [dbo].[UserMapping]([UserFrom] [nvarchar](256) NOT NULL,[UserToId] [nvarchar](256),[UserToName] [nvarchar](256),[OwnerID] [int] , CONSTRAINT [PK_Usermas] PRIMARY KEY  (UserFrom) )"
            Qryexe(Str, CN)
            ' Keyed by ServerItem, one row per server path; Pushed and Revision are NOT NULL, so
            ' every insert must supply them.
            Str = "CREATE TABLE [dbo].[TempFile]([ServerItem] [nvarchar](1024) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL,[MyServerItem] [nvarchar](1024) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL,[Pushed] [int] NOT NULL ,[FileType] [int],[Revision] [int] NOT NULL, CONSTRAINT [PK_TempFile] PRIMARY KEY  (ServerItem) )"
            Qryexe(Str, CN)
            Return True
        Catch ex As Exception
            Console.Write(ex.Message)
            Return False
        End Try
    End Function
    Public Function WorkItemBasic_DBcreate(ByVal CN As SqlClient.SqlConnection) As Boolean
        Dim Str As String = ""
        ' If any Qryexe call raises an exception, the remaining statement is skipped and False is
        ' returned.
        Try
            ' WorkItemFiles has no primary key, so identical attachment rows are accepted.
            ' OriginalName and Comment default to empty strings when an insert omits them.
            Str = "CREATE TABLE [dbo].[WorkItemFiles]([RemovedDate] [datetime],[AddedDate] [datetime] ,[FldID] [int] ,[ID] [int] ,[FilePath] [nvarchar](255) COLLATE SQL_Latin1_General_CP1_CI_AS ,[OriginalName] [nvarchar](255) COLLATE SQL_Latin1_General_CP1_CI_AS NULL DEFAULT (''),[Comment] [nvarchar](255) COLLATE SQL_Latin1_General_CP1_CI_AS NULL DEFAULT (''),[CreationDate] [datetime] ,[LastWriteDate] [datetime] ,[Length] [int] ,[FileContent] [image],[IdentityName] [nvarchar](255) ,[LoID] [int],[HiID] [int],[newLoID] [int],[newHiID] [int],[newID] [int],[LType] [int],[Rev] [int])"
            Qryexe(Str, CN)
            ' One row per old work item Id, paired with the NewId it receives.
            Str = "CREATE TABLE [dbo].[Workitemmas]([Id] [int] ,[NewId] [int] , CONSTRAINT Workitemmas_ID PRIMARY KEY  (Id) )"
            Qryexe(Str, CN)
            Return True
        Catch ex As Exception
            Console.Write(ex.Message)
            Return False
        End Try
    End Function
    Public Function VersionBasic_DBcreate(ByVal CN As SqlClient.SqlConnection) As Boolean
        Dim Str As String = ""
        Try
            ' A checked Svnold picks a layout carrying Field1 (required) and Field2 instead of
            ' SvnRevision and SvnbranchRevision. Both layouts share the key (ChangeSetId,
            ' CSNumber), so a changeset holds several rows told apart by CSNumber, e.g. (12,1) and
            ' (12,2).
            If Mymain.Svnold.Checked Then
                Str = "CREATE TABLE [dbo].[versionfile]([Type] [varchar] (128) ,[ChangeSetId] [int] NOT NULL,[CSNumber] [int] ,[ServerItem] [nvarchar](1024) COLLATE SQL_Latin1_General_CP1_CI_AS ,[BranchFromPath] [nvarchar](1024) COLLATE SQL_Latin1_General_CP1_CI_AS ,[BranchedFromVersion] [int] ,[FileContent] [image] ,[FileType] [int] ,[ItemID] [INT] ,[NewItemId] [int],[Pushed] [int],[Field1] [varchar] (1024) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL,[Field2] [nvarchar](1024) COLLATE SQL_Latin1_General_CP1_CI_AS,CONSTRAINT [PK_Versionfile] PRIMARY KEY CLUSTERED (ChangeSetId,csnumber))"
            Else
                Str = "CREATE TABLE [dbo].[versionfile]([Type] [varchar] (128) ,[ChangeSetId] [int] NOT NULL,[CSNumber] [int] ,[ServerItem] [nvarchar](1024) COLLATE SQL_Latin1_General_CP1_CI_AS ,[BranchFromPath] [nvarchar](1024) COLLATE SQL_Latin1_General_CP1_CI_AS ,[BranchedFromVersion] [int] ,[SvnRevision] [int] ,[SvnbranchRevision] [int] ,[FileContent] [image] ,[FileType] [int] ,[ItemID] [INT] ,[NewItemId] [int],[Pushed] [int] ,CONSTRAINT [PK_Versionfile]  PRIMARY KEY CLUSTERED (ChangeSetId,csnumber))"
            End If
            Qryexe(Str, CN)

            ' One row per ChangeSetId, carrying both the source revision and the new changeset id
            ' so later steps can map one to the other.
            Str = "CREATE TABLE [dbo].[tbl_ChangeSet]([ChangeSetId] [int] NOT NULL,[OwnerId] [int] ,[CreationDate] [datetime] ,[Comment] [nvarchar](2048) COLLATE SQL_Latin1_General_CP1_CI_AS NULL,[ExtendedComment] [ntext] COLLATE SQL_Latin1_General_CP1_CI_AS NULL,[CheckInNoteId] [int] NULL,[SvnRevision] [int] ,[CommitterId] [int] ,[ChangeSetNewId] [int],[Committer] [nvarchar] (256) ,CONSTRAINT [PK_tbl_ChangeSet] PRIMARY KEY CLUSTERED (ChangeSetId))"
            Qryexe(Str, CN)
            Return True
        Catch ex As Exception
            Console.Write(ex.Message)
            Return False
        End Try
    End Function
    Public Function VersionALL_DBcreate(ByVal CN As SqlClient.SqlConnection) As Boolean
        Dim Str As String = ""
        Try
            ' Called first so the Backup path also gets versionfile and tbl_ChangeSet. Its result
            ' is ignored, and the versionfile layout still follows the Svnold box.
            VersionBasic_DBcreate(CN)
            Str = "CREATE TABLE [dbo].[ItemIdmas]([ItemID] [INT] NOT NULL,[ServerItem] [nvarchar](1024) COLLATE SQL_Latin1_General_CP1_CI_AS ,[ItemNewID] [INT], CONSTRAINT [PK_ItemIdmas] PRIMARY KEY  (ItemID) )"
            Qryexe(Str, CN)
            ' tbl_PolicyFailure has no key, so one changeset may record many failures.
            ' tbl_PolicyOverride below allows only one override per ChangeSetId.
            Str = "CREATE TABLE [dbo].[tbl_PolicyFailure]([ChangeSetId] [int] NOT NULL,[PolicyName] [nvarchar](256) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL,[Message] [nvarchar](2048) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL)"
            Qryexe(Str, CN)
            Str = "CREATE TABLE [dbo].[tbl_PolicyOverride]([ChangeSetId] [int] NOT NULL,[Comment] [nvarchar](2048) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL,CONSTRAINT [PK_tbl_PolicyOverride] PRIMARY KEY CLUSTERED  ([ChangeSetId]))"
            Qryexe(Str, CN)
            ' The key spans five columns, so the same source and target pair can be recorded again
            ' for each distinct version range or last merged version.
            Str = "CREATE TABLE [dbo].[tbl_MergeHistory]([SourceItemId] [int] NOT NULL,[SourceVersionFrom] [int] NOT NULL,[SourceVersionTo] [int] NOT NULL,[TargetItemId] [int] NOT NULL,[VersionLastMerged] [int] NOT NULL,[IgnoreMerge] [bit] NOT NULL,CONSTRAINT [PK_tbl_MergeHistory] PRIMARY KEY CLUSTERED ([SourceItemId],[SourceVersionFrom],[SourceVersionTo],[TargetItemId],[VersionLastMerged]))"
            Qryexe(Str, CN)
            Str = "CREATE TABLE [dbo].[tbl_Label]([LabelId] [int]  NOT NULL,[LabelName] [nvarchar](64) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL,[ItemId] [int] NOT NULL,[OwnerId] [int] NOT NULL,[Comment] [nvarchar](2048) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL,[LastModified] [datetime] NOT NULL,CONSTRAINT [PK_tbl_Label] PRIMARY KEY CLUSTERED ([LabelId]))"
            Qryexe(Str, CN)
            ' Recursive is part of the key, so an item can appear in one label twice, once
            ' recursive and once not.
            Str = "CREATE TABLE [dbo].[tbl_LabelEntry]([LabelId] [int] NOT NULL,[ItemId] [int] NOT NULL,[Recursive] [bit] NOT NULL,[VersionFrom] [int] NOT NULL,CONSTRAINT [PK_tbl_LabelEntry] PRIMARY KEY CLUSTERED ([LabelId] ,[ItemId] ,[Recursive]))"
            Qryexe(Str, CN)
            Str = "CREATE TABLE [dbo].[tbl_ReleaseNote]([ReleaseNoteId] [int]  NOT NULL,[DateCreated] [datetime] NOT NULL,CONSTRAINT [PK_tbl_ReleaseNote] PRIMARY KEY CLUSTERED ([ReleaseNoteId]))"
            Qryexe(Str, CN)
            Str = "CREATE TABLE [dbo].[tbl_ReleaseNoteDefinition]([AssociatedItem] [nvarchar](260) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL,[FieldName] [nvarchar](64) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL,[Required] [bit] NOT NULL,[DisplayOrder] [int] NULL,CONSTRAINT [PK_tbl_ReleaseNoteDefinition] PRIMARY KEY CLUSTERED ([AssociatedItem] ,[FieldName]))"
            Qryexe(Str, CN)
            Str = "CREATE TABLE [dbo].[tbl_ReleaseNoteDetails]([ReleaseNoteId] [int] NOT NULL,[FieldName] [nvarchar](64) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL,[BaseValue] [nvarchar](2048) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL,[ExtendedValue] [ntext] COLLATE SQL_Latin1_General_CP1_CI_AS NULL,CONSTRAINT [PK_tbl_ReleaseNoteDetails] PRIMARY KEY CLUSTERED ([ReleaseNoteId] ,[FieldName]))"
            Qryexe(Str, CN)
            ' DeletionId defaults to 0 when an insert leaves it out; Type is a tinyint, limiting
            ' values to 0 through 255.
            Str = "CREATE TABLE [dbo].[tbl_Workspace]([WorkspaceId] [int] NOT NULL,[OwnerId] [int] NOT NULL,[WorkspaceName] [nvarchar](64) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL,[Type] [tinyint] NOT NULL,[Comment] [nvarchar](2048) COLLATE SQL_Latin1_General_CP1_CI_AS NULL,[CreationDate] [datetime] NOT NULL,[Computer] [nvarchar](31) COLLATE SQL_Latin1_General_CP1_CI_AS NULL,[PolicyOverrideComment] [nvarchar](2048) COLLATE SQL_Latin1_General_CP1_CI_AS NULL,[LastAccessDate] [datetime] NOT NULL,[CheckInNoteId] [int] NULL,[DeletionId] [int] NOT NULL DEFAULT ((0)),CONSTRAINT [PK_tbl_Workspace] PRIMARY KEY CLUSTERED ([WorkspaceId]))"
            Qryexe(Str, CN)
            ' Keyed on WorkspaceId and TargetServerItem, so a workspace holds one pending change
            ' per target path. IsPushed defaults to 0 until the row is marked.
            Str = "CREATE TABLE [dbo].[tbl_PendingChange]([PendingChangeId] [int] NOT NULL,[WorkspaceId] [int] NOT NULL ,[TargetServerItem] [nvarchar](260) COLLATE SQL_Latin1_General_CP1_CI_AS NOT NULL,[ItemId] [int] NOT NULL,[VersionFrom] [int] NOT NULL,[PendingCommand] [int] NOT NULL,[CreationDate] [datetime] NOT NULL,[ItemType] [tinyint] NOT NULL,[Encoding] [int] NOT NULL,[LockStatus] [tinyint] NULL,[FileId] [int] NULL,[BranchFromId] [int] NULL,[BranchFromVersion] [int] NULL,[TempFileId] [int] NULL,[CommittedServerItem] [nvarchar](260) COLLATE SQL_Latin1_General_CP1_CI_AS NULL,[Depth] [int] NOT NULL,[IsPushed] [bit] NOT NULL DEFAULT ((0)),CONSTRAINT [PK_tbl_PendingChange] PRIMARY KEY CLUSTERED ([WorkspaceId] ,[TargetServerItem]))"
            Qryexe(Str, CN)
            ' The primary key constraint is unnamed, so SQL Server generates its name. HashValue
            ' is fixed at 16 bytes, and FileLength and CompressedLength are bigint so sizes beyond
            ' the int range fit.
            Str = "CREATE TABLE [dbo].[tbl_File]([FileId] [int]  NOT NULL,[ItemId] [int] NOT NULL,[VersionFrom] [int] NULL,[HashValue] [binary](16) NOT NULL,[FileLength] [bigint] NOT NULL,[ContentType] [tinyint] NOT NULL,[CreationDate] [datetime] NOT NULL,[CompressedLength] [bigint] NOT NULL,[CompressionType] [tinyint] NOT NULL,PRIMARY KEY CLUSTERED ([FileId]))"
            Qryexe(Str, CN)
            Return True
        Catch ex As Exception
            ' Any exception from these statements ends the run here, so tables listed after the
            ' failing one are not created.
            Console.Write(ex.Message)
            Return False
        End Try
    End Function
End Module
