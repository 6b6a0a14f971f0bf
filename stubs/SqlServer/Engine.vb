' SQL Server stand-in (stands in for Microsoft SQL Server): the T-SQL engine behind TdsServer.vb.
' Each database is one SQLite file <data folder>/<name>.mdf; "master" is virtual. Only the T-SQL that
' src/, the other stand-ins and SqlClient send is translated. Text compares without case (NOCASE),
' bit is kept as 0/1, datetime as "yyyy-MM-dd HH:mm:ss.fff" text, uniqueidentifier as lower-case text.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Public Class Engine
	Private ReadOnly mFolder As String
	Private ReadOnly Gate As New Object
	Private ReadOnly Sessions As New List(Of Session)
	Private NextId As Integer = 51
	Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
	Private Shared ReadOnly Keywords As New HashSet(Of String)(("SELECT FROM WHERE AND OR NOT IN IS NULL LIKE ORDER BY GROUP ASC DESC " &
		"DISTINCT AS ON JOIN INNER LEFT OUTER INSERT INTO VALUES UPDATE SET DELETE TOP COLLATE").Split(" "c))
	Private Shared ReadOnly Starts As New HashSet(Of String)("SELECT INSERT UPDATE DELETE SET USE EXEC CREATE DROP KILL BACKUP RESTORE".Split(" "c))

	Private Class Tok
		Public K As Char ' w word, q [name], s string, n number, v @variable, o operator, e end
		Public T As String
		Public Sub New(ByVal k As Char, ByVal t As String)
			Me.K = k : Me.T = t
		End Sub
	End Class

	Private Class ColInfo
		Public Name, Decl As String
		Public NotNull, Pk, Ident As Boolean
	End Class

	Private Class TableInfo
		Public Name, PkName As String
		Public Cols As New List(Of ColInfo)
	End Class

	' One statement's SQLite connection, with the other databases it names attached.
	Private Class Ctx
		Public Conn As SqliteConnection
		Public MainDb As String
		Public Aliases As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
		Public Tables As New Dictionary(Of String, TableInfo)(StringComparer.OrdinalIgnoreCase)
		Public Cols As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
		Public InsSchema, InsTable As String
	End Class

	Public Sub New(ByVal dataFolder As String)
		mFolder = Path.GetFullPath(dataFolder)
		Directory.CreateDirectory(mFolder)
	End Sub

	Public Function DatabaseExists(ByVal name As String) As Boolean
		Return IsMaster(name) OrElse DbFile(name) IsNot Nothing
	End Function

	Public Sub OpenSession(ByVal s As Session)
		SyncLock Sessions
			s.Id = NextId
			NextId += 1
			Sessions.Add(s)
		End SyncLock
	End Sub

	Public Sub CloseSession(ByVal s As Session)
		SyncLock Sessions
			Sessions.Remove(s)
		End SyncLock
	End Sub

	Public Function Execute(ByVal s As Session, ByVal sql As String, ByVal ps As List(Of SqlParam)) As List(Of SqlOutcome)
		Return Locked(Function()
			Dim res As New List(Of SqlOutcome)
			Try
				For Each stmt In SplitBatch(Lex(sql))
					Dim o = Run(s, stmt, ps)
					If o IsNot Nothing Then res.Add(o)
				Next
			Finally
				' SqlClient sends its SET options with the statements they are for, even inside sp_executesql
				s.FmtOnly = False
			End Try
			Return res
		End Function)
	End Function

	Public Function CallProcedure(ByVal s As Session, ByVal name As String, ByVal ps As List(Of SqlParam)) As List(Of SqlOutcome)
		Return Locked(Function() New List(Of SqlOutcome) From {
			RunProc(s, name.Substring(name.LastIndexOf("."c) + 1).ToLowerInvariant, Nothing, ps.ConvertAll(Function(p) p.Value))})
	End Function

	Public Function BulkColumns(ByVal s As Session, ByVal table As String) As List(Of SqlColumn)
		Return Locked(Function() OnDb(s, Function(c)
			Dim ti = BulkTable(c, table)
			Return ti.Cols.ConvertAll(Function(ci) ColumnOf(c, c.InsSchema, ti, ci))
		End Function))
	End Function

	''' <summary>Rows in table column order, as one transaction. A NULL takes the column's default, as a
	''' bulk load without KEEP_NULLS does.</summary>
	Public Sub BulkInsert(ByVal s As Session, ByVal table As String, ByVal rows As List(Of Object()))
		Locked(Function() OnDb(s, Function(c)
			Dim ti = BulkTable(c, table)
			Using tx = c.Conn.BeginTransaction()
				For Each row In rows
					Dim cmd = c.Conn.CreateCommand()
					Dim names As New List(Of String), vals As New List(Of String)
					For k = 0 To Math.Min(row.Length, ti.Cols.Count) - 1
						If IsDBNull(row(k)) Then Continue For
						names.Add(Q(ti.Cols(k).Name))
						vals.Add("@p" & k)
						cmd.Parameters.AddWithValue("@p" & k, Bind(row(k)))
					Next
					cmd.CommandText = "INSERT INTO " & Q(c.InsSchema) & "." & Q(ti.Name) & If(names.Count = 0, " DEFAULT VALUES",
						" (" & String.Join(",", names) & ") VALUES (" & String.Join(",", vals) & ")")
					cmd.Transaction = tx
					cmd.ExecuteNonQuery()
				Next
				tx.Commit()
			End Using
			Return 0
		End Function))
	End Sub

	' Runs f under the engine's lock; any other failure arrives as a SQL Server error too.
	Private Function Locked(Of T)(ByVal f As Func(Of T)) As T
		SyncLock Gate
			Try
				Return f()
			Catch ex As Exception When Not TypeOf ex Is SqlServerError
				Throw New SqlServerError(50000, ex.Message)
			End Try
		End SyncLock
	End Function

	' Runs f on a connection to the session's database.
	Private Function OnDb(Of T)(ByVal s As Session, ByVal f As Func(Of Ctx, T)) As T
		Dim c = Open(s)
		Try
			Return f(c)
		Catch ex As SqliteException
			Throw Map(c, ex)
		Finally
			c.Conn.Dispose()
		End Try
	End Function

	' ---------------------------------------------------------------- statements

	Private Function Run(ByVal s As Session, ByVal t As List(Of Tok), ByVal ps As List(Of SqlParam)) As SqlOutcome
		Select Case Up(t(0))
			Case "SET"
				' Only FMTONLY is acted on; any other SET option, such as NOCOUNT, is accepted and
				' ignored, unlike SQL Server, which applies it.
				If Up(At(t, 1)) = "FMTONLY" Then s.FmtOnly = Up(At(t, 2)) = "ON"
				Return Nothing
			Case "USE"
				Dim n = At(t, 1).T
				If Not DatabaseExists(n) Then Throw NoDb(n)
				s.Database = If(IsMaster(n), "master", DbName(DbFile(n)))
				Return Nothing
			Case "KILL"
				' A KILL of the session's own id ends that session here, whereas SQL Server
				' refuses with an error to kill one's own process.
				Kill(CInt(Val(At(t, 1), ps)))
				Return New SqlOutcome
			Case "EXEC"
				' exec [db]..sp_name 'arg', ...
				Dim i = 1
				While At(t, i).T = "." : i += 1 : End While
				Dim parts = Name(t, i)
				Dim args As New List(Of Object)
				For j = i To t.Count - 1 Step 2
					args.Add(Val(t(j), ps))
				Next
				Return RunProc(s, parts(parts.Count - 1).ToLowerInvariant, If(parts.Count >= 3, parts(0), Nothing), args)
			Case "CREATE"
				' Everything after the name, such as ON PRIMARY file specifications, is ignored,
				' so the file always lands in the data folder as the name plus .mdf. SQL Server
				' creates the files named there.
				If Up(At(t, 1)) = "DATABASE" Then Return CreateDb(At(t, 2).T)
				Return CreateTable(s, t)
			Case "DROP"
				If Up(At(t, 1)) = "DATABASE" Then Return DropDb(At(t, 2).T)
				Return DropTable(s, t)
			Case "BACKUP", "RESTORE"
				Return BackupRestore(t, ps)
			Case "SELECT", "INSERT", "UPDATE", "DELETE"
				Return Dml(s, t, ps)
		End Select
		Throw Syntax(t(0).T)
	End Function

	Private Function Dml(ByVal s As Session, ByVal t As List(Of Tok), ByVal ps As List(Of SqlParam)) As SqlOutcome
		Return OnDb(s, Function(c)
			Dim cmd = Sql(c, Translate(c, s, t))
			For Each p In ps
				cmd.Parameters.AddWithValue("@" & p.Name.TrimStart("@"c).ToLowerInvariant, Bind(p.Value))
			Next
			If Up(t(0)) = "SELECT" Then
				Using r = cmd.ExecuteReader()
					Dim rs = ReadSet(c, r, SelItems(t), s.FmtOnly)
					Return New SqlOutcome With {.ResultSet = rs, .RowCount = rs.Rows.Count}
				End Using
			End If
			If s.FmtOnly Then Return Nothing
			Dim n = cmd.ExecuteNonQuery()
			Dim ti = If(c.InsTable Is Nothing, Nothing, TInfo(c, c.InsSchema, c.InsTable))
			If n > 0 AndAlso ti IsNot Nothing AndAlso ti.Cols.Exists(Function(x) x.Ident) Then
				s.LastId = CStr(Sql(c, "SELECT last_insert_rowid()").ExecuteScalar())
			End If
			Return New SqlOutcome With {.RowCount = n}
		End Function)
	End Function

	' T-SQL of one SELECT/INSERT/UPDATE/DELETE turned into SQLite's dialect.
	Private Function Translate(ByVal c As Ctx, ByVal s As Session, ByVal t As List(Of Tok)) As String
		Dim sb As New StringBuilder
		Dim top As String = Nothing, insCols As List(Of String) = Nothing
		Dim depth = 0, valDepth = -1, valIdx = 0, i = 0
		While i < t.Count
			Dim k = t(i), u = Up(k)
			Select Case k.K
				Case "o"c
					If k.T = "(" Then
						depth += 1
						If valDepth = -2 Then valDepth = depth : valIdx = 0
					ElseIf k.T = ")" Then
						If depth = valDepth Then valDepth = -2
						depth -= 1
					ElseIf k.T = "," AndAlso depth = valDepth Then
						valIdx += 1
					End If
					sb.Append(" "c).Append(k.T)
				Case "s"c
					' a literal put into or compared with a column is stored the column's way
					Dim col As String = Nothing
					If depth = valDepth AndAlso insCols IsNot Nothing AndAlso valIdx < insCols.Count Then
						col = insCols(valIdx)
					ElseIf i >= 2 AndAlso IsCmp(t(i - 1)) AndAlso IsId(t(i - 2)) Then
						col = t(i - 2).T
					End If
					sb.Append(" "c).Append(LitFor(c, col, k.T))
				Case "n"c
					sb.Append(" "c).Append(k.T)
				Case "v"c
					If k.T.StartsWith("@@") Then
						' Every @@ variable but @@SPID reads as 0, where SQL Server gives real
						' values such as @@ROWCOUNT or @@IDENTITY.
						sb.Append(If(k.T.ToUpperInvariant = "@@SPID", " " & s.Id, " 0"))
					Else
						sb.Append(" @").Append(k.T.Substring(1).ToLowerInvariant)
					End If
				Case Else
					If k.K = "w" AndAlso Keywords.Contains(u) Then
						Select Case u
							Case "TOP"
								i += 1
								top = At(t, i).T
							Case "COLLATE"
								sb.Append(" COLLATE NOCASE") : i += 1
							Case "DELETE"
								sb.Append(" DELETE")
								If Up(At(t, i + 1)) <> "FROM" Then sb.Append(" FROM")
							Case "INSERT"
								i += If(Up(At(t, i + 1)) = "INTO", 2, 1)
								Dim parts = Name(t, i)
								c.InsSchema = ObjRef(c, parts)
								c.InsTable = parts(parts.Count - 1)
								sb.Append(" INSERT INTO ").Append(Q(c.InsSchema)).Append("."c).Append(Q(c.InsTable))
								If At(t, i).T = "(" AndAlso IsId(At(t, i + 1)) Then
									insCols = New List(Of String)
									i += 1
									While i < t.Count AndAlso t(i).T <> ")"
										If IsId(t(i)) Then insCols.Add(t(i).T)
										i += 1
									End While
									sb.Append(" (").Append(String.Join(",", insCols.ConvertAll(AddressOf Q))).Append(")")
								Else
									i -= 1
								End If
							Case "VALUES"
								sb.Append(" VALUES")
								valDepth = -2
							Case Else
								sb.Append(" "c).Append(u)
						End Select
						i += 1
						Continue While
					End If
					If k.K = "w" AndAlso At(t, i + 1).T = "(" Then
						' a function
						If u = "SCOPE_IDENTITY" Then
							' LastId carries over to later batches of the session, where SQL
							' Server's SCOPE_IDENTITY() is NULL in a batch that has inserted no
							' identity value yet.
							sb.Append(" "c).Append(s.LastId)
							i += 3
						Else
							sb.Append(" "c).Append(If(u = "ISNULL", "ifnull", k.T))
							i += 1
						End If
						Continue While
					End If
					' a name: a table (db.dbo.T, dbo.T, or T after FROM ...) with what follows it, or a column
					Dim prev = If(i > 0, Up(t(i - 1)), "")
					Dim pts = Name(t, i)
					Dim p0 = pts(0).ToLowerInvariant, p1 = If(pts.Count > 1, pts(1).ToLowerInvariant, ""), n = 0
					If pts.Count >= 3 AndAlso (p1 = "" OrElse p1 = "dbo" OrElse p1 = "sys") Then
						n = 3
					ElseIf pts.Count >= 2 AndAlso (p0 = "dbo" OrElse p0 = "sys") Then
						n = 2
					ElseIf prev = "FROM" OrElse prev = "JOIN" OrElse prev = "UPDATE" OrElse prev = "DELETE" Then
						n = pts.Count
					End If
					sb.Append(" "c)
					If n > 0 Then
						sb.Append(Q(ObjRef(c, pts.GetRange(0, n)))).Append("."c)
						pts.RemoveRange(0, n - 1)
					End If
					sb.Append(String.Join(".", pts.ConvertAll(Function(x) If(x = "*", x, Q(x)))))
					Continue While
			End Select
			i += 1
		End While
		If top IsNot Nothing Then sb.Append(" LIMIT " & top)
		Return sb.ToString
	End Function

	' A table name: attaches its database, registers its columns; returns the SQLite schema.
	Private Function ObjRef(ByVal c As Ctx, ByVal parts As List(Of String)) As String
		Dim disp = String.Join(".", parts), tb = parts(parts.Count - 1)
		Dim db = If(parts.Count >= 3, parts(parts.Count - 3), "")
		If parts.Count >= 2 AndAlso parts(parts.Count - 2).ToLowerInvariant = "sys" Then Return SysTable(c, tb.ToLowerInvariant, db)
		Dim sc = Schema(c, db, disp)
		Dim ti = TInfo(c, sc, tb)
		If ti Is Nothing Then Throw NoObject(disp)
		For Each ci In ti.Cols
			c.Cols(ci.Name) = ci.Decl
		Next
		Return sc
	End Function

	' sys.databases, sys.sysprocesses and [db].sys.tables as temporary tables.
	Private Function SysTable(ByVal c As Ctx, ByVal kind As String, ByVal db As String) As String
		Dim text = "DROP TABLE IF EXISTS temp." & kind & "; CREATE TEMP TABLE " & kind
		Select Case kind
			Case "databases"
				text &= " (name nvarchar(128) COLLATE NOCASE, database_id int)"
				Dim all = AllDbs()
				For k = 0 To all.Count - 1
					text &= "; INSERT INTO temp.databases VALUES (" & Lit(all(k)) & "," & (k + 1) & ")"
				Next
			' sys.sysprocesses holds only spid and dbid of the open sessions, and sys.tables only
			' name, where SQL Server's views have many more columns.
			Case "sysprocesses"
				text &= " (spid int, dbid int)"
				SyncLock Sessions
					For Each x In Sessions
						text &= "; INSERT INTO temp.sysprocesses VALUES (" & x.Id & "," & DbId(x.Database) & ")"
					Next
				End SyncLock
			Case "tables"
				text &= " (name nvarchar(128) COLLATE NOCASE)"
				If Not IsMaster(If(db = "", c.MainDb, db)) Then
					text &= "; INSERT INTO temp.tables SELECT name FROM " & Q(Schema(c, db, db & ".sys.tables")) &
						".sqlite_master WHERE type = 'table' AND name <> 'sqlite_sequence'"
				End If
			Case Else
				Throw NoObject("sys." & kind)
		End Select
		Sql(c, text).ExecuteNonQuery()
		Return "temp"
	End Function

	' The SQLite schema of a database named in a statement ("main" for the session's own).
	Private Function Schema(ByVal c As Ctx, ByVal db As String, ByVal disp As String) As String
		If db = "" Then Return "main"
		Dim a As String = Nothing
		If c.Aliases.TryGetValue(db, a) Then Return a
		Dim f = DbFile(db)
		If f Is Nothing Then Throw NoObject(disp)
		a = DbName(f)
		Sql(c, "ATTACH DATABASE " & Lit(f) & " AS " & Q(a)).ExecuteNonQuery()
		c.Aliases(db) = a
		Return a
	End Function

	Private Function Open(ByVal s As Session) As Ctx
		Dim c As New Ctx With {.MainDb = "master"}
		Dim f = ":memory:"
		If Not IsMaster(s.Database) Then
			f = DbFile(s.Database)
			If f Is Nothing Then Throw NoDb(s.Database)
			c.MainDb = DbName(f)
			c.Aliases(c.MainDb) = "main"
		End If
		c.Conn = New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = f, .Pooling = False}.ToString)
		c.Conn.Open()
		' db_id gives 0 for an unknown name, where SQL Server's DB_ID gives NULL.
		c.Conn.CreateFunction("db_id", Function(n As String) DbId(n))
		' Any property other than InstanceDefaultDataPath is NULL here, unlike SQL Server, which
		' answers many properties.
		c.Conn.CreateFunction("serverproperty", Function(n As String) If(n.ToLowerInvariant = "instancedefaultdatapath", mFolder, Nothing))
		Return c
	End Function

	Private Shared Function Sql(ByVal c As Ctx, ByVal text As String) As SqliteCommand
		Dim cmd = c.Conn.CreateCommand()
		cmd.CommandText = text
		Return cmd
	End Function

	Private Function TInfo(ByVal c As Ctx, ByVal sc As String, ByVal tb As String) As TableInfo
		Dim ti As TableInfo = Nothing
		If c.Tables.TryGetValue(sc & "." & tb, ti) Then Return ti
		Dim cmd = Sql(c, "SELECT name, sql FROM " & Q(sc) & ".sqlite_master WHERE type = 'table' AND name = " & Lit(tb) & " COLLATE NOCASE")
		Using r = cmd.ExecuteReader()
			If Not r.Read() Then Return Nothing
			Dim m = Regex.Match(r.GetString(1), "CONSTRAINT `([^`]+)` PRIMARY KEY")
			ti = New TableInfo With {.Name = r.GetString(0), .PkName = If(m.Success, m.Groups(1).Value, "PK__" & r.GetString(0))}
		End Using
		cmd.CommandText = "PRAGMA " & Q(sc) & ".table_info(" & Q(ti.Name) & ")"
		Using r = cmd.ExecuteReader()
			While r.Read()
				' only an IDENTITY column is declared INTEGER (see CreateTable)
				Dim decl = r.GetString(2).ToLowerInvariant
				ti.Cols.Add(New ColInfo With {.Name = r.GetString(1), .Decl = decl, .NotNull = r.GetInt64(3) <> 0, .Pk = r.GetInt64(5) > 0, .Ident = decl = "integer"})
			End While
		End Using
		c.Tables(sc & "." & tb) = ti
		Return ti
	End Function

	' The destination of a bulk load ([db].[dbo].[T]); its schema goes to c.InsSchema.
	Private Function BulkTable(ByVal c As Ctx, ByVal table As String) As TableInfo
		Dim parts = Name(Lex(table), 0)
		c.InsSchema = ObjRef(c, parts)
		Return TInfo(c, c.InsSchema, parts(parts.Count - 1))
	End Function

	' ---------------------------------------------------------------- result sets

	Private Function ReadSet(ByVal c As Ctx, ByVal r As SqliteDataReader, ByVal items As List(Of List(Of Tok)), ByVal metaOnly As Boolean) As SqlResultSet
		Dim rs As New SqlResultSet
		Dim n = r.FieldCount
		Dim sch = r.GetSchemaTable()
		Dim known(n) As Boolean
		For i = 0 To n - 1
			Dim sc = sch.Rows(i)("BaseCatalogName").ToString, bc = sch.Rows(i)("BaseColumnName").ToString
			Dim ti = If(sc = "", Nothing, TInfo(c, sc, sch.Rows(i)("BaseTableName").ToString))
			Dim ci = If(ti Is Nothing, Nothing, ti.Cols.Find(Function(x) String.Equals(x.Name, bc, StringComparison.OrdinalIgnoreCase)))
			Dim col As New SqlColumn
			If ci IsNot Nothing Then
				col = ColumnOf(c, sc, ti, ci)
				known(i) = True
			ElseIf items.Count = n AndAlso ItemType(c, items(i)) IsNot Nothing Then
				SetType(col, ItemType(c, items(i)))
				known(i) = True
			End If
			col.Name = r.GetName(i)
			' SQL Server gives an expression without an alias no name
			If ci Is Nothing AndAlso items.Count = n AndAlso Not IsId(At(items(i), items(i).Count - 1)) Then col.Name = ""
			rs.Columns.Add(col)
		Next
		Dim raw As New List(Of Object())
		While Not metaOnly AndAlso r.Read()
			Dim v(n - 1) As Object
			r.GetValues(v)
			raw.Add(v)
		End While
		For i = 0 To n - 1
			If Not known(i) Then Infer(rs.Columns(i), raw, i)
		Next
		For Each v In raw
			For i = 0 To n - 1
				v(i) = ToNet(v(i), rs.Columns(i))
			Next
			rs.Rows.Add(v)
		Next
		Return rs
	End Function

	Private Function ColumnOf(ByVal c As Ctx, ByVal sc As String, ByVal ti As TableInfo, ByVal ci As ColInfo) As SqlColumn
		Dim col As New SqlColumn With {.Name = ci.Name, .IsKey = ci.Pk, .Nullable = Not (ci.NotNull OrElse ci.Pk)}
		SetType(col, ci.Decl)
		If sc <> "temp" Then
			col.BaseTable = If(sc = "main", c.MainDb, sc) & ".dbo." & ti.Name
			col.BaseColumn = ci.Name
		End If
		Return col
	End Function

	' The select list of a SELECT, item by item.
	Private Shared Function SelItems(ByVal t As List(Of Tok)) As List(Of List(Of Tok))
		Dim i = 1, d = 0
		If Up(At(t, i)) = "DISTINCT" Then i += 1
		If Up(At(t, i)) = "TOP" Then i += 2
		Dim res As New List(Of List(Of Tok)) From {New List(Of Tok)}
		While i < t.Count AndAlso Not (d = 0 AndAlso Up(t(i)) = "FROM")
			If Op(t(i), "(") Then d += 1
			If Op(t(i), ")") Then d -= 1
			If d = 0 AndAlso Op(t(i), ",") Then res.Add(New List(Of Tok)) Else res(res.Count - 1).Add(t(i))
			i += 1
		End While
		Return res
	End Function

	' The declared type of an expression column when it can be told: SCOPE_IDENTITY(), MAX or ISNULL of a column.
	Private Shared Function ItemType(ByVal c As Ctx, ByVal item As List(Of Tok)) As String
		Dim f = Up(At(item, 0)), d As String = Nothing
		If f = "SCOPE_IDENTITY" Then Return "decimal(38,0)"
		If (f = "MAX" OrElse f = "ISNULL") AndAlso Op(At(item, 1), "(") Then
			Dim p = Name(item, 2)
			If p.Count > 0 AndAlso c.Cols.TryGetValue(p(p.Count - 1), d) Then Return d
		End If
		Return Nothing
	End Function

	' The type of a column that is no table's from its values.
	Private Shared Sub Infer(ByVal col As SqlColumn, ByVal raw As List(Of Object()), ByVal i As Integer)
		Dim kind = "int", len = 1
		For Each r In raw
			Dim v = r(i)
			If TypeOf v Is Long AndAlso (CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue) AndAlso kind = "int" Then kind = "bigint"
			If TypeOf v Is Double AndAlso kind.EndsWith("int") Then kind = "float"
			If TypeOf v Is String Then kind = "nvarchar" : len = Math.Max(len, CStr(v).Length)
			If TypeOf v Is Byte() Then kind = "varbinary" : len = Math.Max(len, CType(v, Byte()).Length)
		Next
		If kind = "nvarchar" Then kind &= If(len > 4000, "(-1)", "(4000)")
		If kind = "varbinary" Then kind &= If(len > 8000, "(-1)", "(8000)")
		SetType(col, kind)
	End Sub

	' A declared T-SQL type (as kept in the SQLite schema) into the column's type fields.
	Private Shared Sub SetType(ByVal c As SqlColumn, ByVal decl As String)
		Dim d = decl.Replace(" ", ""), a = ""
		Dim p = d.IndexOf("("c)
		If p >= 0 Then a = d.Substring(p + 1).TrimEnd(")"c) : d = d.Substring(0, p)
		Dim args = a.Split(","c)
		If a <> "" Then c.MaxLength = CInt(args(0))
		c.SqlType = d
		Select Case d
			Case "integer"
				c.SqlType = "int" : c.IsIdentity = True
			Case "text", "ntext", "image"
				c.MaxLength = -1
			Case "decimal"
				c.Precision = CByte(If(a = "", 18, c.MaxLength))
				c.Scale = CByte(If(args.Length > 1, CInt(args(1)), 0))
			Case "int", "bigint", "tinyint", "bit", "real", "float", "uniqueidentifier", "datetime", "varchar", "nvarchar", "binary", "varbinary"
			Case Else
				c.SqlType = "nvarchar" : c.MaxLength = 4000
		End Select
	End Sub

	' ---------------------------------------------------------------- values

	' A parameter's .NET value into what is stored.
	Private Shared Function Bind(ByVal v As Object) As Object
		If v Is Nothing Then Return DBNull.Value
		If TypeOf v Is Guid Then Return v.ToString
		If TypeOf v Is DateTime Then Return DtText(CDate(v))
		If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return CDbl(v)
		Return v
	End Function

	' A stored value into the .NET type of its column.
	Private Shared Function ToNet(ByVal v As Object, ByVal c As SqlColumn) As Object
		If IsDBNull(v) Then Return v
		Select Case c.SqlType
			Case "int" : Return Convert.ToInt32(v, Inv)
			Case "bigint" : Return Convert.ToInt64(v, Inv)
			Case "tinyint" : Return Convert.ToByte(v, Inv)
			Case "real" : Return Convert.ToSingle(v, Inv)
			Case "float" : Return Convert.ToDouble(v, Inv)
			Case "decimal" : Return Math.Round(Convert.ToDecimal(v, Inv), c.Scale)
			Case "uniqueidentifier" : Return Guid.Parse(CStr(v))
			Case "datetime" : Return DtQ(ParseDt(CStr(v)))
			Case "bit"
				Dim b = Convert.ToString(v, Inv).Trim.ToLowerInvariant
				Return b = "true" OrElse b = "1"
			Case "varbinary", "binary", "image"
				If TypeOf v Is Byte() Then Return v
				Return Encoding.UTF8.GetBytes(Convert.ToString(v, Inv))
		End Select
		If TypeOf v Is Byte() Then Return Encoding.UTF8.GetString(CType(v, Byte()))
		Return Convert.ToString(v, Inv)
	End Function

	' SQL Server keeps datetime in 1/300 s steps.
	Private Shared Function DtQ(ByVal d As DateTime) As DateTime
		Return d.Date.AddTicks(CLng(Math.Round(Math.Round(d.TimeOfDay.Ticks * 3 / 100000.0) * 100000 / 3)))
	End Function

	Private Shared Function DtText(ByVal d As DateTime) As String
		Return DtQ(d).ToString("yyyy-MM-dd HH:mm:ss.fff", Inv)
	End Function

	Private Shared Function ParseDt(ByVal s As String) As DateTime
		Dim d As DateTime
		If DateTime.TryParse(s, Inv, DateTimeStyles.None, d) Then Return d
		' VC_Restore's "yyyy/MM/dd HH:mm:sstt": a 24-hour time with AM/PM after it
		Return DateTime.Parse(s.Trim.TrimEnd("A"c, "P"c, "M"c), Inv)
	End Function

	' A string literal as the column it is put into or compared with stores it (bit 0/1, datetime text).
	Private Shared Function LitFor(ByVal c As Ctx, ByVal col As String, ByVal v As String) As String
		Dim d As String = Nothing, w = v.Trim.ToLowerInvariant
		If col IsNot Nothing AndAlso c.Cols.TryGetValue(col, d) Then
			If d = "bit" AndAlso (w = "true" OrElse w = "false") Then Return If(w = "true", "1", "0")
			If d = "datetime" Then
				Try
					Return Lit(DtText(ParseDt(v)))
				Catch ex As FormatException
				End Try
			End If
		End If
		Return Lit(v)
	End Function

	' ---------------------------------------------------------------- DDL and server

	Private Function CreateTable(ByVal s As Session, ByVal t As List(Of Tok)) As SqlOutcome
		Dim i = 2
		Dim parts = Name(t, i)
		Dim tb = parts(parts.Count - 1)
		' the items between the parentheses, split at top-level commas
		Dim items As New List(Of List(Of Tok)), d = 0
		For j = i To t.Count - 1
			If Op(t(j), ")") Then d -= 1
			If d = 0 AndAlso Op(t(j), "(") OrElse d = 1 AndAlso Op(t(j), ",") Then
				items.Add(New List(Of Tok))
			ElseIf d > 0 Then
				items(items.Count - 1).Add(t(j))
			End If
			If Op(t(j), "(") Then d += 1
		Next
		Dim cols As New List(Of String()) ' name, type, "1" when NOT NULL, default
		Dim pkName = "PK__" & tb, ident As String = Nothing, pk As New List(Of String)
		For Each it In items
			If Up(it(0)) = "CONSTRAINT" OrElse Up(it(0)) = "PRIMARY" Then
				' [CONSTRAINT name] PRIMARY KEY [CLUSTERED] (columns)
				If Up(it(0)) = "CONSTRAINT" Then pkName = it(1).T
				pk = it.Skip(it.FindIndex(Function(x) Op(x, "("))).Where(AddressOf IsId).Select(Function(x) x.T).ToList()
				Continue For
			End If
			Dim col() As String = {it(0).T, At(it, 1).T.ToLowerInvariant, "", ""}
			Dim j = 2
			If Op(At(it, j), "(") Then
				' the size: (50), (18, 2), (max) kept as (-1): SQLite takes only numbers there
				col(1) &= "("
				j += 1
				While j < it.Count AndAlso Not Op(it(j), ")")
					col(1) &= it(j).T.ToLowerInvariant.Replace("max", "-1")
					j += 1
				End While
				col(1) &= ")"
			End If
			If col(1) = "integer" Then col(1) = "int"
			While j < it.Count
				Select Case Up(it(j))
					Case "NOT" : col(2) = "1"
					' The seed and increment after IDENTITY are skipped, so numbering starts at 1
					' and steps by 1 through SQLite's AUTOINCREMENT, unlike SQL Server, which
					' honours IDENTITY(seed, increment).
					Case "IDENTITY" : ident = col(0)
					Case "PRIMARY" : pk = New List(Of String) From {col(0)}
					Case "DEFAULT"
						' ((0)) or ('')
						Dim dd = 0
						Do
							j += 1
							If Op(At(it, j), "(") Then dd += 1
							If Op(At(it, j), ")") Then dd -= 1
							col(3) &= If(At(it, j).K = "s", Lit(it(j).T), At(it, j).T)
						Loop While dd > 0 AndAlso j < it.Count
				End Select
				j += 1
			End While
			cols.Add(col)
		Next
		Return OnDb(s, Function(c)
			Dim sc = Schema(c, If(parts.Count >= 3, parts(parts.Count - 3), ""), String.Join(".", parts))
			If TInfo(c, sc, tb) IsNot Nothing Then Throw New SqlServerError(2714, "There is already an object named '" & tb & "' in the database.")
			Dim defs As New List(Of String)
			For Each col In cols
				Dim isPk = pk.Exists(Function(x) String.Equals(x, col(0), StringComparison.OrdinalIgnoreCase))
				' An IDENTITY column that is not the table's sole key becomes a plain int without
				' automatic numbering, whereas SQL Server numbers an IDENTITY column whatever the
				' key.
				If col(0) = ident AndAlso (pk.Count = 0 OrElse pk.Count = 1 AndAlso isPk) Then
					' IDENTITY: SQLite's autoincrement key (the only column declared INTEGER)
					defs.Add(Q(col(0)) & " INTEGER CONSTRAINT " & Q(pkName) & " PRIMARY KEY AUTOINCREMENT")
					pk.Clear()
				Else
					Dim texty = col(1).Contains("char") OrElse col(1).Contains("text") OrElse col(1) = "uniqueidentifier"
					defs.Add(Q(col(0)) & " " & col(1) & If(col(2) = "1" OrElse isPk, " NOT NULL", "") &
						If(col(3) <> "", " DEFAULT (" & col(3) & ")", "") & If(texty, " COLLATE NOCASE", ""))
				End If
			Next
			If pk.Count > 0 Then defs.Add("CONSTRAINT " & Q(pkName) & " PRIMARY KEY (" & String.Join(",", pk.ConvertAll(AddressOf Q)) & ")")
			Sql(c, "CREATE TABLE " & Q(sc) & "." & Q(tb) & " (" & String.Join(", ", defs) & ")").ExecuteNonQuery()
			Return New SqlOutcome
		End Function)
	End Function

	Private Function DropTable(ByVal s As Session, ByVal t As List(Of Tok)) As SqlOutcome
		Dim parts = Name(t, 2)
		Return OnDb(s, Function(c)
			Try
				Dim sc = ObjRef(c, parts)
				Sql(c, "DROP TABLE " & Q(sc) & "." & Q(parts(parts.Count - 1))).ExecuteNonQuery()
			Catch ex As SqlServerError
				Throw New SqlServerError(3701, "Cannot drop the table '" & String.Join(".", parts) & "', because it does not exist or you do not have permission.")
			End Try
			Return New SqlOutcome
		End Function)
	End Function

	' An empty file is an empty SQLite database.
	Private Function CreateDb(ByVal name As String) As SqlOutcome
		If DatabaseExists(name) Then Throw New SqlServerError(1801, "Database '" & name & "' already exists. Choose a different database name.")
		File.Create(Path.Combine(mFolder, name & ".mdf")).Dispose()
		Return New SqlOutcome
	End Function

	Private Function DropDb(ByVal name As String) As SqlOutcome
		Dim f = DbFile(name)
		If f Is Nothing Then Throw New SqlServerError(3701, "Cannot drop the database '" & name & "', because it does not exist or you do not have permission.")
		' The file is deleted even while other sessions use the database, where SQL Server refuses
		' to drop a database in use.
		File.Delete(f)
		Return New SqlOutcome
	End Function

	' BACKUP DATABASE x TO DISK = @file and RESTORE DATABASE x FROM DISK = @file as file copies;
	' a relative file is in the data folder.
	Private Function BackupRestore(ByVal t As List(Of Tok), ByVal ps As List(Of SqlParam)) As SqlOutcome
		Dim name = At(t, 2).T, f = DbFile(name)
		Dim dev = Path.Combine(mFolder, CStr(Val(t(t.FindIndex(Function(x) Up(x) = "DISK") + 2), ps)).Replace("\"c, "/"c))
		If Up(t(0)) = "RESTORE" Then
			' RESTORE overwrites an existing database whether or not WITH REPLACE was given,
			' whereas SQL Server refuses without REPLACE to overwrite an existing database the
			' backup was not taken from.
			File.Copy(dev, If(f, Path.Combine(mFolder, name & ".mdf")), True)
		ElseIf f Is Nothing Then
			Throw NoDb(name)
		Else
			File.Copy(f, dev, True)
		End If
		Return New SqlOutcome
	End Function

	Private Function RunProc(ByVal s As Session, ByVal name As String, ByVal db As String, ByVal args As List(Of Object)) As SqlOutcome
		If name = "sp_detach_db" Then
			Dim f = DbFile(CStr(args(0)))
			If f Is Nothing Then Throw NoDb(CStr(args(0)))
			File.Delete(f & ".detached")
			File.Move(f, f & ".detached")
			Return New SqlOutcome
		End If
		' Only these two procedures exist here; any other name, including procedures SQL Server
		' ships, fails with error 2812.
		If name <> "sp_tablecollations_100" Then Throw New SqlServerError(2812, "Could not find stored procedure '" & name & "'.")
		' SqlBulkCopy reads the collations of the destination's columns
		Return OnDb(s, Function(c)
			Dim ti = BulkTable(c, If(db = "", "", "[" & db.Replace("]", "]]") & "].") & CStr(args(0)))
			Dim rs As New SqlResultSet
			rs.Columns.Add(New SqlColumn With {.Name = "colid", .SqlType = "int"})
			rs.Columns.Add(New SqlColumn With {.Name = "name"})
			rs.Columns.Add(New SqlColumn With {.Name = "tds_collation_100", .SqlType = "binary", .MaxLength = 5})
			rs.Columns.Add(New SqlColumn With {.Name = "collation_100"})
			For k = 0 To ti.Cols.Count - 1
				Dim texty = ti.Cols(k).Decl.Contains("char") OrElse ti.Cols(k).Decl.Contains("text")
				rs.Rows.Add({k + 1, ti.Cols(k).Name, If(texty, New Byte() {9, 4, &HD0, 0, &H34}, CObj(DBNull.Value)),
					If(texty, "SQL_Latin1_General_CP1_CI_AS", CObj(DBNull.Value))})
			Next
			Return New SqlOutcome With {.ResultSet = rs, .RowCount = rs.Rows.Count}
		End Function)
	End Function

	Private Sub Kill(ByVal id As Integer)
		Dim target As Session
		SyncLock Sessions
			target = Sessions.Find(Function(x) x.Id = id)
			Sessions.Remove(target)
		End SyncLock
		target?.Kill?.Invoke()
	End Sub

	' ---------------------------------------------------------------- databases

	Private Function DbFile(ByVal name As String) As String
		Return Directory.GetFiles(mFolder, "*.mdf").FirstOrDefault(Function(f) String.Equals(DbName(f), name, StringComparison.OrdinalIgnoreCase))
	End Function

	Private Shared Function DbName(ByVal f As String) As String
		Return Path.GetFileNameWithoutExtension(f)
	End Function

	' master first, then the .mdf files by name; database ids follow this order.
	Private Function AllDbs() As List(Of String)
		Dim l = Directory.GetFiles(mFolder, "*.mdf").Select(AddressOf DbName).OrderBy(Function(x) x, StringComparer.OrdinalIgnoreCase).ToList()
		' master is id 1 and the other databases follow by name, so ids shift when a database is
		' created or dropped. In SQL Server, master, tempdb, model and msdb hold 1 to 4, and an id
		' stays with its database.
		l.Insert(0, "master")
		Return l
	End Function

	' 0 when there is no such database.
	Private Function DbId(ByVal name As String) As Integer
		Return AllDbs().FindIndex(Function(x) String.Equals(x, name, StringComparison.OrdinalIgnoreCase)) + 1
	End Function

	Private Shared Function IsMaster(ByVal n As String) As Boolean
		Return String.IsNullOrEmpty(n) OrElse String.Equals(n, "master", StringComparison.OrdinalIgnoreCase)
	End Function

	' ---------------------------------------------------------------- errors

	Private Shared Function Syntax(ByVal near As String) As SqlServerError
		Return New SqlServerError(102, "Incorrect syntax near '" & near & "'.")
	End Function

	Private Shared Function NoDb(ByVal n As String) As SqlServerError
		Return New SqlServerError(911, "Database '" & n & "' does not exist. Make sure that the name is entered correctly.")
	End Function

	Private Shared Function NoObject(ByVal n As String) As SqlServerError
		Return New SqlServerError(208, "Invalid object name '" & n & "'.")
	End Function

	' SQLite's duplicate key error into SQL Server's; any other keeps SQLite's message.
	Private Shared Function Map(ByVal c As Ctx, ByVal ex As SqliteException) As SqlServerError
		Dim m = Regex.Match(ex.Message, "UNIQUE constraint failed: ([^.']+)\.")
		' Only a UNIQUE failure is mapped, to 2627; a NOT NULL failure keeps number 50000 here,
		' where SQL Server answers 515.
		If Not m.Success Then Return New SqlServerError(50000, ex.Message)
		Dim tb = m.Groups(1).Value
		Dim ti = c.Tables.Values.FirstOrDefault(Function(x) String.Equals(x.Name, tb, StringComparison.OrdinalIgnoreCase))
		Return New SqlServerError(2627, "Violation of PRIMARY KEY constraint '" & If(ti Is Nothing, "PK__" & tb, ti.PkName) &
			"'. Cannot insert duplicate key in object 'dbo." & tb & "'.")
	End Function

	' ---------------------------------------------------------------- lexing

	Private Shared Function Lex(ByVal s As String) As List(Of Tok)
		Dim r As New List(Of Tok), i = 0
		While i < s.Length
			Dim c = s(i), st = i
			If Char.IsWhiteSpace(c) Then
				i += 1
			ElseIf c = "'"c OrElse (c = "N"c OrElse c = "n"c) AndAlso i + 1 < s.Length AndAlso s(i + 1) = "'"c Then
				r.Add(New Tok("s"c, Quoted(s, If(c = "'"c, i, i + 1), "'"c, i)))
			ElseIf c = "["c Then
				r.Add(New Tok("q"c, Quoted(s, i, "]"c, i)))
			ElseIf Char.IsDigit(c) Then
				While i < s.Length AndAlso (Char.IsDigit(s(i)) OrElse s(i) = "."c) : i += 1 : End While
				r.Add(New Tok("n"c, s.Substring(st, i - st)))
			ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "@"c Then
				i += 1
				While i < s.Length AndAlso (Char.IsLetterOrDigit(s(i)) OrElse "_#$@".IndexOf(s(i)) >= 0) : i += 1 : End While
				r.Add(New Tok(If(c = "@"c, "v"c, "w"c), s.Substring(st, i - st)))
			Else
				Dim two = If(i + 1 < s.Length, s.Substring(i, 2), "")
				Dim n = If(two = "<>" OrElse two = "<=" OrElse two = ">=" OrElse two = "!=", 2, 1)
				r.Add(New Tok("o"c, s.Substring(i, n)))
				i += n
			End If
		End While
		Return r
	End Function

	' A quoted run starting at s(i) (the opening quote), the closing quote doubled inside.
	Private Shared Function Quoted(ByVal s As String, ByVal i As Integer, ByVal close As Char, ByRef after As Integer) As String
		Dim sb As New StringBuilder
		i += 1
		While i < s.Length AndAlso (s(i) <> close OrElse i + 1 < s.Length AndAlso s(i + 1) = close)
			If s(i) = close Then i += 1
			sb.Append(s(i))
			i += 1
		End While
		after = i + 1
		Return sb.ToString
	End Function

	' A batch into statements: at ";" and where a statement keyword starts a new one
	' (except INSERT ... SELECT and UPDATE ... SET).
	Private Shared Function SplitBatch(ByVal toks As List(Of Tok)) As List(Of List(Of Tok))
		Dim res As New List(Of List(Of Tok)), cur As New List(Of Tok)
		Dim d = 0, values = False
		For Each t In toks
			If Op(t, "(") Then d += 1
			If Op(t, ")") Then d -= 1
			Dim u = Up(t), f = Up(At(cur, 0))
			Dim begins = Starts.Contains(u) AndAlso Not (u = "SELECT" AndAlso f = "INSERT" AndAlso Not values OrElse u = "SET" AndAlso f = "UPDATE")
			If d = 0 AndAlso (Op(t, ";") OrElse begins) AndAlso cur.Count > 0 Then
				res.Add(cur)
				cur = New List(Of Tok)
				values = False
			End If
			If d = 0 AndAlso u = "VALUES" Then values = True
			If Not Op(t, ";") Then cur.Add(t)
		Next
		If cur.Count > 0 Then res.Add(cur)
		Return res
	End Function

	' A multipart name (a.b.c, a..c, [a].[b], t.*) from t(i); i moves past it.
	Private Shared Function Name(ByVal t As List(Of Tok), ByRef i As Integer) As List(Of String)
		Dim parts As New List(Of String)
		If Not IsId(At(t, i)) Then Return parts
		parts.Add(t(i).T)
		i += 1
		While Op(At(t, i), ".")
			If Op(At(t, i + 1), ".") Then
				parts.Add("") : i += 1
			ElseIf IsId(At(t, i + 1)) OrElse Op(At(t, i + 1), "*") Then
				parts.Add(t(i + 1).T) : i += 2
			Else
				Exit While
			End If
		End While
		Return parts
	End Function

	Private Shared Function At(ByVal t As List(Of Tok), ByVal i As Integer) As Tok
		Return If(i >= 0 AndAlso i < t.Count, t(i), New Tok("e"c, ""))
	End Function

	Private Shared Function Up(ByVal t As Tok) As String
		Return If(t.K = "w", t.T.ToUpperInvariant, "")
	End Function

	Private Shared Function Op(ByVal t As Tok, ByVal text As String) As Boolean
		Return t.K = "o" AndAlso t.T = text
	End Function

	Private Shared Function IsId(ByVal t As Tok) As Boolean
		Return t.K = "q" OrElse t.K = "w" AndAlso Not Keywords.Contains(t.T.ToUpperInvariant)
	End Function

	Private Shared Function IsCmp(ByVal t As Tok) As Boolean
		Return t.K = "o" AndAlso Array.IndexOf({"=", "<>", "!=", "<", ">", "<=", ">="}, t.T) >= 0
	End Function

	' The value of a literal or @parameter token.
	Private Shared Function Val(ByVal t As Tok, ByVal ps As List(Of SqlParam)) As Object
		If t.K <> "v" Then Return t.T
		Return ps.Find(Function(x) String.Equals(x.Name.TrimStart("@"c), t.T.TrimStart("@"c), StringComparison.OrdinalIgnoreCase)).Value
	End Function

	Private Shared Function Q(ByVal n As String) As String
		Return "`" & n.Replace("`", "``") & "`"
	End Function

	Private Shared Function Lit(ByVal v As String) As String
		Return "'" & v.Replace("'", "''") & "'"
	End Function
End Class
