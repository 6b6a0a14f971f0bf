' Recreates work items in a team project from rows in a SQL migration database, one table per work
' item type, replaying each stored revision as a separate save. Start walks the types and their
' rows in id and revision order, starting a new work item at each revision 1 and copying column
' values into fields. For each revision, Links_Attachments adds links and attachments, and
' Save_WItem saves the item, optionally with the system clock set to the revision's changed date.
' Start then writes each new id back to the database, and Related_WorkItemLink later reads those
' ids to add related links. Every helper shares the connection CN that Start opens, along with
' SQLstr, the store and the progress controls.
Imports Microsoft.TeamFoundation.Client
Imports Microsoft.TeamFoundation.VersionControl.Client
Imports Microsoft.TeamFoundation.WorkItemTracking.Client
Imports System.Data.SqlClient
Imports Microsoft.TeamFoundation.WorkItemTracking.Common
Imports System.Runtime.InteropServices
Public Class Wi_Restore

    ''' <summary>
    ''' Shared initializers run once, on first use of the class; Start takes the form values and
    ''' connection text again each time it runs.
    ''' </summary>
    Public Shared Pbar1 As System.Windows.Forms.ProgressBar = Mymain.Pbar1
    Public Shared CBar As System.Windows.Forms.Label = Mymain.Cbar
    Public Shared Tfs As TeamFoundationServer = TfsUtil.m_TFS
    Public Shared mProject As String = Mymain.TFSProject.Text
    Public Shared SqlConStr As String = SQLconnect.SQLConStr.Text
    ''' <summary>
    ''' Overwritten by every query step, so it only ever holds the most recent statement.
    ''' </summary>
    Private Shared SQLstr As String
    ''' <summary>
    ''' Opened in Start and used by every helper query, so the helpers only work while Start's Try
    ''' block keeps it open.
    ''' </summary>
    Private Shared CN As SqlConnection
    Private Shared M_wiStore As WorkItemStore
    ''' <summary>
    ''' Holds the clock value read before a save, so Save_WItem can put the clock back afterwards.
    ''' </summary>
    Private Shared currentSysTime As New SYSTEMTIME
    Private Shared revSysTime As New SYSTEMTIME
    ''' <summary>
    ''' Field order and 16-bit widths follow the kernel32 SYSTEMTIME layout that GetSystemTime and
    ''' SetSystemTime fill or read by reference.
    ''' </summary>
    Public Structure SYSTEMTIME
        Public wYear As Int16
        Public wMonth As Int16
        Public wDayOfWeek As Int16
        Public wDay As Int16
        Public wHour As Int16
        Public wMinute As Int16
        Public wSecond As Int16
        Public wMilliseconds As Int16
    End Structure


    Public Structure LinkTypes
        Public External As Integer
        Public Hyper As Integer
        Public Attachment As Integer
        Public Related As Integer
    End Structure

    'Retrieves the Coordinated Universal Time (UTC) 
    'according to the system 
    Public Declare Sub GetSystemTime Lib "kernel32" _
       (ByRef lpSystemTime As SYSTEMTIME)

    'Sets the Coordinated Universal Time (UTC)
    'according to the system 
    Public Declare Sub SetSystemTime Lib "kernel32" _
       (ByRef lpSystemTime As SYSTEMTIME)

    ''' <summary>
    ''' Copies every work item type's stored revisions into the project, then links the items,
    ''' reporting progress through Pbar1 and CBar.
    ''' </summary>
    Public Shared Sub Start()
        Dim ds As DataSet
        Dim dc As DataColumn

        Dim Revdate As Date
        Dim mappedName As String = Nothing
        Dim NotFirstRow As Boolean = False
        ' Re-read on every run, because the shared initializers only captured their values once.
        Tfs = TfsUtil.m_TFS
        mProject = Mymain.TFSProject.Text
        SqlConStr = SQLconnect.SQLConStr.Text
        Try
            M_wiStore = Tfs.GetService(GetType(WorkItemStore))
            Dim wItypes As WorkItemTypeCollection = M_wiStore.Projects(mProject).WorkItemTypes
            ds = New DataSet
            CN = New SqlConnection(SqlConStr & ";Initial Catalog=" & MigrationDB & ";")
            CN.Open()
            ' The bar advances one step per work item type, not per row.
            Pbar1.Maximum = wItypes.Count
            Pbar1.Minimum = 0
            Pbar1.Value = 0
            Pbar1.Visible = True

            For Each wiType As WorkItemType In wItypes
                Pbar1.Value += 1
                CBar.Text = wiType.Name
                Application.DoEvents()

                ' Table names are type names with spaces turned into underscores, e.g. "Product
                ' Backlog Item" becomes Product_Backlog_Item; ordering by id then rev keeps each
                ' item's revisions together with revision 1 first.
                SQLstr = "select * from " & wiType.Name.Replace(" ", "_") & " order by id,rev"
                ds = Get_DataSet(SQLstr, CN)
                NotFirstRow = False
                ' The first row uses this item; later rows reuse it, so each save adds a revision
                ' to the same work item.
                Dim WorkItem1 As New WorkItem(wiType)

                For Each rowItem As DataRow In ds.Tables(0).Rows
                    ' A new item starts only at a later revision 1. For rows (7,1),(7,2),(9,1),
                    ' item 7 gets two saves and row (9,1) starts a fresh item.
                    If rowItem.Item("Rev") = 1 And NotFirstRow = True Then
                        WorkItem1 = New WorkItem(wiType)
                    End If
                    NotFirstRow = True
                    WorkItem1.Open()
                    For Each dc In rowItem.Table.Columns

                        ' NEWWID holds the target id, not a field value, so it is never looked up
                        ' as a field.
                        If dc.ToString.ToUpper <> "NEWWID" Then

                            ' Every other column name must match a field of the type; otherwise
                            ' the lookup throws and the outer Catch ends the whole run.
                            Dim wif As Field = WorkItem1.Fields(dc.ToString)
                            CBar.Text = wiType.Name & "<" & dc.ToString & ">"
                            Application.DoEvents()
                            Select Case wif.ReferenceName
                                ' These system and structural fields, together with Rev, are
                                ' deliberately left unset by the empty cases.
                                Case CoreFieldReferenceNames.History, CoreFieldReferenceNames.WorkItemType, CoreFieldReferenceNames.TeamProject
                                'Dont touch in history migration
                                Case CoreFieldReferenceNames.Id, CoreFieldReferenceNames.IterationId, CoreFieldReferenceNames.IterationPath

                                Case CoreFieldReferenceNames.AreaId, CoreFieldReferenceNames.AreaPath, CoreFieldReferenceNames.CreatedBy

                                Case CoreFieldReferenceNames.Rev
                                Case CoreFieldReferenceNames.ChangedDate
                                    ' ChangedDate is not written to the item; it only drives the
                                    ' clock setting in Save_WItem.
                                    Revdate = rowItem(wif.Name)

                                Case CoreFieldReferenceNames.AssignedTo, CoreFieldReferenceNames.ChangedBy, "Microsoft.VSTS.Common.ActivatedBy", _
                                     "Microsoft.VSTS.Common.ClosedBy", "Microsoft.VSTS.Common.ResolvedBy"
                                    ' Identity fields go through UserNameMap; a null value or an
                                    ' unmapped name sets Nothing and clears the field.
                                    Dim userFound As Boolean = False
                                    mappedName = Nothing
                                    If IsDBNull(rowItem(wif.Name)) = False Then
                                        userFound = UserNameMap.ContainsKey(rowItem(wif.Name))
                                        If userFound = True Then
                                            mappedName = UserNameMap.Item(rowItem(wif.Name))
                                        End If
                                    End If
                                    WorkItem1.Fields(wif.Name).Value = mappedName

                                Case Else
                                    ' These fields are skipped: link counts, work figures and
                                    ' server-maintained values.
                                    Select Case wif.Name
                                        Case "ExternalLinkCount"
                                        Case "HyperLinkCount"
                                        Case "AttachedFileCount"
                                        Case "Remaining Work", "Baseline Work"
                                        Case "Completed Work", "Estimate"
                                        Case "RelatedLinkCount"
                                        Case "Node Name", "Revised Date"
                                        Case "Authorized As"
                                        Case Else

                                            ' Empty or null cells are not copied, so a reused item
                                            ' keeps the value from its previous revision.
                                            If rowItem(wif.Name).ToString <> "" Then
                                                WorkItem1.Fields(wif.Name).Value = rowItem(wif.Name)
                                            End If
                                    End Select
                            End Select
                        End If
                    Next
                    ' If any field is invalid, this revision is neither linked nor saved, but the
                    ' item carries its values on to the next row.
                    If WiTValid(WorkItem1) Then
                        CBar.Text = wiType.Name & "< Creating Workitem " & rowItem("id") & " >"
                        Application.DoEvents()
                        ' Links and attachments are added before the save, so they belong to this
                        ' same revision.
                        Links_Attachments(WorkItem1, rowItem)
                        Save_WItem(Revdate, WorkItem1)
                        ' An item whose save failed has no id yet, and no newId is recorded for it.
                        If rowItem("Rev") = 1 And WorkItem1.Id <> 0 Then
                            CBar.Text = wiType.Name & "< SuccesFully Created Workitem " & rowItem("id") & " To " & WorkItem1.Id & " >"
                            ' The new id is recorded against the old id in both tables;
                            ' Related_WorkItemLink depends on these values.
                            SQLstr = "Update workitemmas set newId = " & WorkItem1.Id & " where Id = " & rowItem("id")
                            Qryexe(SQLstr, CN)
                            SQLstr = "Update workitemfiles set newId = " & WorkItem1.Id & " where Id = " & rowItem("id")
                            Qryexe(SQLstr, CN)
                        Else
                            CBar.Text = wiType.Name & "< History &" & rowItem("Rev") & " Workitem " & rowItem("id") & " To " & WorkItem1.Id & " >"
                        End If
                        Application.DoEvents()
                    End If
                Next

            Next
            ' Runs only after all types are done, so both ends of every link already have a new
            ' id.
            Related_WorkItemLink()
            CBar.Text = ""
        Catch ex As Exception
            ' Any unhandled error stops all remaining types; Finally still hides the bar and
            ' closes the connection.
            MsgBox(ex.Message)
        Finally
            Pbar1.Visible = False
            If CN IsNot Nothing Then
                CN.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Checks every field and shows one message per invalid field; returns False if at least one
    ''' was found.
    ''' </summary>
    Private Shared Function WiTValid(ByVal WorkItem As WorkItem) As Boolean
        Dim al As New ArrayList()
        For Each fld As Field In WorkItem.Fields
            If Not fld.IsValid Then
                al.Add(fld)
                MsgBox("Invalid Field " & fld.Name & " " & fld.Status.ToString & vbCr & "Current Value: " & fld.Value)
            End If
        Next
        If al.Count > 0 Then
            Return False
        End If
        Return True
    End Function

   

    ''' <summary>
    ''' When Originaldate is checked, sets the system clock to the revision date, saves, and then
    ''' restores the clock. The date parts are copied without conversion, and SetSystemTime treats
    ''' them as UTC.
    ''' </summary>
    Private Shared Sub Save_WItem(ByVal RevDateTime As Date, ByVal wi As WorkItem)
        Dim systimeDone As Boolean
        Try
            revSysTime.wDay = RevDateTime.Day
            revSysTime.wHour = RevDateTime.Hour
            revSysTime.wMilliseconds = RevDateTime.Millisecond
            revSysTime.wMinute = RevDateTime.Minute
            revSysTime.wMonth = RevDateTime.Month
            revSysTime.wSecond = RevDateTime.Second
            revSysTime.wYear = RevDateTime.Year
            If Mymain.Originaldate.Checked = True Then
                GetSystemTime(currentSysTime)
                ' The flag is set before the clock changes, so Finally restores the clock even if
                ' Save throws.
                systimeDone = True
                SetSystemTime(revSysTime)
            End If
            ' Each save waits one second, so the run grows by one second for every revision saved.
            System.Threading.Thread.Sleep(1000)
            wi.Save()
            If Mymain.Originaldate.Checked = True Then
                SetSystemTime(currentSysTime)
                Application.DoEvents()
            End If
            ' Cleared after the normal restore so Finally does not set the clock a second time.
            systimeDone = False
        Catch ex As Exception
            ' A failed save is only reported, so a new item keeps Id 0 and Start records no new id
            ' for it.
            MsgBox(ex.Message)
        Finally
            If systimeDone = True Then
                SetSystemTime(currentSysTime)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Rows in workitemfiles with FldId 0 are related links, processed in added-date order. Here
    ''' newid is the source item's new id and loid is the old id of the linked item.
    ''' </summary>
    Private Shared Sub Related_WorkItemLink()

        Dim myDataSet As New DataSet
        Dim tDataset As New DataSet
        Try

            SQLstr = "select * from workitemfiles where FldId=0  order by addeddate"
            myDataSet = Get_DataSet(SQLstr, CN)
            Pbar1.Maximum = myDataSet.Tables(0).Rows.Count
            Pbar1.Minimum = 0
            Pbar1.Value = 0
            Pbar1.Visible = True

            For Each myRow As DataRow In myDataSet.Tables(0).Rows
                CBar.Text = "Related Work Item Migration " & myRow("newid")
                Pbar1.Value += 1
                Application.DoEvents()
                ' A link from an item that was not created (no newid) is skipped.
                If NVL(myRow("newid"), 0) = 0 Then Continue For
                SQLstr = "select id from workitem where Id  =" & myRow("newid")
                ' Looks the source item up by its new id; the code takes the first result without
                ' checking that one exists.
                Dim qw As WorkItemCollection = M_wiStore.Query(SQLstr)
                Dim twi As WorkItem = qw(0)
                twi.Open()
                CBar.Text = ""
                SQLstr = "select newid from workitemmas where id = " & myRow("loid")
                tDataset = Get_DataSet(SQLstr, CN)

                ' When the linked item has no row in workitemmas, or was not created, the link is
                ' written into the description as text instead.
                If tDataset.Tables(0).Rows.Count > 0 AndAlso NVL(tDataset.Tables(0).Rows(0).Item("Newid"), 0) <> 0 Then ' For Purge
                    ' The link points to the target's new id, and its comment carries the stored
                    ' comment followed by the added date in angle brackets.
                    Dim li As New RelatedLink(CInt(tDataset.Tables(0).Rows(0).Item("Newid")))
                    li.Comment = myRow.Item("comment") & "<" & myRow.Item("ADDEDDATE") & ">"
                    twi.Links.Add(li)
                    CBar.Text = "Related Workitem Link "
                Else
                    twi.Description = twi.Description & vbCr & "Work Item Can't Link " & myRow.Item("Newid").ToString & " To Old <" & myRow.Item("Loid").ToString & "> " & myRow.Item("comment") & "<" & myRow.Item("ADDEDDATE") & ">"
                End If
                ' Each link row causes a separate save of its source item.
                twi.Save()
                Application.DoEvents()

            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            Pbar1.Visible = False
        End Try

    End Sub
    ''' <summary>
    ''' Handles the workitemfiles rows for one id and revision. Field id 50 is an attachment and 51
    ''' a hyperlink; 58 is a version control link, which is only collected as text.
    ''' </summary>
    Private Shared Sub Links_Attachments(ByVal wi As WorkItem, ByVal RS1 As DataRow)

        Dim myDataSet As New DataSet
        Dim StrError As String
        StrError = ""
        Try
            SQLstr = "select * from workitemfiles where Rev = " & RS1("Rev") & " and id = " & RS1("id")
            myDataSet = Get_DataSet(SQLstr, CN)
            For Each myRow As DataRow In myDataSet.Tables(0).Rows
                CBar.Text = ""
                Try
                    Select Case myRow.Item("fldid").ToString
                        Case "50"
                            '\\It's Attachment
                            WorkItem_Attachment(myRow, wi)
                        Case "51"
                            Dim li As New Hyperlink(myRow.Item("FilePath").ToString)
                            li.Comment = myRow.Item("comment").ToString
                            wi.Links.Add(li)
                            CBar.Text = "HyperLick Workitem Link "
                        Case "58"
                            StrError = StrError & vbCr & " Version Control Links " & myRow.Item("Filepath").ToString & " <" & myRow.Item("Comment").ToString & "> <" & myRow.Item("Addeddate").ToString & ">"
                    End Select
                Catch ex As Exception
                    ' One failed link or attachment does not drop the others of this revision.
                    MsgBox(ex.Message)
                End Try
                ' CBar is non-empty only when a branch set it, so " Done" follows only hyperlinks
                ' and successful attachment steps.
                If CBar.Text <> "" Then
                    CBar.Text = CBar.Text & " Done"
                    Application.DoEvents()
                End If

            Next
            If StrError <> "" Then
                ' Version control links that could not be migrated are appended to the
                ' description, which is saved with this revision.
                wi.Fields(CoreFieldReferenceNames.Description).Value = wi.Description & vbCr & "Fabrikam : Not Migrated items" & StrError
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
        End Try

    End Sub
    ''' <summary>
    ''' Passes the stored content and original name to Convert_BinaryToFile, then attaches the file
    ''' by that name. Rows without an original name are ignored, and wi.Id shows 0 for an item that
    ''' has not been saved yet.
    ''' </summary>
    Private Shared Sub WorkItem_Attachment(ByVal RS As DataRow, ByVal wi As WorkItem)
        CBar.Text = ""
        If RS.Item("OriginalName").ToString <> "" Then
            Try
                CBar.Text = "work Item " & wi.Id & " Attachment " & RS.Item("OriginalName").ToString
                Application.DoEvents()
                Convert_BinaryToFile(RS.Item("filecontent"), RS.Item("OriginalName"))
                Dim att As Attachment = New Attachment(RS.Item("OriginalName").ToString, RS.Item("comment").ToString)
                wi.Attachments.Add(att)
            Catch EX As Exception
                MsgBox(EX.Message)
            End Try
        End If
    End Sub
End Class
