' Stand-in for SQL Server Management Objects (SMO: Microsoft.SqlServer.Management.Smo and .Common):
' the types and members DBModule uses, each doing its work with plain T-SQL over the SqlConnection
' handed to ServerConnection. Database and table lists are read from the server on every use.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient

Namespace Microsoft.SqlServer.Management.Common

	Public Class ServerConnection
		Friend Conn As SqlConnection

		''' <summary>
		''' With no connection given, Conn stays Nothing and every Run fails with an SmoException,
		''' whereas SMO's parameterless ServerConnection connects to the local default instance.
		''' </summary>
		Friend Sub New()
		End Sub

		Public Sub New(ByVal sqlConnection As SqlConnection)
			Conn = sqlConnection
		End Sub

		Public Sub Disconnect()
			If Conn IsNot Nothing Then Conn.Close()
		End Sub

		' Runs one statement ("sp_..." as a stored procedure) with ps as parameter names and values in turn;
		' returns the first column of every row. A failure becomes a SmoException whose message starts with what.
		Friend Function Run(ByVal what As String, ByVal sql As String, ByVal ParamArray ps() As Object) As List(Of Object)
			Dim res As New List(Of Object)
			Try
				If Conn.State = ConnectionState.Closed Then Conn.Open()
				Using cmd As New SqlCommand(sql, Conn)
					If sql.StartsWith("sp_") Then cmd.CommandType = CommandType.StoredProcedure
					For i As Integer = 0 To ps.Length - 2 Step 2
						cmd.Parameters.AddWithValue(ps(i), ps(i + 1))
					Next
					Using r As SqlDataReader = cmd.ExecuteReader()
						While r.Read()
							res.Add(r(0))
						End While
					End Using
				End Using
			Catch ex As Exception
				Throw New Smo.SmoException(what & " " & ex.Message, ex)
			End Try
			Return res
		End Function
	End Class

End Namespace

