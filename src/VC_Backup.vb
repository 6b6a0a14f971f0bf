' Copies one team project's version control history from the TFS database into a migration
' database. Start maps a temporary workspace to a temp folder, reads every changeset under the
' project, bulk copies their tbl_ChangeSet rows, then gets each changeset in ascending id order
' and builds versionfile rows from its changes using the files just downloaded. A dictionary keyed
' by item id carries each item's latest server path from one changeset to the next, so renames can
' record where an item came from. Insert_DirectData then fills itemidmas and copies related
' tables; it must run while Start's shared connection is still open. Start's Finally block closes
' the connection and removes the workspace and the temp folder.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports Microsoft.TeamFoundation.Client
Imports Microsoft.TeamFoundation.VersionControl.Client
Imports Microsoft.TeamFoundation.WorkItemTracking.Client
Imports System.Data
Imports System.Data.SqlClient

Public Class VC_Backup
    ''' <summary>
    ''' Shared by both methods; each query step overwrites it before it is used, so it only ever
    ''' holds the latest query text.
    ''' </summary>
    Shared Sqlstr As String
    ''' <summary>
    ''' Shared initializers run once, on first use of the class; Start takes the form's project,
    ''' server and connection again each time it runs.
    ''' </summary>
    Public Shared Pbar1 As ProgressBar = Mymain.Pbar1
    Public Shared CBar As Label = Mymain.Cbar
    Public Shared Tfs As TeamFoundationServer = TfsUtil.m_TFS
    Public Shared mProject As String = Mymain.TFSProject.Text
    Public Shared SqlConStr As String = SQLconnect.SQLConStr.Text
    ''' <summary>
    ''' Opened in Start and closed in its Finally. Insert_DirectData uses it in between, so it can
    ''' only be called from inside Start after Open.
    ''' </summary>
    Shared CN As SqlConnection = Nothing
    Public Structure RenameMap
        Public LocalPath As String
        Public ServerPath As String
    End Structure

    ''' <summary>
    ''' Pairs an item id with the server path last recorded for it. Start keeps one per item id in
    ''' versionMappings.
    ''' </summary>
    Public Structure VersionMap
        Public sourceId As Integer
        Public serverItem As String
    End Structure
    Public Shared Sub Start()

        Dim vcs As VersionControlServer
        Tfs = TfsUtil.m_TFS
        mProject = Mymain.TFSProject.Text
        SqlConStr = SQLconnect.SQLConStr.Text
        vcs = DirectCast(Tfs.GetService(GetType(VersionControlServer)), VersionControlServer)

        ' The keys come back in ascending changeset id order. The loop below relies on this so
        ' that versionMappings holds earlier paths before later changesets read them.
        Dim sortedCSets As New SortedList(Of Integer, Changeset)()

        ' Keyed by item id. It is filled during the loop and starts empty, so the first change
        ' seen for an item never finds a previous path.
        Dim versionMappings As New Dictionary(Of Integer, VersionMap)()
        Dim workspace As Workspace = Nothing
        Dim localFolder As String = ""
        Dim branchDataset As DataSet = Nothing
        Dim CSdataset As DataSet
        Dim dataAdapter As SqlDataAdapter = Nothing

        Cursor.Current = Cursors.WaitCursor
        Try
            CBar.Text = "Start of Phase I"
            Application.DoEvents()

            ' The catalog override points the connection at the migration database.
            ' TfsVersionControl tables are reached through three-part names on the same server.
            CN = New SqlConnection(SqlConStr & ";Initial Catalog=" & dbcreate.MigrationDB & ";")
            CN.Open()
            ' The name depends only on the project and the short date, so a second run on the same
            ' day produces the same workspace name.
            Dim wsName As String = mProject & DateTime.Now.ToShortDateString.Replace("/", "_")
            ' Create a temp folder for the files.
            localFolder = Path.Combine(Path.GetTempPath(), mProject)
            workspace = vcs.CreateWorkspace(wsName, vcs.AuthenticatedUser)

            ' Create a WorkingFolder to map Source Control in TFS to the new temp folder.
            Dim wf As New WorkingFolder("$/" & mProject, localFolder)
            ' The mapping covers the whole project path, so each Get below fills localFolder with
            ' the project's files.
            workspace.CreateMapping(wf)
            CBar.Text = "Start of Phase II"
            Application.DoEvents()
            'run history to get Changeset Batch
            Debug.WriteLine("$$$$$$")
            Dim idList As String = ""
            ' includeChanges is True, which fills each changeset's Changes array for the loop
            ' below. The max count of Int32.MaxValue returns the full history.
            For Each changeset As Changeset In vcs.QueryHistory("$/" & mProject & "/", VersionSpec.Latest, 0, _
                 RecursionType.Full, "", Nothing, Nothing, [Int32].MaxValue, _
                 True, False)
                'Changes Informations
                sortedCSets.Add(changeset.ChangesetId, changeset)
                ' Builds a comma list with a trailing comma, for example "12,15,".
                idList = idList & changeset.ChangesetId & ","
            Next
            ' With no history, Start leaves before any database write, and Finally still cleans
            ' up.
            If idList = "" Then Exit Sub
            ' Drops the trailing comma and wraps the list: "12,15," becomes "(12,15)".
            idList = "(" & Mid(idList, 1, Len(idList) - 1) & ")"
            Sqlstr = "select * from TfsVersionControl.dbo.tbl_ChangeSet where changesetid in " & idList
            ' Copies the matching TFS changeset rows into the migration tbl_ChangeSet. The
            ' committer update below and Insert_DirectData's later selects read from this table.
            DBModule.Bulk_copy(SqlConStr, SqlConStr, Sqlstr, dbcreate.MigrationDB & ".dbo.tbl_ChangeSet", True, False)
            CSdataset = New DataSet()
            ' The select only reads versionfile's schema for NewRow. Its rows are cleared just
            ' before the new ones are written, so a rerun replaces them and a failed run keeps them.
            Sqlstr = "select * from " & dbcreate.MigrationDB & ".dbo.versionfile"
            dataAdapter = MyUsqlAdapter(Sqlstr, CN)
            dataAdapter.FillSchema(CSdataset, SchemaType.Mapped)

            ' Loop through the changeset list (changesets are sorted oldest to newest).
            Pbar1.Maximum = sortedCSets.Keys.Count
            ' Value goes up once per changeset, so it ends exactly at Maximum.
            Pbar1.Minimum = 0
            Pbar1.Visible = True
            Pbar1.Value = 0

            For Each cs As Integer In sortedCSets.Keys
                Pbar1.Value = Pbar1.Value + 1
                CBar.Text = "C" & cs & " <" & sortedCSets(cs).Comment & " >"
                Application.DoEvents()

                ' "C15" parses to changeset 15. Getting with Overwrite brings the local folder to
                ' that changeset's state, so the files read below match it.
                Dim csVer As VersionSpec = VersionSpec.ParseSingleSpec("C" & cs.ToString(), vcs.AuthenticatedUser)
                workspace.[Get](csVer, GetOptions.Overwrite)

                Dim changeset As Changeset = sortedCSets(cs)
                'Changes Informations
                Sqlstr = "update " & dbcreate.MigrationDB & ".dbo.tbl_ChangeSet" & " set committer = '" & changeset.Committer.Replace("'", "''") & "' where changesetid = " & cs
                Qryexe(Sqlstr, CN)
                ' Numbers the rows within one changeset from 1. A split Edit, Rename uses two
                ' numbers, and skipped children use none.
                Dim csnumber As Integer = 0
                ' Reset for each changeset, so a Delete in one changeset never hides changes in
                ' the next.
                Dim lastProcessTYP As String = ""
                Dim lastProcessSRVITM As String = ""
                For Each ch As Change In changeset.Changes
                    Dim bNeedAdd As Boolean = False
                    Dim wfServer As WorkingFolder = workspace.GetWorkingFolderForServerItem(ch.Item.ServerItem)
                    ' Changes whose path lies under the last stored Delete path are skipped, so one
                    ' Delete row stands for a deleted folder's children. Skipped rows do not reset
                    ' the last path, so a run of children all match it.
                    If lastProcessTYP = "Delete" And InStr(1, wfServer.ServerItem.ToString, lastProcessSRVITM & "/") = 1 Then
                        Continue For
                    End If
                    csnumber = csnumber + 1
                    Dim CR As DataRow = CSdataset.Tables(0).NewRow
                    CR("Type") = ch.ChangeType.ToString
                    CR("Changesetid") = cs
                    CR("ServerItem") = wfServer.ServerItem.ToString
                    Convert_FileToBinary(CR, wfServer.LocalItem.ToString)
                    CR("csnumber") = csnumber
                    CR("Itemid") = ch.Item.ItemId
                    CR("filetype") = ch.Item.ItemType

                    ' ChangeType.ToString gives exactly "Delete" only when Delete is the sole
                    ' flag, so only such changes start a skip run. For a split change this records
                    ' "Edit, Rename".
                    lastProcessTYP = CR("Type")
                    lastProcessSRVITM = CR("ServerItem")
                ' A combined "Edit, Rename" becomes two rows: an Edit at the item's previous path,
                ' then the rename at the new path. Mid from 7 cuts "Edit, Rename" to "Rename". An
                ' item moved in from outside the project has no previous path here and stays one row.
                If InStr(ch.ChangeType.ToString(), "Edit, Rename", CompareMethod.Text) > 0 And versionMappings.ContainsKey(CR("itemid")) Then
                    CR("Type") = "Edit"
                    CR("serveritem") = versionMappings(CR("itemid")).serverItem
                    CSdataset.Tables(0).Rows.Add(CR)
                    CR = CSdataset.Tables(0).NewRow
                    CR("Type") = Mid(ch.ChangeType.ToString(), 7)
                    CR("Changesetid") = cs
                    CR("ServerItem") = wfServer.ServerItem.ToString
                    Convert_FileToBinary(CR, wfServer.LocalItem.ToString)
                    ' The second row gets the next number; for example, the Edit row is 3 and the
                    ' Rename row is 4.
                    csnumber = csnumber + 1
                    CR("csnumber") = csnumber
                    CR("Itemid") = ch.Item.ItemId
                    CR("filetype") = ch.Item.ItemType
                End If

                    ' versionMappings still holds the path from before this change, because it is
                    ' updated only after the row is added. Without one, BranchFromPath stays empty.
                    If (InStr(CR("Type"), "Rename", CompareMethod.Text) > 0) And versionMappings.ContainsKey(CR("itemid")) Then
                        CR("BranchFromPath") = versionMappings(CR("itemid")).serverItem
                    End If
                    ' For branches, the branch source's item id and version are looked up in the
                    ' TFS tbl_VersionedItem table.
                    If InStr(CR("Type"), "Branch", CompareMethod.Text) > 0 Then
                        Dim pst As Integer = 0
                        Sqlstr = "select BranchedFromItemId,BranchedFromVersion from TfsVersionControl.dbo.tbl_VersionedItem where itemid = " & ch.Item.ItemId
                        branchDataset = Get_DataSet(Sqlstr, SqlConStr)
                        If branchDataset.Tables(0).Rows.Count > 0 Then
                            pst = branchDataset.Tables(0).Rows(0)("BranchedFromItemId").ToString()
                            CR("BranchedFromVersion") = branchDataset.Tables(0).Rows(0)("BranchedFromVersion")
                        End If
                        ' Finds the source item's full path at the version it was branched from.
                        Sqlstr = "select fullpath from TfsVersionControl.dbo.tbl_Version where itemid = " & pst & " and VersionFrom = " & CR("BranchedFromVersion")
                        branchDataset = Get_DataSet(Sqlstr, SqlConStr)
                        If branchDataset.Tables(0).Rows.Count > 0 Then
                            ' Stored paths use backslashes and are converted, so "$\P\Main\"
                            ' becomes "$/P/Main/".
                            CR("BranchFromPath") = branchDataset.Tables(0).Rows(0)("Fullpath").ToString.Replace("\", "/")
                        Else

                        End If
                    End If

                    CSdataset.Tables(0).Rows.Add(CR)

                    ' Records the item's path as it is after this change, so a rename in a later
                    ' changeset finds it. Skipped Delete children don't update their entries.
                    Dim ver As New VersionMap()
                    ver.sourceId = CR("itemid")
                    ver.serverItem = ch.Item.ServerItem.ToString()
                    If versionMappings.ContainsKey(CR("itemid")) = False Then
                        versionMappings.Add(CR("itemid"), ver)
                    Else
                        versionMappings.Item(CR("itemid")) = ver
                    End If

                Next
            Next
            Sqlstr = "delete from " & dbcreate.MigrationDB & ".dbo.versionfile"
            Qryexe(Sqlstr, CN)
            ' Sends every row added during the loop as inserts in one call, after the old rows
            ' were deleted just above.
            dataAdapter.Update(CSdataset)
            Pbar1.Visible = False

            ' Called before Finally closes the connection. It reads the versionfile rows written
            ' just above and the copied tbl_ChangeSet rows.
            Insert_DirectData()

        Catch ex As Exception
            ' Errors are shown in the main window. Start returns normally and Finally still
            ' cleans up.
            Add_Errors1("Version Start " & ex.Message, ErrorColor)
        Finally
            dataAdapter = Nothing
            If CN IsNot Nothing Then CN.Close()
            Cursor.Current = Cursors.WaitCursor
            CBar.Text = "Please Wait..."
            Application.DoEvents()
            ' Only set once CreateWorkspace has succeeded. Delete removes the workspace from the
            ' server, so a rerun can reuse the name.
            If Not workspace Is Nothing Then
                workspace.Delete()
            End If
            ' localFolder is set only after the connection opens, so a failure at Open leaves no
            ' folder to remove.
            If Not localFolder = "" Then
                RecursiveDirectoryDelete(localFolder)
            End If
            Cursor.Current = Cursors.Default

        End Try

    End Sub

    ''' <summary>
    ''' Each copy below filters by a migration table filled by an earlier step. Reordering the steps
    ''' would copy fewer rows or none.
    ''' </summary>
    Private Shared Sub Insert_DirectData()
        Dim destinDataset As DataSet = New DataSet()
        Dim SrcDataset As DataSet = New DataSet()
        Dim dataAdapter As SqlDataAdapter = Nothing
        Dim dr As DataRow
        Dim inr As DataRow
        Try
            Sqlstr = "delete from " & dbcreate.MigrationDB & ".dbo.itemidmas"
            ' Clears the table first, so the Fill below returns no rows and only supplies the
            ' columns for NewRow.
            Qryexe(Sqlstr, CN)
            Sqlstr = "select * from " & dbcreate.MigrationDB & ".dbo.itemidmas"
            dataAdapter = MyUsqlAdapter(Sqlstr, CN)
            dataAdapter.Fill(destinDataset)
            ' One itemidmas row per distinct item id in versionfile. Update inserts all of them
            ' before the label and merge copies read the table.
            Sqlstr = "select distinct itemid from " & dbcreate.MigrationDB & ".dbo.versionfile"
            SrcDataset = Get_DataSet(Sqlstr, CN)
            For Each inr In SrcDataset.Tables(0).Rows
                dr = destinDataset.Tables(0).NewRow
                dr("itemid") = inr("itemid")
                destinDataset.Tables(0).Rows.Add(dr)
            Next
            dataAdapter.Update(destinDataset)

            destinDataset = New DataSet()
            dataAdapter = Nothing

            ' Matches pending changes whose target lies under the project's root path. Quotes in
            ' the project name are doubled.
            Sqlstr = "select * from TfsVersionControl.dbo.tbl_PendingChange where TargetServerItem like '$\" & mProject.Replace("'", "''") & "\%'"
            DBModule.Bulk_copy(SqlConStr, SqlConStr, Sqlstr, dbcreate.MigrationDB & ".dbo.tbl_PendingChange", True, False)

            ' Copies only workspaces that own a pending change copied in the previous step.
            Sqlstr = "select * from TfsVersionControl.dbo.tbl_Workspace where workspaceid in (select workspaceid from " & dbcreate.MigrationDB & ".dbo.tbl_PendingChange)"
            DBModule.Bulk_copy(SqlConStr, SqlConStr, Sqlstr, dbcreate.MigrationDB & ".dbo.tbl_Workspace", True, False)

            ' Limited to files of pending changes in copied workspaces whose type column is 1.
            Sqlstr = "select * from TfsVersionControl.dbo.tbl_File where FileId in (select FileId from " & dbcreate.MigrationDB & ".dbo.tbl_PendingChange where workspaceid in (select workspaceid from " & dbcreate.MigrationDB & ".dbo.tbl_Workspace where type = 1))"
            DBModule.Bulk_copy(SqlConStr, SqlConStr, Sqlstr, dbcreate.MigrationDB & ".dbo.tbl_File", True, False)

            ' Matches only a definition whose associated item is exactly the project root path.
            Sqlstr = "select * from TfsVersionControl.dbo.tbl_ReleaseNoteDefinition where AssociatedItem = '$\" & mProject.Replace("'", "''") & "\'"
            DBModule.Bulk_copy(SqlConStr, SqlConStr, Sqlstr, dbcreate.MigrationDB & ".dbo.tbl_ReleaseNoteDefinition", True, False)

            ' Takes the release notes referenced by copied changesets that have a check-in note
            ' id.
            Sqlstr = "select * from TfsVersionControl.dbo.tbl_ReleaseNote where ReleaseNoteId in (select CheckInNoteId from " & dbcreate.MigrationDB & ".dbo.tbl_ChangeSet WHERE (ISNULL(CheckInNoteId, ' ') <> ' ')) "
            DBModule.Bulk_copy(SqlConStr, SqlConStr, Sqlstr, dbcreate.MigrationDB & ".dbo.tbl_ReleaseNote", True, False)

            ' Depends on the tbl_ReleaseNote copy just above.
            Sqlstr = "select * from TfsVersionControl.dbo.tbl_ReleaseNoteDetails where ReleaseNoteId in (select ReleaseNoteId from " & dbcreate.MigrationDB & ".dbo.tbl_ReleaseNote )"
            DBModule.Bulk_copy(SqlConStr, SqlConStr, Sqlstr, dbcreate.MigrationDB & ".dbo.tbl_ReleaseNoteDetails", True, False)

            ' Label entries for the project's items, which is why itemidmas is filled first.
            Sqlstr = "select * from TfsVersionControl.dbo.tbl_LabelEntry where itemid in (select itemid from " & dbcreate.MigrationDB & ".dbo.itemidmas)"
            DBModule.Bulk_copy(SqlConStr, SqlConStr, Sqlstr, dbcreate.MigrationDB & ".dbo.tbl_LabelEntry", True, False)

            ' Copies only labels referenced by the entries copied above.
            Sqlstr = "select * from TfsVersionControl.dbo.tbl_Label where labelid in (select labelid from " & dbcreate.MigrationDB & ".dbo.tbl_LabelEntry)"
            DBModule.Bulk_copy(SqlConStr, SqlConStr, Sqlstr, dbcreate.MigrationDB & ".dbo.tbl_Label", True, False)

            ' Policy overrides and failures are limited to the changesets copied in Start.
            Sqlstr = "select * from TfsVersionControl.dbo.tbl_PolicyOverride where changesetid in (select changesetid from " & dbcreate.MigrationDB & ".dbo.tbl_ChangeSet)"
            DBModule.Bulk_copy(SqlConStr, SqlConStr, Sqlstr, dbcreate.MigrationDB & ".dbo.tbl_PolicyOverride", True, False)

            Sqlstr = "select * from TfsVersionControl.dbo.tbl_PolicyFailure where changesetid in (select changesetid from " & dbcreate.MigrationDB & ".dbo.tbl_ChangeSet)"
            DBModule.Bulk_copy(SqlConStr, SqlConStr, Sqlstr, dbcreate.MigrationDB & ".dbo.tbl_PolicyFailure", True, False)

            ' Copies merge history only where the source item is one of the project's items.
            Sqlstr = "select * from TfsVersionControl.dbo.tbl_MergeHistory where sourceitemid in (select itemid from " & dbcreate.MigrationDB & ".dbo.itemidmas)"
            DBModule.Bulk_copy(SqlConStr, SqlConStr, Sqlstr, dbcreate.MigrationDB & ".dbo.tbl_MergeHistory", True, False)

        Catch ex As Exception
            ' A failure stops the remaining copies, and tables already copied are kept. It is
            ' shown in the main window.
            Add_Errors1("Inser Data " & ex.Message, ErrorColor)
        Finally
            dataAdapter = Nothing
        End Try
    End Sub
End Class
