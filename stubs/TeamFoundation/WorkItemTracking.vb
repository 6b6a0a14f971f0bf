' Stand-in for the TFS work item tracking client (Microsoft.TeamFoundation.WorkItemTracking.Client). Work item
' types come from ProcessTemplate.xml (embedded); items live in TfsWorkItemTracking (WorkItemsAre, WorkItemsWere,
' WorkItemFiles, LocalRelatedEdges) and TfsWorkItemTrackingAttachments (Attachments).
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.TeamFoundation.Client

Namespace Microsoft.TeamFoundation.WorkItemTracking.Client

	Public NotInheritable Class CoreFieldReferenceNames
		Public Const AreaId As String = "System.AreaId"
		Public Const AreaPath As String = "System.AreaPath"
		Public Const AssignedTo As String = "System.AssignedTo"
		Public Const ChangedBy As String = "System.ChangedBy"
		Public Const ChangedDate As String = "System.ChangedDate"
		Public Const CreatedBy As String = "System.CreatedBy"
		Public Const Description As String = "System.Description"
		Public Const History As String = "System.History"
		Public Const Id As String = "System.Id"
		Public Const IterationId As String = "System.IterationId"
		Public Const IterationPath As String = "System.IterationPath"
		Public Const Rev As String = "System.Rev"
		Public Const TeamProject As String = "System.TeamProject"
		Public Const WorkItemType As String = "System.WorkItemType"
	End Class

	Public Class WorkItemStore
		' Work item type name -> its fields in template order.
		Friend Shared ReadOnly Types As New Dictionary(Of String, List(Of FieldDefinition))(StringComparer.OrdinalIgnoreCase)
		' The fields of all types: the columns of WorkItemsAre and WorkItemsWere.
		Friend Shared ReadOnly AllFields As New List(Of FieldDefinition)
		Friend ReadOnly Server As TeamFoundationServer

		Shared Sub New()
			Dim doc As New Xml.XmlDocument
			Using s As Stream = GetType(WorkItemStore).Assembly.GetManifestResourceStream("ProcessTemplate.xml")
				doc.Load(s)
			End Using
			Dim core As New List(Of FieldDefinition)
			For Each n As Xml.XmlElement In doc.SelectNodes("/ProcessTemplate/FIELDS/FIELD")
				core.Add(New FieldDefinition(n))
			Next
			AllFields.AddRange(core)
			For Each t As Xml.XmlElement In doc.SelectNodes("/ProcessTemplate/WORKITEMTYPE")
				Dim l As New List(Of FieldDefinition)(core)
				For Each n As Xml.XmlElement In t.SelectNodes("FIELD")
					Dim d As New FieldDefinition(n)
					l.Add(d)
					If FindField(d.ReferenceName) Is Nothing Then AllFields.Add(d)
				Next
				Types(t.GetAttribute("name")) = l
			Next
		End Sub

		Friend Sub New(ByVal server As TeamFoundationServer)
			Me.Server = server
		End Sub

		Friend Shared Sub CreateSchema(ByVal server As TeamFoundationServer)
			Dim cols As New List(Of String)
			For Each d As FieldDefinition In AllFields
				cols.Add("[" & d.Name & "] " & d.SqlType)
			Next
			Dim c As String = String.Join(", ", cols.ToArray)
			Using cn As SqlConnection = TfsSql.Open(server, "TfsWorkItemTracking")
				TfsSql.CreateTables(cn, "CREATE TABLE WorkItemsAre (" & c & ")", "CREATE TABLE WorkItemsWere (" & c & ")",
					"CREATE TABLE WorkItemFiles ([ID] int NOT NULL, [FldID] int NOT NULL, [FilePath] nvarchar(255), [OriginalName] nvarchar(255), [Comment] nvarchar(255), " &
					"[AddedDate] datetime, [RemovedDate] datetime, [CreationDate] datetime, [LastWriteDate] datetime, [Length] int)",
					"CREATE TABLE LocalRelatedEdges ([HiID] int NOT NULL, [LoID] int NOT NULL, [FromHi] bit, [FromLo] bit, [Comment] nvarchar(255), [AddedDate] datetime, [RemovedDate] datetime)",
					"CREATE TABLE TfsWorkItemTrackingAttachments.dbo.Attachments ([FileGuid] nvarchar(64) NOT NULL PRIMARY KEY, [IdentityName] nvarchar(255), [FileContent] image)")
			End Using
		End Sub

		' One parameterized statement (values as @p0, @p1, ...) in TfsWorkItemTracking.
		Friend Function Sql(ByVal text As String, ByVal ParamArray args() As Object) As DataTable
			Using cn As SqlConnection = TfsSql.Open(Server, "TfsWorkItemTracking")
				Return TfsSql.SqlRows(cn, text, args)
			End Using
		End Function

		' The field of any type by display name or reference name; Nothing when unknown.
		Friend Shared Function FindField(ByVal name As String) As FieldDefinition
			For Each d As FieldDefinition In AllFields
				If d.Matches(name) Then Return d
			Next
			Return Nothing
		End Function

		Public ReadOnly Property Projects(ByVal projectName As String) As Project
			Get
				Return New Project(Me, projectName)
			End Get
		End Property

		Public Function Query(ByVal wiql As String) As WorkItemCollection
			Return Query(wiql, Nothing)
		End Function

		' WIQL "select ... from workitem where Field = Value": Value is @name (from context) or a literal.
		Public Function Query(ByVal wiql As String, ByVal context As IDictionary) As WorkItemCollection
			' Only one trailing "where Field = Value" clause is read, with the value taken from
			' context when it starts with @ or converted as a literal otherwise, and the select
			' list is ignored. Any other WIQL throws ArgumentException in this stub. TFS parses
			' the full query language, with and/or, other operators and order by.
			Dim m As Match = Regex.Match(wiql, "\swhere\s+\[?([\w.]+)\]?\s*=\s*(\S+)\s*$", RegexOptions.IgnoreCase)
			Dim d As FieldDefinition = If(m.Success, FindField(m.Groups(1).Value), Nothing)
			If d Is Nothing Then Throw New ArgumentException("TF51005: The query is not supported: " & wiql)
			Dim v As String = m.Groups(2).Value
			Dim wc As New WorkItemCollection
			For Each r As DataRow In Sql("SELECT ID FROM WorkItemsAre WHERE [" & d.Name & "] = @p0 ORDER BY ID", If(v.StartsWith("@"), context(v.Substring(1)), d.Convert(v))).Rows
				wc.Items.Add(New WorkItem(Me, CInt(r(0))))
			Next
			Return wc
		End Function
	End Class

	Public Class Project
		Private ReadOnly _store As WorkItemStore, _name As String
		Friend Sub New(ByVal store As WorkItemStore, ByVal name As String)
			_store = store
			_name = name
		End Sub
		''' <summary>
		''' In this stub every project gets every work item type of the embedded template. TFS
		''' returns the types defined for that project.
		''' </summary>
		Public ReadOnly Property WorkItemTypes As WorkItemTypeCollection
			Get
				Dim c As New WorkItemTypeCollection
				For Each n As String In WorkItemStore.Types.Keys
					c.Items.Add(New WorkItemType(_store, _name, n))
				Next
				Return c
			End Get
		End Property
	End Class

	Public Class WorkItemTypeCollection
		Implements IEnumerable
		Friend ReadOnly Items As New List(Of WorkItemType)
		Public ReadOnly Property Count As Integer
			Get
				Return Items.Count
			End Get
		End Property
		Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
			Return Items.GetEnumerator
		End Function
	End Class

	Public Class WorkItemType
		Friend ReadOnly Store As WorkItemStore, ProjectName As String, Fields As List(Of FieldDefinition)
		Public ReadOnly Property Name As String
		Friend Sub New(ByVal store As WorkItemStore, ByVal project As String, ByVal name As String)
			Me.Store = store
			ProjectName = project
			Fields = WorkItemStore.Types(name)
			Me.Name = name
		End Sub
	End Class

	Public Enum FieldStatus
		Valid
		InvalidEmpty
		InvalidType
	End Enum

	Public Class FieldDefinition
		Friend ReadOnly Name As String, ReferenceName As String, Required As Boolean, SqlType As String, DefaultValue As Object
		Public ReadOnly Property SystemType As Type
		Friend Sub New(ByVal n As Xml.XmlElement)
			Name = n.GetAttribute("name")
			ReferenceName = n.GetAttribute("refname")
			SystemType = Type.GetType("System." & If(n.HasAttribute("type"), n.GetAttribute("type"), "String"), True)
			Required = n.GetAttribute("required") = "true"
			Select Case SystemType.Name
				Case "Int32" : SqlType = "int"
				Case "DateTime" : SqlType = "datetime"
				Case "Double" : SqlType = "float"
				Case Else : SqlType = If(n.GetAttribute("long") = "true", "ntext", "nvarchar(255)")
			End Select
			DefaultValue = Convert(n.GetAttribute("default"))
		End Sub
		Friend Function Matches(ByVal fieldName As String) As Boolean
			Return String.Equals(Name, fieldName, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(ReferenceName, fieldName, StringComparison.OrdinalIgnoreCase)
		End Function
		' A value as the field keeps it: Nothing when empty, else of SystemType (as given when it does not convert).
		Friend Function Convert(ByVal v As Object) As Object
			If v Is Nothing OrElse IsDBNull(v) OrElse v.ToString = "" Then Return Nothing
			Try
				Return System.Convert.ChangeType(v, SystemType)
			Catch ex As Exception
				Return v
			End Try
		End Function
	End Class

	Public Class Field
		Public ReadOnly Property FieldDefinition As FieldDefinition
		Private ReadOnly _vals As Dictionary(Of String, Object)
		Friend Sub New(ByVal def As FieldDefinition, ByVal vals As Dictionary(Of String, Object))
			FieldDefinition = def
			_vals = vals
		End Sub
		Public ReadOnly Property Name As String
			Get
				Return FieldDefinition.Name
			End Get
		End Property
		Public ReadOnly Property ReferenceName As String
			Get
				Return FieldDefinition.ReferenceName
			End Get
		End Property
		Public Property Value As Object
			Get
				Dim v As Object = Nothing
				_vals.TryGetValue(FieldDefinition.ReferenceName, v)
				Return v
			End Get
			Set(ByVal value As Object)
				_vals(FieldDefinition.ReferenceName) = FieldDefinition.Convert(value)
			End Set
		End Property
		Public ReadOnly Property Status As FieldStatus
			Get
				Dim v As Object = Value
				If v Is Nothing Then Return If(FieldDefinition.Required, FieldStatus.InvalidEmpty, FieldStatus.Valid)
				Return If(v.GetType Is FieldDefinition.SystemType, FieldStatus.Valid, FieldStatus.InvalidType)
			End Get
		End Property
		Public ReadOnly Property IsValid As Boolean
			Get
				Return Status = FieldStatus.Valid
			End Get
		End Property
	End Class

	Public Class FieldCollection
		Implements IEnumerable
		Private ReadOnly _fields As New List(Of Field)
		Friend Sub New(ByVal defs As List(Of FieldDefinition), ByVal vals As Dictionary(Of String, Object))
			For Each d As FieldDefinition In defs
				_fields.Add(New Field(d, vals))
			Next
		End Sub
		Default Public ReadOnly Property Item(ByVal name As String) As Field
			Get
				For Each f As Field In _fields
					If f.FieldDefinition.Matches(name) Then Return f
				Next
				Throw New ArgumentException("TF26027: The field " & name & " does not exist.")
			End Get
		End Property
		Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
			Return _fields.GetEnumerator
		End Function
	End Class

	Public Class WorkItemCollection
		Implements IEnumerable
		Friend ReadOnly Items As New List(Of WorkItem)
		Public ReadOnly Property Count As Integer
			Get
				Return Items.Count
			End Get
		End Property
		Default Public ReadOnly Property Item(ByVal index As Integer) As WorkItem
			Get
				Return Items(index)
			End Get
		End Property
		Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
			Return Items.GetEnumerator
		End Function
	End Class

	Public Class Revision
		Public ReadOnly Property WorkItem As WorkItem
		Public ReadOnly Property Fields As FieldCollection
		Friend Sub New(ByVal wi As WorkItem, ByVal vals As Dictionary(Of String, Object))
			WorkItem = wi
			Fields = New FieldCollection(wi.Type.Fields, vals)
		End Sub
	End Class

	Public Class RevisionCollection
		Implements IEnumerable
		Friend ReadOnly Items As New List(Of Revision)
		Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
			Return Items.GetEnumerator
		End Function
	End Class

	Public MustInherit Class Link
		Public Property Comment As String
	End Class

	Public Class RelatedLink
		Inherits Link
		Friend ReadOnly RelatedId As Integer
		Public Sub New(ByVal relatedWorkItemId As Integer)
			RelatedId = relatedWorkItemId
		End Sub
	End Class

	Public Class Hyperlink
		Inherits Link
		Friend ReadOnly Location As String
		Public Sub New(ByVal location As String)
			Me.Location = location
		End Sub
	End Class

	' The links added since the last save.
	Public Class LinkCollection
		Friend ReadOnly Items As New List(Of Link)
		Public Sub Add(ByVal link As Link)
			Items.Add(link)
		End Sub
	End Class

	Public Class Attachment
		Friend ReadOnly File As FileInfo, Comment As String, Content As Byte()
		Public Sub New(ByVal path As String, ByVal comment As String)
			File = New FileInfo(path)
			Content = IO.File.ReadAllBytes(path)
			Me.Comment = comment
		End Sub
	End Class

	' The attachments added since the last save.
	Public Class AttachmentCollection
		Friend ReadOnly Items As New List(Of Attachment)
		Public Sub Add(ByVal attachment As Attachment)
			Items.Add(attachment)
		End Sub
	End Class

	Public Class WorkItem
		Private Shared ReadOnly NotRevised As New Date(9999, 1, 1)
		Private ReadOnly _store As WorkItemStore
		Private _type As WorkItemType
		Private _id As Integer
		' Current values by reference name; Nothing until a stored item is loaded.
		Private _vals As Dictionary(Of String, Object)
		Private _fields As FieldCollection
		''' <summary>
		''' In this stub the collection holds only the links added since the last Save, and Save
		''' clears it. In TFS a work item's Links collection also lists the links already stored.
		''' </summary>
		Public ReadOnly Property Links As New LinkCollection
		''' <summary>
		''' As with Links, this stub keeps only the attachments added since the last Save. In TFS
		''' the collection also holds the attachments already stored on the item.
		''' </summary>
		Public ReadOnly Property Attachments As New AttachmentCollection

		Public Sub New(ByVal type As WorkItemType)
			_store = type.Store
			_type = type
			_vals = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
			For Each d As FieldDefinition In type.Fields
				_vals(d.ReferenceName) = d.DefaultValue
			Next
			_vals(CoreFieldReferenceNames.WorkItemType) = type.Name
			For Each n As String In New String() {CoreFieldReferenceNames.TeamProject, CoreFieldReferenceNames.AreaPath, CoreFieldReferenceNames.IterationPath, "System.NodeName"}
				_vals(n) = type.ProjectName
			Next
		End Sub

		Friend Sub New(ByVal store As WorkItemStore, ByVal id As Integer)
			_store = store
			_id = id
		End Sub

		Private Sub Load()
			If _vals IsNot Nothing Then Exit Sub
			Dim r As DataRow = _store.Sql("SELECT * FROM WorkItemsAre WHERE ID = @p0", _id).Rows(0)
			_type = New WorkItemType(_store, r("Team Project").ToString, r("Work Item Type").ToString)
			_vals = RowValues(r)
		End Sub

		Private Function RowValues(ByVal r As DataRow) As Dictionary(Of String, Object)
			Dim v As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
			For Each d As FieldDefinition In WorkItemStore.AllFields
				v(d.ReferenceName) = d.Convert(r(d.Name))
			Next
			Return v
		End Function

		Public ReadOnly Property Id As Integer
			Get
				Return _id
			End Get
		End Property
		Public ReadOnly Property Type As WorkItemType
			Get
				Load()
				Return _type
			End Get
		End Property
		Public ReadOnly Property Fields As FieldCollection
			Get
				Load()
				If _fields Is Nothing Then _fields = New FieldCollection(_type.Fields, _vals)
				Return _fields
			End Get
		End Property
		''' <summary>
		''' This property is read-only in this stub, so code here sets the title through
		''' Fields("Title"). TFS also lets Title be set directly.
		''' </summary>
		Public ReadOnly Property Title As String
			Get
				Return Fields("System.Title").Value
			End Get
		End Property
		Public Property Description As String
			Get
				Return Fields(CoreFieldReferenceNames.Description).Value
			End Get
			Set(ByVal value As String)
				Fields(CoreFieldReferenceNames.Description).Value = value
			End Set
		End Property
		Public ReadOnly Property AttachedFileCount As Integer
			Get
				Return If(Fields("System.AttachedFileCount").Value, 0)
			End Get
		End Property
		Public ReadOnly Property HyperLinkCount As Integer
			Get
				Return If(Fields("System.HyperLinkCount").Value, 0)
			End Get
		End Property
		Public ReadOnly Property ExternalLinkCount As Integer
			Get
				Return If(Fields("System.ExternalLinkCount").Value, 0)
			End Get
		End Property
		Public ReadOnly Property RelatedLinkCount As Integer
			Get
				Return If(Fields("System.RelatedLinkCount").Value, 0)
			End Get
		End Property

		Public ReadOnly Property Revisions As RevisionCollection
			Get
				Dim rc As New RevisionCollection
				Load()
				For Each t As String In New String() {"Were", "Are"}
					For Each r As DataRow In _store.Sql("SELECT * FROM WorkItems" & t & " WHERE ID = @p0 ORDER BY Rev", _id).Rows
						rc.Items.Add(New Revision(Me, RowValues(r)))
					Next
				Next
				Return rc
			End Get
		End Property

		Public Sub Open()
			Load()
		End Sub

		' A new revision: the previous one moves to WorkItemsWere; new links and attachments are added at its Changed Date.
		Public Sub Save()
			For Each f As Field In Fields
				' In this stub an invalid field throws InvalidOperationException. TFS throws
				' ValidationException from Save.
				If Not f.IsValid Then Throw New InvalidOperationException("TF20012: Field '" & f.Name & "' is " & f.Status.ToString & ".")
			Next
			Dim user As String = _store.Server.AuthenticatedUserName
			Dim now As Date = Date.Now
			now = New Date(now.Ticks - now.Ticks Mod 100000)   ' 10 ms steps, kept exactly by a SQL datetime
			If _id > 0 Then
				_store.Sql("INSERT INTO WorkItemsWere SELECT * FROM WorkItemsAre WHERE ID = @p0; UPDATE WorkItemsWere SET [Revised Date] = @p1 WHERE ID = @p0 AND [Revised Date] = @p2; " &
						   "DELETE FROM WorkItemsAre WHERE ID = @p0", _id, now, NotRevised)
			Else
				_id = _store.Sql("SELECT ISNULL(MAX(ID), 0) + 1 FROM WorkItemsAre").Rows(0)(0)
				_vals(CoreFieldReferenceNames.Id) = _id
				_vals(CoreFieldReferenceNames.CreatedBy) = user
			End If
			_vals(CoreFieldReferenceNames.Rev) = If(_vals(CoreFieldReferenceNames.Rev), 0) + 1
			_vals(CoreFieldReferenceNames.ChangedDate) = now
			_vals(CoreFieldReferenceNames.ChangedBy) = user
			_vals("System.AuthorizedAs") = user
			_vals("System.RevisedDate") = NotRevised
			AddCount("System.AttachedFileCount", Attachments.Items.Count)
			For Each l As Link In Links.Items
				AddCount(If(TypeOf l Is Hyperlink, "System.HyperLinkCount", "System.RelatedLinkCount"), 1)
			Next
			Dim params As New List(Of String), args As New List(Of Object)
			For Each d As FieldDefinition In WorkItemStore.AllFields
				Dim v As Object = Nothing
				_vals.TryGetValue(d.ReferenceName, v)
				params.Add("@p" & args.Count)
				args.Add(v)
			Next
			_store.Sql("INSERT INTO WorkItemsAre VALUES (" & String.Join(", ", params.ToArray) & ")", args.ToArray)
			Const files As String = "INSERT INTO WorkItemFiles (ID, FldID, FilePath, OriginalName, Comment, AddedDate, RemovedDate, CreationDate, LastWriteDate, Length) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)"
			For Each a As Attachment In Attachments.Items
				Dim g As String = Guid.NewGuid.ToString
				_store.Sql("INSERT INTO TfsWorkItemTrackingAttachments.dbo.Attachments (FileGuid, IdentityName, FileContent) VALUES (@p0, @p1, @p2)", g, user, a.Content)
				_store.Sql(files, _id, 50, g, a.File.Name, If(a.Comment, ""), now, NotRevised, a.File.CreationTime, a.File.LastWriteTime, a.Content.Length)
			Next
			For Each l As Link In Links.Items
				If TypeOf l Is Hyperlink Then
					_store.Sql(files, _id, 51, DirectCast(l, Hyperlink).Location, Nothing, If(l.Comment, ""), now, NotRevised, Nothing, Nothing, Nothing)
				Else
					' The item the link was added on is HiID (FromHi), the item it points at LoID.
					_store.Sql("INSERT INTO LocalRelatedEdges (HiID, LoID, FromHi, FromLo, Comment, AddedDate, RemovedDate) VALUES (@p0, @p1, 1, 0, @p2, @p3, @p4)",
							   _id, DirectCast(l, RelatedLink).RelatedId, If(l.Comment, ""), now, NotRevised)
				End If
			Next
			Attachments.Items.Clear()
			Links.Items.Clear()
			_vals(CoreFieldReferenceNames.History) = Nothing   ' a history entry belongs to its revision
		End Sub

		Private Sub AddCount(ByVal refName As String, ByVal n As Integer)
			_vals(refName) = If(_vals(refName), 0) + n
		End Sub
	End Class

End Namespace