Namespace Microsoft.SqlServer.Management.Smo

	Public Enum SmoExceptionType
		FailedOperationException
		UnsupportedObjectNameException
	End Enum
	Public Enum FileGrowthType
		Percent
	End Enum
	Public Enum BackupActionType
		Database
	End Enum
	Public Enum RestoreActionType
		Database
	End Enum
	Public Enum DeviceType
		File
	End Enum

	Public Class SmoException
		Inherits Exception
		Public ReadOnly Property SmoExceptionType As SmoExceptionType

		Friend Sub New(ByVal message As String, ByVal inner As Exception, Optional ByVal type As SmoExceptionType = SmoExceptionType.FailedOperationException)
			MyBase.New(message, inner)
			SmoExceptionType = type
		End Sub
	End Class

	Friend Module Names
		Function Q(ByVal name As String) As String
			Return "[" & Replace(name, "]", "]]") & "]"
		End Function

		' An empty name is an UnsupportedObjectNameException, as in SMO.
		Sub CheckName(ByVal kind As String, ByVal name As String)
			If String.IsNullOrEmpty(name) Then Throw New SmoException(kind & " name is empty.", Nothing, SmoExceptionType.UnsupportedObjectNameException)
		End Sub
	End Module

	Public Class Server
		Public ReadOnly Property ConnectionContext As Common.ServerConnection
		Public ReadOnly Property Databases As DatabaseCollection
		Public ReadOnly Property Information As Information

		Public Sub New()
			Me.New(New Common.ServerConnection())
		End Sub

		Public Sub New(ByVal serverConnection As Common.ServerConnection)
			ConnectionContext = serverConnection
			Databases = New DatabaseCollection(Me)
			Information = New Information(Me)
		End Sub

		''' <summary>
		''' Empty in this stub, where SMO re-reads the object's properties from the server.
		''' </summary>
		Public Sub Refresh()
		End Sub

		' Ends every session on the database except this connection's own.
		Public Sub KillAllProcesses(ByVal databaseName As String)
			Dim what As String = "KillAllProcesses failed for Database '" & databaseName & "'."
			Dim own As Integer = ConnectionContext.Run(what, "SELECT @@SPID")(0)
			For Each spid As Object In ConnectionContext.Run(what, "SELECT spid FROM sys.sysprocesses WHERE dbid = DB_ID(@db)", "@db", databaseName)
				If spid <> own Then ConnectionContext.Run(what, "KILL " & CInt(spid))
			Next
		End Sub

		''' <summary>
		''' updateStatistics is ignored in this stub, whereas SMO runs UPDATE STATISTICS before
		''' detaching when it is True.
		''' </summary>
		Public Sub DetachDatabase(ByVal databaseName As String, ByVal updateStatistics As Boolean)
			ConnectionContext.Run("Detach failed for Database '" & databaseName & "'.", "sp_detach_db", "@dbname", databaseName)
		End Sub
	End Class

	Public Class Information
		Private ReadOnly mServer As Server

		Friend Sub New(ByVal srv As Server)
			mServer = srv
		End Sub

		' The server's data folder, without a closing separator.
		Public ReadOnly Property MasterDBPath As String
			Get
				Return CStr(mServer.ConnectionContext.Run("Reading the data folder failed.", "SELECT SERVERPROPERTY('InstanceDefaultDataPath')")(0)).TrimEnd("\"c, "/"c)
			End Get
		End Property
	End Class

	Public Class DatabaseCollection
		Private ReadOnly mServer As Server

		Friend Sub New(ByVal srv As Server)
			mServer = srv
		End Sub

		Public Sub Refresh()
		End Sub

		Private Function List() As List(Of Database)
			Dim l As New List(Of Database)
			For Each n As Object In mServer.ConnectionContext.Run("Reading the databases failed.", "SELECT name FROM sys.databases")
				l.Add(New Database(mServer, n))
			Next
			Return l
		End Function

		' The database of that name (any case), or Nothing.
		Default Public ReadOnly Property Item(ByVal name As String) As Database
			Get
				Return List.Find(Function(d) String.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase))
			End Get
		End Property

		Public Function Contains(ByVal name As String) As Boolean
			Return Item(name) IsNot Nothing
		End Function

		Public Function GetEnumerator() As IEnumerator
			Return List.GetEnumerator()
		End Function
	End Class

	Public Class Database
		Friend ReadOnly Parent As Server
		Public ReadOnly Property Name As String
		Public ReadOnly Property Tables As TableCollection
		Public ReadOnly Property FileGroups As New FileGroupCollection

		Public Sub New(ByVal server As Server, ByVal name As String)
			Parent = server
			Me.Name = name
			Tables = New TableCollection(Me)
		End Sub

		' CREATE DATABASE, with the data files of the file groups on PRIMARY when given.
		Public Sub Create()
			CheckName("Database", Name)
			Dim files As New List(Of String)
			For Each fg As FileGroup In FileGroups.Items
				For Each f As DataFile In fg.Files.Items
					files.Add("(NAME = N'" & Replace(f.Name, "'", "''") & "', FILENAME = N'" & Replace(f.FileName, "'", "''") & "', FILEGROWTH = " & CInt(f.Growth) & "%)")
				Next
			Next
			Dim sql As String = "CREATE DATABASE " & Q(Name)
			If files.Count > 0 Then sql &= " ON PRIMARY " & String.Join(", ", files.ToArray())
			Parent.ConnectionContext.Run("Create failed for Database '" & Name & "'.", sql)
		End Sub

		Public Sub Drop()
			Parent.ConnectionContext.Run("Drop failed for Database '" & Name & "'.", "DROP DATABASE " & Q(Name))
		End Sub

		Public Sub Refresh()
		End Sub
	End Class

	Public Class TableCollection
		Private ReadOnly mDb As Database

		Friend Sub New(ByVal db As Database)
			mDb = db
		End Sub

		Public Function GetEnumerator() As IEnumerator
			Dim l As New List(Of Table)
			For Each n As Object In mDb.Parent.ConnectionContext.Run("Reading the tables of Database '" & mDb.Name & "' failed.", "SELECT name FROM " & Q(mDb.Name) & ".sys.tables")
				l.Add(New Table(mDb, n))
			Next
			Return l.GetEnumerator()
		End Function
	End Class

	Public Class Table
		Private ReadOnly mDb As Database
		Public ReadOnly Property Name As String
		' The stand-in keeps every table in the dbo schema.
		Public ReadOnly Property Schema As String = "dbo"
		Public ReadOnly Property Columns As New ColumnCollection

		Public Sub New(ByVal parent As Database, ByVal name As String)
			mDb = parent
			Me.Name = name
		End Sub

		' CREATE TABLE in the dbo schema of the database, every column nullable.
		Public Sub Create()
			CheckName("Table", Name)
			Dim cols As New List(Of String)
			For Each c As Column In Columns.Items
				cols.Add(Q(c.Name) & " " & c.DataType.SqlName & " NULL")
			Next
			mDb.Parent.ConnectionContext.Run("Create failed for Table 'dbo." & Name & "'.", "CREATE TABLE " & Q(mDb.Name) & ".[dbo]." & Q(Name) & " (" & String.Join(", ", cols.ToArray()) & ")")
		End Sub
	End Class

	Public Class ColumnCollection
		Friend ReadOnly Items As New List(Of Column)

		Public Sub Add(ByVal column As Column)
			Items.Add(column)
		End Sub
	End Class

	Public Class Column
		Friend Name As String
		Public Property DataType As DataType

		Public Sub New()
		End Sub

		Public Sub New(ByVal parent As Table, ByVal name As String)
			Me.Name = name
		End Sub
	End Class

	' A SQL Server type, kept as its T-SQL name.
	Public Class DataType
		Friend ReadOnly SqlName As String
		Public Shared ReadOnly Property NText As New DataType("ntext")
		Public Shared ReadOnly Property Text As New DataType("text")
		Public Shared ReadOnly Property Int As New DataType("int")
		Public Shared ReadOnly Property UniqueIdentifier As New DataType("uniqueidentifier")
		Public Shared ReadOnly Property [DateTime] As New DataType("datetime")
		Public Shared ReadOnly Property TinyInt As New DataType("tinyint")
		Public Shared ReadOnly Property Real As New DataType("real")
		Public Shared ReadOnly Property Float As New DataType("float")
		Public Shared ReadOnly Property Image As New DataType("image")

		Private Sub New(ByVal sqlName As String)
			Me.SqlName = sqlName
		End Sub

		Public Shared Function [Decimal](ByVal scale As Integer, ByVal precision As Integer) As DataType
			Return New DataType("decimal(" & precision & "," & scale & ")")
		End Function

		Public Shared Function VarChar(ByVal maxLength As Integer) As DataType
			Return New DataType("varchar(" & maxLength & ")")
		End Function
	End Class

	Public Class FileGroup
		Public ReadOnly Property Files As New DataFileCollection

		''' <summary>
		''' The file group's name is dropped and Database.Create puts every file on PRIMARY, where
		''' SMO creates a file group of that name.
		''' </summary>
		Public Sub New(ByVal parent As Database, ByVal name As String)
		End Sub
	End Class

	Public Class FileGroupCollection
		Friend ReadOnly Items As New List(Of FileGroup)

		Public Sub Add(ByVal fileGroup As FileGroup)
			Items.Add(fileGroup)
		End Sub
	End Class

	' A data file; growth is always in percent.
	Public Class DataFile
		Friend ReadOnly Name As String, FileName As String
		Public Property GrowthType As FileGrowthType
		Public Property Growth As Double = 10

		Public Sub New(ByVal fileGroup As FileGroup, ByVal name As String, ByVal fileName As String)
			Me.Name = name
			Me.FileName = fileName
		End Sub
	End Class

	Public Class DataFileCollection
		Friend ReadOnly Items As New List(Of DataFile)

		Public Sub Add(ByVal dataFile As DataFile)
			Items.Add(dataFile)
		End Sub
	End Class

	' File names of the backup devices; a relative name is resolved by the server.
	Public Class BackupDeviceList
		Friend ReadOnly Items As New List(Of String)

		Public Sub AddDevice(ByVal name As String, ByVal deviceType As DeviceType)
			Items.Add(name)
		End Sub
	End Class

	' A whole-database backup to the first device's file.
	Public Class Backup
		Public Property Action As BackupActionType
		Public Property Database As String
		Public ReadOnly Property Devices As New BackupDeviceList

		Public Sub SqlBackup(ByVal srv As Server)
			' Only the first device is written, whereas SMO spreads a backup across every device
			' added.
			srv.ConnectionContext.Run("Backup failed for Server.", "BACKUP DATABASE " & Q(Database) & " TO DISK = @file", "@file", Devices.Items(0))
		End Sub
	End Class

	' A whole-database restore from the first device's file, replacing the database.
	Public Class Restore
		Public Property Action As RestoreActionType
		Public Property Database As String
		Public ReadOnly Property Devices As New BackupDeviceList

		Public Sub SqlRestore(ByVal srv As Server)
			' Only the first device is read and WITH REPLACE is always added, where SMO reads
			' every device and replaces only when ReplaceDatabase is set.
			srv.ConnectionContext.Run("Restore failed for Server.", "RESTORE DATABASE " & Q(Database) & " FROM DISK = @file WITH REPLACE", "@file", Devices.Items(0))
		End Sub
	End Class

End Namespace
