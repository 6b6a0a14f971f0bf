' Stand-in for the external tools Svnmigration.exe and analyze.exe (one source, built by Svnmigration.vbproj
' and analyze/analyze.vbproj), using Debian's svn client and SQL Server. Arguments ("-": no SQL user):
'   analysis: DBPath DBServer sqluser sqlpassword MigrationDB SvnProject TagPath [svnuser svnpassword]
'   checkout: the same up to SvnProject, then SvnRevision TFSRevision Wf TagPath ServerItem|- [svnuser svnpassword]
' The analysis writes tbl_ChangeSet and versionfile; analyze.exe writes the older "Svnold" layout (Type and
' ServerItem encoded in Field1 and Field2, the content in FileContent). Exit code 0 only on success.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml

Module Svnmigration
	Private CN As SqlConnection
	Private SvnAuth As String = ""
	Private Url As String = ""
	Private Project As String = ""
	Private Lead As String = "" ' "/" when SvnProject starts with one (TagItem must stay a prefix)
	Private Const MaxContent As Long = 125L * 1024 * 1024

	Function Main(ByVal args() As String) As Integer
		Try
			Dim n As Integer = If(args.Length >= 11, 11, 7)
			If args.Length <> n And args.Length <> n + 2 Then
				Throw New ArgumentException("Wrong number of arguments: " & args.Length)
			End If
			If args.Length = n + 2 Then SvnAuth = " --username " & Q(args(n)) & " --password " & Q(args(n + 1))
			If args(0) <> "" Then
				Url = If(args(0).Contains("://"), args(0), "file://" & Path.GetFullPath(args(0)).Replace("\", "/")).TrimEnd("/"c)
			End If
			Project = args(5).Replace("\", "/").Trim("/"c)
			If args(5).StartsWith("/") Then Lead = "/"
			Dim B As New SqlConnectionStringBuilder With {.DataSource = args(1), .InitialCatalog = args(4)}
			If args(2) = "-" Then
				B.IntegratedSecurity = True
			Else
				B.UserID = args(2)
				B.Password = args(3)
			End If
			CN = New SqlConnection(B.ConnectionString)
			If n = 7 Then
				Analyze()
			Else
				Checkout(CInt(args(6)), CInt(args(7)), args(8).Replace("\"c, Path.DirectorySeparatorChar), args(10))
			End If
			Return 0
		Catch ex As Exception
			Console.Error.WriteLine(ex.Message.Split(ControlChars.Lf)(0).TrimEnd)
			Return 1
		Finally
			If CN IsNot Nothing Then CN.Close()
		End Try
	End Function

	Private Sub Analyze()
		Dim Old As Boolean = Reflection.Assembly.GetEntryAssembly().GetName().Name = "analyze"
		CN.Open()
		Console.WriteLine("Reading the history of " & Project & " in " & Url)
		Dim Doc As New XmlDocument
		Doc.LoadXml(Text.Encoding.UTF8.GetString(Svn("log -v --xml -r 1:HEAD " & Q(Url & "/" & Project & "@HEAD"))))
		Sql("delete from versionfile")
		Sql("delete from tbl_ChangeSet")
		Dim Owners As New Dictionary(Of String, Integer)
		Dim Count As Integer = 0
		For Each E As XmlNode In Doc.SelectNodes("/log/logentry")
			Dim Rev As Integer = CInt(E.Attributes("revision").Value)
			' The changed paths inside the project, plain deletes last: a moved item's source must
			' still be there when its copy (Branch) is replayed.
			Dim Paths As New List(Of XmlNode)
			For Each P As XmlNode In E.SelectNodes("paths/path")
				Dim Item As String = P.InnerText.Trim("/"c)
				If Item = Project Or Item.StartsWith(Project & "/") Then Paths.Add(P)
			Next
			If Paths.Count = 0 Then Continue For
			Paths.Sort(Function(X, Y) If(Attr(X, "action") = "D", 1, 0).CompareTo(If(Attr(Y, "action") = "D", 1, 0)) * 2 + Math.Sign(String.CompareOrdinal(X.InnerText, Y.InnerText)))

			Dim Rows As New List(Of Object()) ' Type, ServerItem, FileType, BranchFromPath, copy revision
			Dim First As Boolean = (Count = 0)
			' VC_Restore takes the first row as the project root.
			If First Then Rows.Add({"Add", Project, 1, Nothing, Nothing})
			For Each P As XmlNode In Paths
				Dim Item As String = P.InnerText.Trim("/"c)
				Dim Action As String = Attr(P, "action")
				If First And Item = Project And Action = "A" Then Continue For
				Dim Kind As String = Attr(P, "kind")
				If Kind <> "dir" And Kind <> "file" Then
					Kind = Text.Encoding.UTF8.GetString(Svn("info --show-item kind " & Q(Url & "/" & Item & "@" & If(Action = "D", Rev - 1, Rev)))).Trim
				End If
				Dim FType As Integer = If(Kind = "dir", 1, 2)
				Dim From As String = Attr(P, "copyfrom-path").Trim("/"c)
				Dim FromRev As Object = If(From = "", Nothing, CObj(CInt(Attr(P, "copyfrom-rev"))))
				If From = "" Then From = Nothing
				Select Case Action
					Case "A"
						Rows.Add({If(From Is Nothing, "Add", "Branch"), Item, FType, From, FromRev})
					Case "M", "D"
						Rows.Add({If(Action = "M", "Edit", "Delete"), Item, FType, Nothing, Nothing})
					Case "R"
						If From Is Nothing Then Rows.Add({"Delete", Item, FType, Nothing, Nothing})
						Rows.Add({If(From Is Nothing, "Add", "ReplaceBranch"), Item, FType, From, FromRev})
				End Select
			Next

			Dim Author As String = NodeText(E, "author")
			Dim Owner As Integer = 0
			If Author IsNot Nothing AndAlso Not Owners.TryGetValue(Author, Owner) Then
				Owner = Owners.Count + 1
				Owners.Add(Author, Owner)
			End If
			Dim Created As Object = Nothing
			If NodeText(E, "date") IsNot Nothing Then Created = Date.Parse(NodeText(E, "date"), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind).ToLocalTime
			Dim Comment As String = If(NodeText(E, "msg"), "")
			If Comment.Length > 2048 Then Comment = Comment.Substring(0, 2048)
			Sql("insert into tbl_ChangeSet (ChangeSetId, OwnerId, CreationDate, Comment, SvnRevision, CommitterId, Committer) values (@p0, @p1, @p2, @p3, @p0, @p1, @p4)", Rev, If(Author Is Nothing, Nothing, CObj(Owner)), Created, Comment, Author)

			Dim CSNumber As Integer = 0
			For Each R As Object() In Rows
				CSNumber += 1
				Dim Content As Object = Nothing
				If Old And R(2) = 2 And R(0) <> "Delete" Then Content = Svn("cat " & Q(Url & "/" & R(1) & "@" & Rev), MaxContent)
				R(1) = Lead & R(1)
				If R(3) IsNot Nothing Then R(3) = Lead & R(3)
				If Old Then
					Sql("insert into versionfile (ChangeSetId, CSNumber, BranchFromPath, BranchedFromVersion, FileContent, FileType, Field1, Field2) values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
						Rev, CSNumber, R(3), R(4), If(Content, SqlTypes.SqlBinary.Null), R(2), Encode(R(0), CSNumber, Rev), Encode(R(1), Rev, CSNumber))
				Else
					Sql("insert into versionfile (Type, ChangeSetId, CSNumber, ServerItem, BranchFromPath, BranchedFromVersion, SvnRevision, SvnbranchRevision, FileType) values (@p0, @p1, @p2, @p3, @p4, @p5, @p1, @p5, @p6)",
						R(0), Rev, CSNumber, R(1), R(3), R(4), R(2))
				End If
			Next
			Count += 1
			Console.WriteLine("Revision " & Rev & ": " & Rows.Count & " change(s) " & If(Author, ""))
		Next
		If Count = 0 Then Throw New Exception("No revision touches " & Project & " in " & Url)
		Console.WriteLine("Analysis complete: " & Count & " revision(s) written to " & CN.Database)
	End Sub

	' The inverse of BasicModule.decryptText(text, offset1, offset2): the text between its markers,
	' each character shifted by both offsets (mod 38), within 7 bits for ASCII.
	Private Function Encode(ByVal s As String, ByVal offset1 As Long, ByVal offset2 As Long) As String
		Dim Shift As Integer = CInt(offset1 Mod 38) + CInt(offset2 Mod 38)
		Dim SB As New Text.StringBuilder
		For Each Ch As Char In "dkfgskdsfsddsg" & s & "gsifgakfasdf"
			Dim A As Integer = Asc(Ch)
			If A >= 0 And A < 128 Then
				SB.Append(Chr((A + Shift) Mod 128))
			ElseIf A >= 128 And A + Shift < 256 Then
				SB.Append(Chr(A + Shift))
			Else
				SB.Append(Ch)
			End If
		Next
		Return SB.ToString
	End Function

	Private Sub Checkout(ByVal SvnRevision As Integer, ByVal TFSRevision As Integer, ByVal Wf As String, ByVal ServerItem As String)
		Directory.CreateDirectory(Wf)
		If SvnRevision > 0 Then
			' ServerItem comes as a repository path ("proj/trunk/a.txt") or a TFS path ("$/Team/trunk/a.txt"):
			' the path below the project root is what follows "proj" or "$/Team".
			Dim Rel As String = ""
			If ServerItem <> "-" Then
				Rel = Regex.Replace(ServerItem.Replace("\", "/").Trim("/"c), "^(\$/[^/]*|" & Regex.Escape(Project) & ")(/|$)", "", RegexOptions.IgnoreCase)
			End If
			Dim Target As String = If(Rel = "", Wf, Path.Combine(Wf, Rel.Replace("/"c, Path.DirectorySeparatorChar)))
			Directory.CreateDirectory(Path.GetDirectoryName(Target.TrimEnd(Path.DirectorySeparatorChar)))
			Dim Source As String = Url & "/" & Project & If(Rel = "", "", "/" & Rel) & "@" & SvnRevision
			Svn("export --force --ignore-externals " & Q(Source) & " " & Q(Target))
			Console.WriteLine("Exported " & Source & " to " & Target)
			Return
		End If

		' Revision 0 (the Backup tab's restore): the contents in versionfile of one changeset, or the
		' item's latest row up to it. The project root is the first row's ServerItem.
		CN.Open()
		Dim Root As DataRowCollection = Sql("select ServerItem from versionfile order by ChangeSetId, CSNumber").Rows
		If Root.Count = 0 Then Throw New Exception("versionfile is empty")
		Dim RootItem As String = Root(0)(0).ToString.TrimEnd("/"c)
		Dim Rows As DataRowCollection
		If ServerItem = "-" Then
			Rows = Sql("select ServerItem, Type, FileType, FileContent from versionfile where ChangeSetId = @p0 order by CSNumber", TFSRevision).Rows
		Else
			Rows = Sql("select ServerItem, Type, FileType, FileContent from versionfile where ChangeSetId <= @p0 and ServerItem = @p1 order by ChangeSetId desc, CSNumber desc", TFSRevision, ServerItem.Replace("\", "/")).Rows
			If Rows.Count = 0 Then Throw New Exception(ServerItem & " not found up to changeset " & TFSRevision)
		End If
		Dim Written As Integer = 0
		For i As Integer = 0 To If(ServerItem = "-", Rows.Count - 1, 0)
			Dim R As DataRow = Rows(i)
			Dim Item As String = R("ServerItem").ToString
			Dim IsDelete As Boolean = Array.Exists(R("Type").ToString.Split(","c), Function(W) W.Trim.Equals("Delete", StringComparison.OrdinalIgnoreCase))
			If IsDelete Or Not Item.StartsWith(RootItem, StringComparison.OrdinalIgnoreCase) Then Continue For
			Dim Target As String = Path.Combine(Wf, Item.Substring(RootItem.Length).Trim("/"c).Replace("/"c, Path.DirectorySeparatorChar))
			If R("FileType").ToString = "1" Then
				Directory.CreateDirectory(Target)
			Else
				Directory.CreateDirectory(Path.GetDirectoryName(Target))
				File.WriteAllBytes(Target, If(IsDBNull(R("FileContent")), New Byte() {}, R("FileContent")))
			End If
			Written += 1
		Next
		Console.WriteLine("Wrote " & Written & " item(s) of changeset " & TFSRevision & " to " & Wf)
	End Sub

	' One statement with the values as @p0, @p1, ...
	Private Function Sql(ByVal Text As String, ByVal ParamArray Values() As Object) As DataTable
		Dim DT As New DataTable
		Using Cmd As New SqlCommand(Text, CN), DA As New SqlDataAdapter(Cmd)
			For i As Integer = 0 To Values.Length - 1
				Cmd.Parameters.AddWithValue("@p" & i, If(Values(i), DBNull.Value))
			Next
			DA.Fill(DT)
		End Using
		Return DT
	End Function

	' svn's standard output, Nothing when longer than Limit bytes; a failure throws with svn's message.
	Private Function Svn(ByVal Args As String, Optional ByVal Limit As Long = Long.MaxValue) As Byte()
		Dim P As New Process
		With P.StartInfo
			.FileName = "svn"
			.Arguments = "--non-interactive" & SvnAuth & " " & Args
			.UseShellExecute = False
			.RedirectStandardOutput = True
			.RedirectStandardError = True
			.EnvironmentVariables("LC_ALL") = "C.UTF-8"
		End With
		P.Start()
		Dim Err As Threading.Tasks.Task(Of String) = P.StandardError.ReadToEndAsync()
		Dim MS As New MemoryStream
		Dim Buf(65535) As Byte
		Dim Over As Boolean = False
		Do
			Dim N As Integer = P.StandardOutput.BaseStream.Read(Buf, 0, Buf.Length)
			If N <= 0 Then Exit Do
			If MS.Length + N > Limit Then Over = True
			If Not Over Then MS.Write(Buf, 0, N)
		Loop
		P.WaitForExit()
		If P.ExitCode <> 0 Then Throw New Exception("svn " & Args.Split(" "c)(0) & ": " & Err.Result.Trim.Replace(vbLf, " "))
		Return If(Over, Nothing, MS.ToArray)
	End Function

	' Quotes one argument for the command line as Mono splits it.
	Private Function Q(ByVal s As String) As String
		Return """" & s.Replace("\", "\\").Replace("""", "\""") & """"
	End Function

	Private Function Attr(ByVal N As XmlNode, ByVal Name As String) As String
		Dim A As XmlAttribute = N.Attributes(Name)
		Return If(A Is Nothing, "", A.Value)
	End Function

	Private Function NodeText(ByVal N As XmlNode, ByVal Name As String) As String
		Dim C As XmlNode = N.SelectSingleNode(Name)
		Return If(C Is Nothing, Nothing, C.InnerText)
	End Function
End Module
