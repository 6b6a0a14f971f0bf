' Copies a team project's work items from a Team Foundation Server into a migration SQL database,
' then fills user and work-item id lists from the copied rows. start opens one shared connection.
' Create_WorkitemDB then builds one table per work item type from that type's fields plus a NewWID
' column. Start_BackUp fills those tables with one row per revision, adds file and link rows, and
' finally collects user names and ids. The steps share the static connection CN, the work item
' store, the progress bar and the label, so they must run in this order after start.
Imports Microsoft.TeamFoundation.Client
Imports Microsoft.TeamFoundation.WorkItemTracking.Client
Imports System.Data.SqlClient
Imports Microsoft.TeamFoundation.Server
Imports Microsoft.TeamFoundation.VersionControl.Client
Imports System.Data.Sql
Imports MigrationTool.dbcreate

Public Class Wi_Backup

    ''' <summary>
    ''' Shared initializers run once, when the class is first used; start takes the project box,
    ''' server and connection text again each time it runs.
    ''' </summary>
    Public Shared Pbar1 As ProgressBar = Mymain.Pbar1
    Public Shared CBar As Label = Mymain.Cbar
    Public Shared Tfs As TeamFoundationServer = TfsUtil.m_TFS
    Public Shared mProject As String = Mymain.TFSProject.Text
    ''' <summary>
    ''' Set only in Create_WorkitemDB; Start_BackUp reads it, so it depends on that method having
    ''' run first.
    ''' </summary>
    Private Shared M_wiStore As WorkItemStore
    Public Shared SqlConStr As String = SQLconnect.SQLConStr.Text
    ''' <summary>
    ''' Opened in start and closed in its Finally; every helper below reads and writes through this
    ''' one connection.
    ''' </summary>
    Private Shared CN As SqlConnection = Nothing

    ''' <summary>
    ''' Shared scratch text for query strings; each method overwrites it before use.
    ''' </summary>
    Private Shared SQLstr As String
    Public Shared Sub start()
        Tfs = TfsUtil.m_TFS
        mProject = Mymain.TFSProject.Text
        SqlConStr = SQLconnect.SQLConStr.Text
        Try
            ' Appending MigrationDB as Initial Catalog makes the unqualified table names used
            ' later, such as the per-type tables, resolve in the migration database.
            CN = New SqlConnection(SqlConStr & ";Initial Catalog=" & MigrationDB & ";")
            CN.Open()
            Create_WorkitemDB()
            ' Create_WorkitemDB catches its own errors, so this still runs after a failed table
            ' build; an unset store then throws here and is reported by the Catch below.
            Start_BackUp()
        Catch ex As Exception
            Add_Errors1("Start " & ex.Message, ErrorColor)
        Finally
            If CN IsNot Nothing Then CN.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Collects each work item type's field names and .NET types into an in-memory ListView and
    ''' hands that list to Create_NewTB as the column set of a new table; the ListView is never
    ''' shown.
    ''' </summary>
    Private Shared Sub Create_WorkitemDB()
        Dim F_List As New ListView
        Try
            M_wiStore = DirectCast(Tfs.GetService(GetType(WorkItemStore)), WorkItemStore)
            Dim wiTypes As WorkItemTypeCollection = M_wiStore.Projects(mProject).WorkItemTypes
            Pbar1.Maximum = wiTypes.Count
            Pbar1.Minimum = 0
            Pbar1.Value = 0
            Pbar1.Visible = True
            For Each wiType As WorkItemType In wiTypes
                Pbar1.Value += 1
                ' Spaces become underscores so the type name can serve as a table name, for
                ' example "Test Case" becomes "Test_Case"; Start_BackUp and Update_UserMapping
                ' apply the same change so the names match.
                CBar.Text = wiType.Name.Replace(" ", "_")
                Application.DoEvents()
                ' An unsaved work item of this type is made only to read the type's field list.
                Dim wi As New WorkItem(wiType)
                ' Cleared for each type so every table gets only its own type's fields.
                F_List.Clear()
                For Each fld As Microsoft.TeamFoundation.WorkItemTracking.Client.Field In wi.Fields
                    Dim lvi As New ListViewItem(fld.Name)
                    lvi.SubItems.Add(fld.FieldDefinition.SystemType.ToString)
                    lvi.Tag = fld
                    F_List.Items.Add(lvi)
                Next
                ' Every type table gets this extra Int32 column beside the server's fields.
                Dim lvadd As New ListViewItem("NewWID")
                lvadd.SubItems.Add("System.Int32")
                F_List.Items.Add(lvadd)
                Create_NewTB(CN, MigrationDB, F_List, wiType.Name.Replace(" ", "_"))
            Next
            CN.Open()
            ' Runs once, after all type tables exist.
            WorkItemBasic_DBcreate(CN)
        Catch ex As Exception
            Console.Write("Create_WorkItemDB {0}", ex.Message)
        Finally
            CBar.Text = ""
            Pbar1.Visible = False
        End Try
    End Sub

    Private Shared Sub Start_BackUp()
        ' Read here for the user-mapping pass at the end of this method.
        Dim wiTypes As WorkItemTypeCollection = M_wiStore.Projects(mProject).WorkItemTypes

        Try
            ' Supplies the @project parameter of the work item query below, so the project name is
            ' never spliced into the query text.
            Dim QueryContext As New Hashtable
            QueryContext.Add("project", mProject)
            SQLstr = "select id from workitem where [System.TeamProject] = @project"
            Dim wis As WorkItemCollection = M_wiStore.Query(SQLstr, QueryContext)
            Pbar1.Maximum = wis.Count
            Pbar1.Minimum = 0
            Pbar1.Value = 0
            Pbar1.Visible = True
            For Each wiT As WorkItem In wis
                Pbar1.Value += 1
                CBar.Text = wiT.Id.ToString & " " & wiT.Title
                Application.DoEvents()
                ' Each revision becomes its own row, so an item with 5 revisions adds 5 rows to
                ' its type's table.
                For Each Rev As Revision In wiT.Revisions
                    Update_WorkItem(M_wiStore, Rev.WorkItem.Type.Name.Replace(" ", "_"), Rev.Fields)
                Next
                ' Links are copied inside Up_WI_Attachments after the file rows, for items with
                ' attached files, hyperlinks, external or related links.
                If wiT.AttachedFileCount > 0 Or wiT.HyperLinkCount > 0 Or wiT.ExternalLinkCount > 0 Or wiT.RelatedLinkCount > 0 Then
                    Up_WI_Attachments(wiT.Id)
                End If
            Next
            CBar.Text = ""
            Pbar1.Visible = False

            ' Second pass: one user-mapping scan per type table, run after all revision rows are
            ' written.
            Pbar1.Maximum = wiTypes.Count
            Pbar1.Minimum = 0
            Pbar1.Value = 0
            Pbar1.Visible = True
            For Each wiType As WorkItemType In wiTypes
                Pbar1.Value += 1
                CBar.Text = "User Mapping " & wiType.Name
                Application.DoEvents()
                Update_UserMapping(wiType.Name.Replace(" ", "_"))
            Next
        Catch ex As Exception
            Console.Write("Start_backup {0}", ex.Message)
        Finally
            CBar.Text = ""
            Pbar1.Visible = False
        End Try
    End Sub
    ''' <summary>
    ''' Loads the whole target table through the adapter to get its columns, adds one new row built
    ''' from a revision's fields and writes it back with Update.
    ''' </summary>
    Private Shared Sub Update_WorkItem(ByVal M_wis As WorkItemStore, ByVal M_Table As String, ByVal Flds As FieldCollection)
        Dim M_DA As SqlDataAdapter = Nothing
        Try
            Dim MySQLstr As String
            Dim MyDS As New DataSet
            Dim Fd As Field
            Dim dRow As DataRow

            ' select * pulls every row already copied into this table on each call, so each call
            ' costs more as the table grows.
            MySQLstr = ("select * from " & M_Table)
            M_DA = MyUsqlAdapter(MySQLstr, CN)
            M_DA.Fill(MyDS)
            ' Field names are used directly as column names; they match because Create_WorkitemDB
            ' built the columns from the same type's fields.
            dRow = MyDS.Tables(0).NewRow
            For Each Fd In Flds
                ' Fields that are empty keep DBNull; zero and False are stored. A field with no
                ' matching column throws, and that revision row is lost and reported.
                If Fd.Value IsNot Nothing AndAlso Fd.Value.ToString <> "" Then
                    dRow(Fd.Name) = Fd.Value
                End If
            Next
            MyDS.Tables(0).Rows.Add(dRow)
            M_DA.Update(MyDS)
        Catch ex As Exception
            Add_Errors1("Update_workItem " & ex.Message, ErrorColor)
        Finally
            M_DA = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Reads an item's file rows straight from the TfsWorkItemTracking database and converts them
    ''' into rows of the migration WorkItemFiles table. It then adds that item's related-link rows
    ''' to the same table and saves both kinds with one Update.
    ''' </summary>
    Private Shared Sub Up_WI_Attachments(ByVal mWid As Int32)
        Dim MyDS As New DataSet
        Dim MyNewDS As New DataSet
        Dim MydsA As New DataSet
        Dim DC As DataColumn
        Dim MyrowNew, dr As DataRow
        Dim M_DA As SqlDataAdapter
        Dim colName As String
        Dim rowa As DataRow
        Try
            ' Only rows of this item whose FLDID is 50, 51 or 58 are read; SqlConStr carries no
            ' catalog, so names are fully qualified.
            SQLstr = (" select * from TfsWorkItemTracking.dbo.WorkItemFiles where FLDID in (50,51,58) and id = " & mWid)
            MyNewDS = Get_DataSet(SQLstr, SqlConStr)

            ' Existing rows give the schema, and the new rows are added alongside them.
            SQLstr = "select * from " & MigrationDB & ".dbo.WorkItemFiles order by Addeddate"

            M_DA = MyUsqlAdapter(SQLstr, CN)
            M_DA.Fill(MyDS)
            For Each dr In MyNewDS.Tables(0).Rows
                MyrowNew = MyDS.Tables(0).NewRow
                ' Target columns are filled by name, so any source column sharing a target
                ' column's name is copied as is by Case Else.
                For Each DC In MyrowNew.Table.Columns
                    colName = DC.ToString.ToUpper
                    Select Case colName
                        Case "LTYPE"
                            MyrowNew(DC.ToString) = 0

                        ' Left empty here. IdentityName and rev may instead be set by the
                        ' FILECONTENT and ADDEDDATE branches, and this empty case does not
                        ' overwrite them.
                        Case "EXTID", "LOID", "HIID", "IDENTITYNAME", "NEWLOID", "NEWHIID", "NEWID", "REV"
                        Case "FILECONTENT"
                            ' Single quotes are doubled so the FilePath value stays inside the
                            ' string literal; it is matched against FileGuid.
                            SQLstr = ("select IdentityName,FileContent from TfsWorkItemTrackingAttachments.dbo.Attachments where FileGuid = '" & dr.Item("FilePath").ToString.Replace("'", "''") & "'")
                            MydsA = Get_DataSet(SQLstr, SqlConStr)
                            ' When no attachment matches, FileContent and IdentityName stay
                            ' DBNull.
                            If MydsA.Tables(0).Rows.Count > 0 Then
                                MyrowNew("FileContent") = MydsA.Tables(0).Rows(0).Item("FileContent")
                                MyrowNew("IdentityName") = MydsA.Tables(0).Rows(0).Item("IdentityName")
                            End If
                        Case Else
                            MyrowNew(DC.ToString) = dr(DC.ToString)
                            ' The revision is found by matching AddedDate text to Revised Date in
                            ' WorkItemsWere. Both values are compared as strings, so they must
                            ' format alike, and the last matching row wins.
                            If DC.ToString.ToUpper = "ADDEDDATE" Then
                                SQLstr = ("select [Revised Date],Rev from TfsWorkItemTracking.dbo.WorkItemsWere where  id = " & dr("id"))
                                MydsA = Get_DataSet(SQLstr, SqlConStr)
                                If MydsA.Tables(0).Rows.Count > 0 Then
                                    For Each rowa In MydsA.Tables(0).Rows
                                        If rowa.Item("Revised Date").ToString = dr.Item(DC.ToString).ToString Then
                                            MyrowNew("rev") = rowa.Item("Rev")
                                        End If
                                    Next
                                End If
                                ' An unset rev reads as "" from DBNull, meaning no past revision
                                ' matched, so the current revision's Changed Date in WorkItemsAre
                                ' is tried instead.
                                If MyrowNew("rev").ToString = "" Then
                                    SQLstr = ("select [Changed Date],Rev from TfsWorkItemTracking.dbo.WorkItemsAre where  id = " & dr("id"))
                                    MydsA = Get_DataSet(SQLstr, SqlConStr)
                                    If MydsA.Tables(0).Rows.Count > 0 Then
                                        For Each rowa In MydsA.Tables(0).Rows
                                            If rowa.Item("Changed Date").ToString = dr.Item(DC.ToString).ToString Then
                                                MyrowNew("rev") = rowa.Item("Rev")
                                            End If
                                        Next
                                    End If
                                End If

                            End If
                    End Select

                Next
                MyDS.Tables(0).Rows.Add(MyrowNew)
            Next
            ' Selects links where this item is the hi end with FromHi set, or the lo end with
            ' FromLO set.
            SQLstr = (" select * from TfsWorkItemTracking.dbo.LocalRelatedEdges where  (FromHi = 'True' and hiId = " & mWid & ") or (loId = " & mWid & " and FromLO= 'True')")
            MyNewDS = Get_DataSet(SQLstr, SqlConStr)
            For Each dr In MyNewDS.Tables(0).Rows
                ' Link rows go into the same table with LTYPE and FLDID set to 0 and ID set to
                ' this item; columns not listed stay DBNull.
                MyrowNew = MyDS.Tables(0).NewRow
                For Each DC In MyrowNew.Table.Columns
                    colName = UCase(DC.ToString)
                    Select Case colName
                        Case "LTYPE"
                            MyrowNew(DC.ToString) = 0
                        Case "FLDID"
                            MyrowNew(DC.ToString) = 0
                        Case "ID"
                            MyrowNew("ID") = mWid
                        Case "LOID", "HIID", "COMMENT", "REMOVEDATE", "ADDEDDATE"
                            MyrowNew(DC.ToString) = dr(DC.ToString)
                    End Select
                Next
                MyDS.Tables(0).Rows.Add(MyrowNew)
            Next
            M_DA.Update(MyDS)
        Catch ex As Exception
            Console.Write("Update_workItem {0}", ex.Message)
        Finally
            M_DA = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Scans one copied type table and adds each non-empty user value from the user columns to
    ''' UserMapping, and each item ID to Workitemmas, keeping one row per value.
    ''' </summary>
    Private Shared Sub Update_UserMapping(ByVal M_Table As String)
        Dim MyUserDS As New DataSet
        Dim MyNewDS As New DataSet
        Dim MyWiDS As New DataSet
        Dim DC As DataColumn
        Dim MyrowNew, dr As DataRow
        Dim M_DA As SqlDataAdapter
        Dim M_WDA As SqlDataAdapter
        Try
            SQLstr = "select * from " & M_Table

            MyNewDS = Get_DataSet(SQLstr, CN)
            ' An empty table ends the method here; the Finally below still runs.
            If MyNewDS.Tables(0).Rows.Count <= 0 Then Exit Sub

            SQLstr = "select * from " & MigrationDB & ".dbo.UserMapping"

            M_DA = MyUsqlAdapter(SQLstr, CN)
            M_DA.Fill(MyUserDS)

            SQLstr = "select * from " & MigrationDB & ".dbo.Workitemmas"

            M_WDA = MyUsqlAdapter(SQLstr, CN)
            M_WDA.Fill(MyWiDS)

            For Each dr In MyNewDS.Tables(0).Rows
                For Each DC In dr.Table.Columns
                    Select Case DC.ToString.ToUpper
                        ' Both spellings of the authorised/authorized column are accepted.
                        Case "CHANGED BY", "ACTIVATED BY", "ASSIGNED TO", "CLOSED BY", "AUTHORISED AS", "AUTHORIZED AS", "CREATED BY", "RESOLVED BY"
                            If dr(DC.ToString).ToString <> "" Then
                                MyrowNew = MyUserDS.Tables(0).NewRow
                                MyrowNew("UserFrom") = dr(DC.ToString)
                                Try
                                    MyUserDS.Tables(0).Rows.Add(MyrowNew)
                                    CBar.Text = "User Mapping <" & MyrowNew("UserFrom") & ">"
                                    Application.DoEvents()
                                Catch ex As Exception
                                    ' When the loaded table has a unique constraint, a repeated
                                    ' value throws with this text and is skipped silently. A user
                                    ' named in Changed By of 10 revisions thus yields one row; any
                                    ' other error is shown in a message box.
                                    If InStr(ex.Message, "is constrained to be unique") <= 0 Then
                                        MsgBox(ex.Message)
                                    End If
                                End Try
                            End If
                        ' Every revision row repeats its item's ID, so all rows after the first
                        ' for that item are dropped by the same duplicate check.
                        Case "ID"
                            MyrowNew = MyWiDS.Tables(0).NewRow
                            MyrowNew("ID") = dr(DC.ToString)
                            Try
                                MyWiDS.Tables(0).Rows.Add(MyrowNew)
                                CBar.Text = "WorkItemId <" & MyrowNew("id") & ">"
                                Application.DoEvents()
                            Catch ex As Exception
                                If InStr(ex.Message, "is constrained to be unique") <= 0 Then
                                    MsgBox(ex.Message)
                                End If
                            End Try
                    End Select
                Next
            Next
            ' Both lists are saved only after the whole table has been scanned.
            M_DA.Update(MyUserDS)
            M_WDA.Update(MyWiDS)
        Catch ex As Exception
            Console.Write("Update_workItem {0}", ex.Message)
        Finally
            M_DA = Nothing
            M_WDA = Nothing
        End Try
    End Sub
End Class
