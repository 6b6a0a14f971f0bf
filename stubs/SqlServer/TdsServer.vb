' SQL Server stand-in (stands in for Microsoft SQL Server): the TDS 7.4 front end that Mono's
' System.Data.SqlClient talks to (PRELOGIN, LOGIN7, SQL batches, RPCs, bulk load, attention).
' One thread per connection; the statements go to Engine (Engine.vb).
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>TYPE_INFO of a parameter or a bulk-load column.</summary>
Friend Class TypeInf
	Public T As Byte, Len As Integer, Scale As Byte
End Class

Public Class TdsConnection
	Private Shared ReadOnly Ansi As Encoding
	''' <summary>
	''' Every character column and the login's collation change report this one fixed collation,
	''' whereas SQL Server reports the collation of each database or column.
	''' </summary>
	Private Shared ReadOnly Coll As Byte() = {9, 4, &HD0, 0, &H34} ' SQL_Latin1_General_CP1_CI_AS
	Private ReadOnly Client As TcpClient
	Private ReadOnly Net As NetworkStream
	Private ReadOnly Eng As Engine
	Private ReadOnly Out As New MemoryStream
	Private ReadOnly W As New BinaryWriter(Out)
	Private Sess As Session
	Private PacketSize As Integer = 4096
	Private InitialDb, Announced As String

	Shared Sub New()
		Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
		Ansi = Encoding.GetEncoding(1252)
	End Sub

	Public Sub New(ByVal c As TcpClient, ByVal eng As Engine)
		Client = c
		Net = c.GetStream()
		Me.Eng = eng
	End Sub

	Public Sub Serve()
		Try
			Do
				Dim type, status As Integer
				Dim m = ReadMessage(type, status)
				If m Is Nothing Then Exit Do
				If Sess IsNot Nothing AndAlso (status And &H18) <> 0 Then
					' reset of a pooled connection: back to the login's database
					Sess.Database = InitialDb
					Announced = InitialDb
				End If
				Select Case type
					Case &H12 ' PRELOGIN: version 11.0, encryption not supported
						W.Write(New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF,
							11, 0, 12, 56, 0, 0, 2, 0, 0, 0, 0, 0, 0})
						Flush()
					Case &H10
						If Not Login(m) Then Exit Do
					Case 1
						Batch(m)
					Case 3
						Rpc(m)
					Case 6 ' attention
						Done(&HFD, &H20, 0, 0)
						Flush()
				End Select
			Loop
		Catch ex As Exception
		Finally
			If Sess IsNot Nothing Then Eng.CloseSession(Sess)
			Client.Close()
		End Try
	End Sub

	Private Sub KillMe()
		Try
			Client.Client.Shutdown(SocketShutdown.Both)
			Client.Close()
		Catch
		End Try
	End Sub

	' ---- packets ----
	Private Function ReadMessage(ByRef type As Integer, ByRef status As Integer) As Byte()
		Dim ms As New MemoryStream, h(7) As Byte
		status = 0
		Do
			If Not ReadFull(h) Then Return Nothing
			type = h(0)
			status = status Or h(1)
			Dim d(h(2) * 256 + h(3) - 9) As Byte
			If Not ReadFull(d) Then Return Nothing
			ms.Write(d, 0, d.Length)
		Loop Until (h(1) And 1) = 1
		Return ms.ToArray()
	End Function

	Private Function ReadFull(ByVal b As Byte()) As Boolean
		Dim p = 0
		While p < b.Length
			Dim n = Net.Read(b, p, b.Length - p)
			If n <= 0 Then Return False
			p += n
		End While
		Return True
	End Function

	Private Sub Flush()
		W.Flush()
		Dim data = Out.ToArray(), pos = 0, id = 1, spid = If(Sess Is Nothing, 0, Sess.Id)
		Out.SetLength(0)
		Do
			Dim n = Math.Min(PacketSize - 8, data.Length - pos)
			Dim p(n + 7) As Byte
			p(0) = 4
			p(1) = If(pos + n >= data.Length, 1, 0)
			p(2) = CByte((n + 8) >> 8)
			p(3) = CByte((n + 8) And 255)
			p(4) = CByte((spid >> 8) And 255)
			p(5) = CByte(spid And 255)
			p(6) = CByte(id And 255)
			Array.Copy(data, pos, p, 8, n)
			Net.Write(p, 0, p.Length)
			pos += n
			id += 1
		Loop While pos < data.Length
	End Sub

	' ---- token helpers ----
	Private Shared Function Cat(ByVal ParamArray ps() As Object) As Byte()
		Dim ms As New MemoryStream, bw As New BinaryWriter(ms)
		For Each p In ps
			bw.Write(p)
		Next
		bw.Flush()
		Return ms.ToArray()
	End Function

	Private Shared Function BV(ByVal s As String) As Byte()
		Return Cat(CByte(s.Length), Encoding.Unicode.GetBytes(s))
	End Function

	Private Shared Function UV(ByVal s As String) As Byte()
		Return Cat(CUShort(s.Length), Encoding.Unicode.GetBytes(s))
	End Function

	Private Sub Tok(ByVal t As Byte, ByVal body As Byte())
		W.Write(t)
		W.Write(CUShort(body.Length))
		W.Write(body)
	End Sub

	Private Sub Done(ByVal tok As Byte, ByVal status As Integer, ByVal cmd As Integer, ByVal count As Long)
		W.Write(tok)
		W.Write(CUShort(status))
		W.Write(CUShort(cmd))
		W.Write(count)
	End Sub

	' An ERROR token (state 1, class 16), then DONE with the error flag.
	Private Sub Fail(ByVal ex As Exception, ByVal doneToken As Byte)
		Dim e = If(TryCast(ex, SqlServerError), New SqlServerError(50000, ex.Message))
		Tok(&HAA, Cat(e.Number, CByte(1), CByte(16), UV(e.Message), BV(""), BV(""), 1))
		Done(doneToken, 2, 0, 0)
	End Sub

	Private Sub EnvDb()
		If Sess.Database <> Announced Then
			Tok(&HE3, Cat(CByte(1), BV(Sess.Database), BV(Announced)))
			Announced = Sess.Database
		End If
	End Sub

	' ---- login ----
	Private Shared Function LStr(ByVal m As Byte(), ByVal off As Integer) As String
		Return Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, off), BitConverter.ToUInt16(m, off + 2) * 2)
	End Function

	''' <summary>
	''' Unlike SQL Server, which checks the login name and password, this stub reads neither and
	''' accepts any SQL login, while an integrated (SSPI) login is always refused with error 18452.
	''' </summary>
	Private Function Login(ByVal m As Byte()) As Boolean
		Dim db = LStr(m, 68)
		If db = "" Then db = "master"
		Dim e As SqlServerError = Nothing
		If (m(25) And &H80) <> 0 OrElse BitConverter.ToUInt16(m, 80) > 0 Then
			e = New SqlServerError(18452, "Login failed. The login is from an untrusted domain and cannot be used with Windows authentication.")
		ElseIf Not Eng.DatabaseExists(db) Then
			e = New SqlServerError(4060, "Cannot open database """ & db & """ requested by the login. The login failed.")
		End If
		If e IsNot Nothing Then
			Fail(e, &HFD)
			Flush()
			Return False
		End If
		Sess = New Session With {.Database = db, .Kill = AddressOf KillMe}
		Eng.OpenSession(Sess)
		InitialDb = db
		Announced = db
		Dim size = BitConverter.ToInt32(m, 8)
		If size < 512 OrElse size > 32767 Then size = 4096
		Tok(&HE3, Cat(CByte(1), BV(db), BV("master")))
		Tok(&HE3, Cat(CByte(7), CByte(5), Coll, CByte(0)))
		Tok(&HAD, Cat(CByte(1), New Byte() {&H74, 0, 0, 4}, BV("Microsoft SQL Server"), New Byte() {11, 0, 12, 56}))
		Tok(&HE3, Cat(CByte(4), BV(size.ToString()), BV("4096")))
		Done(&HFD, 0, 0, 0)
		Flush()
		PacketSize = size
		Return True
	End Function

	' ---- requests ----
	Private Sub Batch(ByVal m As Byte())
		Dim h = BitConverter.ToInt32(m, 0)
		Dim sql = Encoding.Unicode.GetString(m, h, m.Length - h)
		If Regex.IsMatch(sql, "^\s*insert\s+bulk\s", RegexOptions.IgnoreCase) Then
			BulkLoad(sql)
		Else
			Answer(Function() Eng.Execute(Sess, sql, New List(Of SqlParam)), sql, False, False)
			Flush()
		End If
	End Sub

	Private Sub Rpc(ByVal m As Byte())
		Dim r As New BinaryReader(New MemoryStream(m)), last = False
		r.BaseStream.Position = r.ReadInt32()
		Do
			Dim name As String, ps As New List(Of SqlParam)
			Try
				Dim n As Integer = r.ReadUInt16()
				If n = &HFFFF Then
					' Only procedure ID 10 is taken as sp_executesql, and any other ID becomes the
					' name sp_proc, whereas SQL Server runs each of its numbered system
					' procedures, such as sp_prepare or sp_execute.
					name = If(r.ReadUInt16() = 10, "sp_executesql", "sp_proc")
				Else
					name = Encoding.Unicode.GetString(r.ReadBytes(n * 2))
				End If
				r.ReadUInt16()
				Do While r.BaseStream.Position < m.Length AndAlso m(CInt(r.BaseStream.Position)) < &H80
					Dim p As New SqlParam With {.Name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))}
					' The parameter's status flags are skipped, so an output parameter is handled
					' like an input one and no RETURNVALUE token is ever sent back, where SQL
					' Server returns its value.
					r.ReadByte()
					p.Value = ReadValue(r, ReadType(r, False), False)
					ps.Add(p)
				Loop
			Catch ex As Exception
				Fail(ex, &HFE)
				Exit Do
			End Try
			last = r.BaseStream.Position >= m.Length
			If Not last Then r.ReadByte()
			If name.ToLowerInvariant().EndsWith("sp_executesql") Then
				' @stmt, @params (the declarations), then the parameters themselves
				Dim stmt = CStr(ps(0).Value), rest = ps.GetRange(Math.Min(2, ps.Count), Math.Max(0, ps.Count - 2))
				Answer(Function() Eng.Execute(Sess, stmt, rest), stmt, True, Not last)
			Else
				Answer(Function() Eng.CallProcedure(Sess, name, ps), "", True, Not last)
			End If
		Loop Until last
		Flush()
	End Sub

	''' <summary>Runs one batch or RPC and writes its answer, or only its error.</summary>
	Private Sub Answer(ByVal run As Func(Of List(Of SqlOutcome)), ByVal sql As String, ByVal proc As Boolean, ByVal more As Boolean)
		W.Flush()
		Dim start = Out.Length, ann = Announced
		Try
			Dim outs = run()
			' SqlClient asks for key info with "SET NO_BROWSETABLE ON" before the select, in the same request
			Dim keyInfo = Regex.IsMatch(sql, "NO_BROWSETABLE\s+ON", RegexOptions.IgnoreCase)
			EnvDb()
			For Each o In outs
				Outcome(o, If(proc, &HFF, &HFD), keyInfo)
			Next
			' The return status is always 0 here, while SQL Server sends the value the procedure
			' returned.
			If proc Then W.Write(CByte(&H79)) : W.Write(0)
			Done(If(proc, &HFE, &HFD), If(more, 1, 0), 0, 0)
		Catch ex As Exception
			W.Flush()
			Out.SetLength(start)
			Announced = ann
			EnvDb()
			Fail(ex, If(proc, &HFE, &HFD))
		End Try
	End Sub

	Private Sub BulkLoad(ByVal sql As String)
		Dim table = Regex.Match(sql, "^\s*insert\s+bulk\s+(.+?)\s*\(", RegexOptions.IgnoreCase Or RegexOptions.Singleline).Groups(1).Value
		Dim dest As List(Of SqlColumn)
		Try
			dest = Eng.BulkColumns(Sess, table)
		Catch ex As Exception
			Fail(ex, &HFD)
			Flush()
			Return
		End Try
		Done(&HFD, 0, 0, 0)
		Flush()
		Dim type, status As Integer
		Dim m = ReadMessage(type, status)
		If m Is Nothing Then Throw New IOException()
		If type <> 7 Then
			' attention (the client gave up): no load
			Done(&HFD, If(type = 6, &H20, 2), 0, 0)
			Flush()
			Return
		End If
		Try
			Dim r As New BinaryReader(New MemoryStream(m)), names As New List(Of String), types As New List(Of TypeInf)
			Dim rows As New List(Of Object())
			Do While r.BaseStream.Position < m.Length
				Select Case r.ReadByte()
					Case &H81
						For i = 1 To r.ReadUInt16()
							r.ReadBytes(6)
							types.Add(ReadType(r, True))
							names.Add(Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)))
						Next
					Case &HD1
						' columns by name: SqlBulkCopy leaves identity columns out unless KeepIdentity
						Dim vals = types.ConvertAll(Function(ti) ReadValue(r, ti, True))
						Dim row As New List(Of Object)
						For Each d In dest
							Dim j = names.FindIndex(Function(x) String.Equals(x, d.Name, StringComparison.OrdinalIgnoreCase))
							row.Add(If(j >= 0, vals(j), DBNull.Value))
						Next
						rows.Add(row.ToArray())
					Case Else
						Exit Do
				End Select
			Loop
			Eng.BulkInsert(Sess, table, rows)
			Done(&HFD, &H10, &HF0, rows.Count)
		Catch ex As Exception
			Fail(ex, &HFD)
		End Try
		Flush()
	End Sub

	' ---- answers ----
	Private Sub Outcome(ByVal o As SqlOutcome, ByVal dt As Byte, ByVal keyInfo As Boolean)
		If o.ResultSet Is Nothing Then
			Done(dt, If(o.RowCount >= 0, &H11, 1), &HC3, Math.Max(o.RowCount, 0))
			Return
		End If
		Dim cols = o.ResultSet.Columns
		W.Write(CByte(&H81))
		W.Write(CUShort(cols.Count))
		For Each c In cols
			' user type, flags (nullable; identity or updatable), TYPE_INFO, name
			W.Write(0)
			W.Write(CUShort(If(c.Nullable, 1, 0) Or If(c.IsIdentity, &H10, 8)))
			Dim k = Kind(c), fx = Fixed(c)
			W.Write(If(fx = 0, k, fx))
			Select Case If(fx = 0, k, CByte(0))
				Case 0
				Case &H6A
					W.Write(CByte(17))
					W.Write(c.Precision)
					W.Write(c.Scale)
				Case &HE7, &HA7, &HA5, &HAD
					W.Write(CUShort(If(Plp(c), &HFFFF, Math.Max(1, c.MaxLength) * If(k = &HE7, 2, 1))))
					If k = &HE7 OrElse k = &HA7 Then W.Write(Coll)
				Case &H22, &H23, &H63
					W.Write(If(k = &H63, &H7FFFFFFE, &H7FFFFFFF))
					If k <> &H22 Then W.Write(Coll)
					W.Write(TableName(c.BaseTable))
				Case Else
					W.Write(CByte(Size(c)))
			End Select
			W.Write(BV(c.Name))
		Next
		If keyInfo Then
			' browse mode: TABNAME, then COLINFO (table, key or expression, base column)
			Dim tabs As New List(Of String), ti As New MemoryStream, ci As New MemoryStream
			For i = 0 To cols.Count - 1
				Dim c = cols(i), st = If(c.IsKey, 8, 0), tn = 0
				If c.BaseTable Is Nothing Then
					st = 4
				Else
					If Not tabs.Contains(c.BaseTable) Then
						tabs.Add(c.BaseTable)
						Dim b = TableName(c.BaseTable)
						ti.Write(b, 0, b.Length)
					End If
					tn = tabs.IndexOf(c.BaseTable) + 1
				End If
				Dim diff = c.BaseColumn IsNot Nothing AndAlso c.BaseColumn <> c.Name
				Dim e = Cat(CByte(i + 1), CByte(tn), CByte(st Or If(diff, &H20, 0)), If(diff, BV(c.BaseColumn), New Byte() {}))
				ci.Write(e, 0, e.Length)
			Next
			Tok(&HA4, ti.ToArray())
			Tok(&HA5, ci.ToArray())
		End If
		For Each row In o.ResultSet.Rows
			W.Write(CByte(&HD1))
			For i = 0 To cols.Count - 1
				WriteValue(cols(i), row(i))
			Next
		Next
		Done(dt, &H11, &HC1, o.ResultSet.Rows.Count)
	End Sub

	''' <summary>A table name in its parts (db.dbo.T); none for an expression.</summary>
	Private Shared Function TableName(ByVal t As String) As Byte()
		Dim parts = If(t Is Nothing, New String() {}, t.Split("."c))
		Dim ms As New MemoryStream
		ms.WriteByte(CByte(parts.Length))
		For Each p In parts
			Dim b = UV(p)
			ms.Write(b, 0, b.Length)
		Next
		Return ms.ToArray()
	End Function

	Private Shared Function Kind(ByVal c As SqlColumn) As Byte
		Select Case c.SqlType
			Case "int", "bigint", "tinyint" : Return &H26
			Case "bit" : Return &H68
			Case "real", "float" : Return &H6D
			Case "datetime" : Return &H6F
			Case "uniqueidentifier" : Return &H24
			Case "decimal" : Return &H6A
			Case "varchar" : Return &HA7
			Case "varbinary" : Return &HA5
			Case "binary" : Return &HAD
			Case "text" : Return &H23
			Case "ntext" : Return &H63
			Case "image" : Return &H22
			' Any type not listed, such as smallint, money, date or datetime2, is described and
			' sent as nvarchar text, whereas SQL Server sends each value in its own type.
			Case Else : Return &HE7
		End Select
	End Function

	' NOT NULL columns of these types go as the fixed-length types (SqlClient reads them so).
	Private Shared Function Fixed(ByVal c As SqlColumn) As Byte
		If c.Nullable Then Return 0
		Select Case c.SqlType
			Case "int" : Return &H38
			Case "bigint" : Return &H7F
			Case "tinyint" : Return &H30
			Case "bit" : Return &H32
			Case "real" : Return &H3B
			Case "float" : Return &H3E
			Case "datetime" : Return &H3D
		End Select
		Return 0
	End Function

	Private Shared Function Size(ByVal c As SqlColumn) As Integer
		Select Case c.SqlType
			Case "tinyint", "bit" : Return 1
			Case "int", "real" : Return 4
			Case "uniqueidentifier" : Return 16
			Case Else : Return 8
		End Select
	End Function

	' (n)varchar(max), varbinary(max) and longer: sent as partially length-prefixed (PLP) values.
	Private Shared Function Plp(ByVal c As SqlColumn) As Boolean
		Return c.MaxLength < 0 OrElse c.MaxLength * If(Kind(c) = &HE7, 2, 1) > 8000
	End Function

	Private Sub WriteValue(ByVal c As SqlColumn, ByVal v As Object)
		Dim k = Kind(c)
		Dim b = If(IsDBNull(v), Nothing, ToBytes(c, v))
		Select Case k
			Case &HE7, &HA7, &HA5, &HAD
				If b Is Nothing Then
					If Plp(c) Then W.Write(ULong.MaxValue) Else W.Write(CUShort(&HFFFF))
				ElseIf Plp(c) Then
					' the total length, one chunk, the terminator
					W.Write(CULng(b.Length))
					If b.Length > 0 Then W.Write(b.Length) : W.Write(b)
					W.Write(0)
				Else
					W.Write(CUShort(b.Length))
					W.Write(b)
				End If
			Case &H22, &H23, &H63
				If b Is Nothing Then
					W.Write(CByte(0))
				Else
					' text pointer and timestamp, then the value
					W.Write(CByte(16))
					W.Write(New Byte(23) {})
					W.Write(b.Length)
					W.Write(b)
				End If
			Case Else
				If Fixed(c) = 0 Then W.Write(CByte(If(b Is Nothing, 0, b.Length)))
				If b IsNot Nothing Then W.Write(b)
		End Select
	End Sub

	Private Shared Function ToBytes(ByVal c As SqlColumn, ByVal v As Object) As Byte()
		Select Case c.SqlType
			Case "int" : Return BitConverter.GetBytes(CInt(v))
			Case "bigint" : Return BitConverter.GetBytes(CLng(v))
			Case "tinyint" : Return {CByte(v)}
			Case "bit" : Return {CByte(If(CBool(v), 1, 0))}
			Case "real" : Return BitConverter.GetBytes(CSng(v))
			Case "float" : Return BitConverter.GetBytes(CDbl(v))
			Case "uniqueidentifier" : Return CType(v, Guid).ToByteArray()
			Case "decimal"
				Dim d = CDec(v)
				Dim bits = Decimal.GetBits(Decimal.Truncate(Math.Abs(Math.Round(d, c.Scale)) * CDec(Math.Pow(10, c.Scale))))
				Return Cat(CByte(If(d < 0, 0, 1)), bits(0), bits(1), bits(2), 0)
			Case "datetime"
				' days since 1900 and 1/300 s since midnight; a time rounded up to midnight is the next day
				Dim d = CDate(v)
				Dim t = CLng(Math.Round(d.TimeOfDay.Ticks * 300.0 / 10000000.0))
				Return Cat((d.Date - New DateTime(1900, 1, 1)).Days + CInt(t \ 25920000), CInt(t Mod 25920000))
			Case "varbinary", "binary", "image" : Return CType(v, Byte())
			Case "varchar", "text" : Return Ansi.GetBytes(CStr(v))
			Case Else : Return Encoding.Unicode.GetBytes(CStr(v))
		End Select
	End Function

	' ---- parameter and bulk values: the types SqlClient sends, and in a bulk load the fixed ones of Fixed ----
	Private Shared Function ReadType(ByVal r As BinaryReader, ByVal meta As Boolean) As TypeInf
		Dim ti As New TypeInf With {.T = r.ReadByte()}
		Select Case ti.T
			Case &H30, &H32 : ti.Len = 1
			Case &H38, &H3B : ti.Len = 4
			Case &H7F, &H3E, &H3D : ti.Len = 8
			Case &H26, &H68, &H6D, &H6F, &H24
				ti.Len = r.ReadByte()
			Case &H6A, &H6C
				ti.Len = r.ReadByte()
				r.ReadByte()
				ti.Scale = r.ReadByte()
			Case &HA5, &HAD
				ti.Len = r.ReadUInt16()
			Case &HA7, &HE7
				ti.Len = r.ReadUInt16()
				r.ReadBytes(5)
			Case &H22, &H23, &H63
				ti.Len = r.ReadInt32()
				If ti.T <> &H22 Then r.ReadBytes(5)
				If meta Then r.ReadBytes(r.ReadUInt16() * 2)
			Case Else
				' SQL Server accepts many more parameter and bulk-load types, and this stub
				' rejects any type code not listed above with this error.
				Throw New SqlServerError(8016, "The data type 0x" & ti.T.ToString("X2") & " is not supported by this server.")
		End Select
		Return ti
	End Function

	Private Shared Function ReadValue(ByVal r As BinaryReader, ByVal ti As TypeInf, ByVal row As Boolean) As Object
		Dim n As Integer, b As Byte()
		Select Case ti.T
			Case &H22, &H23, &H63
				If row Then
					' text pointer and timestamp
					n = r.ReadByte()
					If n = 0 Then Return DBNull.Value
					r.ReadBytes(n + 8)
				End If
				n = r.ReadInt32()
				If n = -1 Then Return DBNull.Value
				b = r.ReadBytes(n)
			Case &HA5, &HAD, &HA7, &HE7
				If ti.Len = &HFFFF Then
					' PLP: the total length (or NULL), then chunks up to a zero length
					If r.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
					Dim ms As New MemoryStream
					n = r.ReadInt32()
					While n > 0
						ms.Write(r.ReadBytes(n), 0, n)
						n = r.ReadInt32()
					End While
					b = ms.ToArray()
				Else
					n = r.ReadUInt16()
					If n = &HFFFF Then Return DBNull.Value
					b = r.ReadBytes(n)
				End If
			Case &H30, &H32, &H38, &H3B, &H7F, &H3E, &H3D
				n = ti.Len
				b = r.ReadBytes(n)
			Case Else
				n = r.ReadByte()
				If n = 0 Then Return DBNull.Value
				b = r.ReadBytes(n)
		End Select
		Select Case ti.T
			Case &HA7, &H23 : Return Ansi.GetString(b)
			Case &HE7, &H63 : Return Encoding.Unicode.GetString(b)
			Case &HA5, &HAD, &H22 : Return b
			Case &H26, &H30, &H38, &H7F
				If n = 1 Then Return b(0)
				If n = 2 Then Return BitConverter.ToInt16(b, 0)
				If n = 4 Then Return BitConverter.ToInt32(b, 0)
				Return BitConverter.ToInt64(b, 0)
			Case &H68, &H32 : Return b(0) <> 0
			Case &H6D, &H3B, &H3E
				If n = 4 Then Return BitConverter.ToSingle(b, 0)
				Return BitConverter.ToDouble(b, 0)
			Case &H6F, &H3D
				Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddTicks(CLng(BitConverter.ToUInt32(b, 4) * 10000000.0 / 300))
			Case &H24 : Return New Guid(b)
			Case Else ' decimal: sign, then the value in 16 bytes
				ReDim Preserve b(16)
				Return New Decimal(BitConverter.ToInt32(b, 1), BitConverter.ToInt32(b, 5), BitConverter.ToInt32(b, 9), b(0) = 0, ti.Scale)
		End Select
	End Function
End Class
