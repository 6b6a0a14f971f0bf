' Wraps SQL Server administration and data access. SMO routines each build a fresh Server object
' over a new or caller-supplied SqlConnection to create, clear, drop, detach, back up or restore
' databases, and to build tables from a ListView of column names and .NET type names. ADO.NET
' helpers run statements, fill DataSets and bulk-copy rows between two connection strings. Most
' routines catch their own exceptions and report them to the console or through Add_Errors1, so
' callers usually see a default result (False, Nothing or no effect) rather than an error. Qryexe
' is the shared statement path used by the table-clearing, table-building and bulk-copy routines.
Imports Microsoft.SqlServer.Management.Smo
Imports System.Data.SqlClient
Module DBModule

    'Delete Original Schema data
    Public Sub Delete_TablesData(ByVal SQLconstr As String, ByVal DBname As String)
        ' CN is shared by the SMO Server, which enumerates the tables, and by each Qryexe call
        ' that deletes their rows.
        Dim CN As SqlConnection = Nothing
        Dim Server As New Microsoft.SqlServer.Management.Smo.Server
        Try
            CN = New SqlConnection(SQLconstr)
            Server = New Microsoft.SqlServer.Management.Smo.Server(New Microsoft.SqlServer.Management.Common.ServerConnection(CN))
            ' Refreshing first makes databases created since the last enumeration visible to the
            ' lookup by name below.
            Server.Databases.Refresh()
            Dim DB As Microsoft.SqlServer.Management.Smo.Database = Server.Databases(DBname)
            ' Each table is cleared on its own, row by row, leaving the schema in place, so one
            ' failure does not stop the rest. Database, schema and table are named in brackets.
            For Each Tbl As Table In DB.Tables
                Try
                    ' Each closing bracket is doubled so names stay inside their brackets; a table
                    ' named a]b is written as [a]]b].
                    Qryexe("delete from [" & Replace(DBname, "]", "]]") & "].[" & Replace(Tbl.Schema, "]", "]]") & "].[" & Replace(Tbl.Name, "]", "]]") & "]", CN)
                Catch ex As Exception
                    Console.Write(ex.Message)
                End Try
            Next
            DB = Nothing
        Catch E As SmoException
            ' Unsupported-name errors are dropped silently and other SMO errors are printed;
            ' exceptions of any other type still reach the caller after Finally runs.
            If Not E.SmoExceptionType = SmoExceptionType.UnsupportedObjectNameException Then
                Console.WriteLine("SQL Connection Error: {0}", E.Message)
            End If
        Finally
            Server.ConnectionContext.Disconnect()
            CN.Close()
        End Try

    End Sub

    Public Function Create_NewDB(ByVal SQLconstr As String, ByVal DBname As String) As Boolean
        Dim CN As SqlConnection = Nothing
        Dim Server As New Microsoft.SqlServer.Management.Smo.Server
        ' False is the default result; it becomes True only when Create succeeds, and the early
        ' return for an existing database gives True as well.
        Create_NewDB = False
        Try
            CN = New SqlConnection(SQLconstr)
            Server = New Microsoft.SqlServer.Management.Smo.Server(New Microsoft.SqlServer.Management.Common.ServerConnection(CN))
            Server.Databases.Refresh()
            ' An existing database counts as success and is left untouched; Finally still runs on
            ' this early return.
            If Server.Databases.Contains(DBname) Then
                Return True
            End If
            Dim DB As New Microsoft.SqlServer.Management.Smo.Database(Server, DBname)
            Dim db_filegroup As New Microsoft.SqlServer.Management.Smo.FileGroup(DB, "PRIMARY")
            ' The single data file goes in the server's master database folder and takes the
            ' database name, e.g. Sales gives logical file Sales at MasterDBPath\Sales.mdf.
            Dim db_datafile As New Microsoft.SqlServer.Management.Smo.DataFile(db_filegroup, DBname, Server.Information.MasterDBPath & "\" & DBname & ".mdf")
            ' The file grows by 10 percent of its current size each time it fills.
            db_datafile.GrowthType = FileGrowthType.Percent
            db_datafile.Growth = 10
            db_filegroup.Files.Add(db_datafile)
            DB.FileGroups.Add(db_filegroup)
            DB.Create()
            DB = Nothing
            Create_NewDB = True
            ' Refreshing lets later lookups on this server object see the new database.
            Server.Refresh()
            Server.Databases.Refresh()
        Catch E As SmoException
            If Not E.SmoExceptionType = SmoExceptionType.UnsupportedObjectNameException Then
                Console.WriteLine("SQL Connection Error: {0}", E.Message)
            End If
        Finally
            CN.Close()
            Server.ConnectionContext.Disconnect()
        End Try
    End Function

    Public Sub Create_NewTB(ByVal CN As SqlConnection, ByVal DBName As String, ByVal mlistbox As System.Windows.Forms.ListView, ByVal mNewTable As String)
        Dim DB As Database
        Dim server As New Microsoft.SqlServer.Management.Smo.Server
        Dim tt As Table
        ' An empty table or database name returns before any server work. CN is supplied by the
        ' caller but is closed in Finally.
        If mNewTable = "" Or DBName = "" Then
            Exit Sub
        End If
        Try
            server = New Microsoft.SqlServer.Management.Smo.Server(New Microsoft.SqlServer.Management.Common.ServerConnection(CN))
            server.Databases.Refresh()
            DB = server.Databases(DBName)
            ' Any existing dbo table of that name is dropped first so Create below builds it
            ' fresh; Qryexe hides the message raised when there is nothing to drop.
            Qryexe("drop Table dbo.[" & Replace(mNewTable, "]", "]]") & "]", CN)
            server.Databases(DBName).Refresh()
            ' The table and its columns exist only in SMO memory until tt.Create sends them to the
            ' server.
            tt = New Table(DB, mNewTable)
            Dim col As New Column
            ' Each item gives a column name in Text and a .NET type name in SubItems(1); items
            ' with a blank name are skipped.
            For Each itm As System.Windows.Forms.ListViewItem In mlistbox.Items
                If itm.Text <> "" Then
                    col = New Column(tt, itm.Text)
                    ' Any name containing Description, in any letter case, becomes ntext whatever
                    ' its type name says, e.g. ItemDescription.
                    If InStr(itm.Text, "Description", CompareMethod.Text) > 0 Then
                        col.DataType = DataType.NText
                    Else
                        col.DataType = GetDataType(itm.SubItems(1).Text)
                    End If
                    tt.Columns.Add(col)
                End If
            Next
            ' All collected columns are created together in one CREATE TABLE.
            tt.Create()
        Catch E As SmoException
            If Not E.SmoExceptionType = SmoExceptionType.UnsupportedObjectNameException Then
                Console.WriteLine("SQL Connection Error: {0}", E.Message)
            End If
        Finally
            tt = Nothing
            DB = Nothing
            server.ConnectionContext.Disconnect()
            CN.Close()
        End Try
    End Sub

    Function GetDataType(ByVal mdataType As String) As DataType
        ' Text is the fallback: an unknown name such as System.Int64 shows a message box with that
        ' name and then returns text.
        Dim mType As DataType = DataType.Text
        Select Case mdataType
            Case "System.Decimal"
                ' SMO takes scale first, then precision, so this gives decimal(18,2).
                mType = DataType.Decimal(2, 18)
            Case "System.String"
                ' Strings map to varchar(256), so longer values do not fit.
                mType = DataType.VarChar(256)
            Case "System.Int32"
                mType = DataType.Int
            Case "System.Guid"
                mType = DataType.UniqueIdentifier
            Case "System.DateTime"
                mType = DataType.DateTime
            ' Booleans map to tinyint, byte arrays to image.
            Case "System.Boolean"
                mType = DataType.TinyInt
            Case "System.Byte[]"
                mType = DataType.Image
            Case "System.Double"
                mType = DataType.Float
            Case Else
                MsgBox(mdataType)
        End Select
        Return mType
    End Function

    Sub DB_Drop(ByVal SQLconstr As String, ByVal DBName As String, Optional ByVal AllPrefix As Boolean = False)
        Dim CN As SqlConnection = Nothing
        Dim server As New Microsoft.SqlServer.Management.Smo.Server
        Try
            CN = New SqlConnection(SQLconstr)
            server = New Microsoft.SqlServer.Management.Smo.Server(New Microsoft.SqlServer.Management.Common.ServerConnection(CN))
            server.Refresh()
            ' With AllPrefix, DBName is a name prefix, e.g. Test drops Test, Test1 and
            ' TestArchive.
            If AllPrefix Then
                Dim DBS As Microsoft.SqlServer.Management.Smo.Database
                Do
                    server.Databases.Refresh()
                    For Each DBS In server.Databases
                        If Mid(DBS.Name, 1, Len(DBName)) = DBName Then
                            ' Sessions on the database are ended first, since a database in use
                            ' cannot be dropped.
                            server.KillAllProcesses(DBS.Name)
                            server.Databases(DBS.Name).Drop()
                            ' Dropping changes the Databases collection, so the scan restarts from
                            ' a refreshed list after each drop; Exit Do is reached only when a
                            ' full pass finds no match.
                            Continue Do
                        End If
                    Next
                    Exit Do
                Loop
                DBS = Nothing
            Else
                server.KillAllProcesses(DBName)
                server.Databases.Refresh()
                ' The Contains check makes a missing database a no-op instead of an error.
                If server.Databases.Contains(DBName) Then server.Databases(DBName).Drop()
            End If
        Catch ex As Exception
            Console.Write("DB_Drop {0}", ex.Message)
        Finally
            server.ConnectionContext.Disconnect()
            CN.Close()
        End Try
    End Sub

    Sub Close_DB(ByVal SQLconstr As String, ByVal DBName As String)
        Dim CN As SqlConnection = Nothing
        Dim server As New Microsoft.SqlServer.Management.Smo.Server
        Try
            CN = New SqlConnection(SQLconstr)
            server = New Microsoft.SqlServer.Management.Smo.Server(New Microsoft.SqlServer.Management.Common.ServerConnection(CN))
            server.Refresh()
            ' Ends every session on DBName without dropping or detaching it; any exception is
            ' ignored.
            server.KillAllProcesses(DBName)
        Catch ex As Exception
        Finally
            server.ConnectionContext.Disconnect()
        End Try
    End Sub
    Sub DB_Detach(ByVal SQLconstr As String, ByVal DBName As String)
        Dim CN As SqlConnection = Nothing
        Dim server As New Microsoft.SqlServer.Management.Smo.Server
        Try
            CN = New SqlConnection(SQLconstr)
            server = New Microsoft.SqlServer.Management.Smo.Server(New Microsoft.SqlServer.Management.Common.ServerConnection(CN))
            ' Sessions are ended first so the detach is not blocked by open connections.
            server.KillAllProcesses(DBName)
            server.Refresh()
            server.Databases.Refresh()
            ' The True argument asks SMO to update statistics before detaching.
            If server.Databases.Contains(DBName) Then server.DetachDatabase(DBName, True)
        Catch ex As Exception
            Console.Write("DB_Detach {0}", ex.Message)
        Finally
            server.ConnectionContext.Disconnect()
            CN.Close()
        End Try
    End Sub

    Sub DB_Backup(ByVal SQLconstr As String, ByVal DBName As String, ByVal BackupPath As String)
        Dim CN As SqlConnection = Nothing
        Dim server As New Microsoft.SqlServer.Management.Smo.Server
        Dim DBbackup As New Microsoft.SqlServer.Management.Smo.Backup
        Try
            CN = New SqlConnection(SQLconstr)
            server = New Microsoft.SqlServer.Management.Smo.Server(New Microsoft.SqlServer.Management.Common.ServerConnection(CN))
            DBbackup.Action = BackupActionType.Database
            DBbackup.Database = DBName
            ' An empty path defaults to DBName.bak; the path is resolved by the SQL Server
            ' instance, not by the client machine.
            If BackupPath = "" Then BackupPath = DBName & ".bak"
            DBbackup.Devices.AddDevice(BackupPath, DeviceType.File)
            ' Runs a full database backup and returns when it completes.
            DBbackup.SqlBackup(server)
        Catch ex As Exception
            Console.Write("DB_Backup {0}", ex.Message)
        Finally
            server.ConnectionContext.Disconnect()
        End Try
    End Sub
    Sub DB_Restore(ByVal SQLconstr As String, ByVal DBName As String, ByVal RestorePath As String)
        Dim CN As SqlConnection = Nothing
        Dim server As New Microsoft.SqlServer.Management.Smo.Server
        Dim DBrestore As New Microsoft.SqlServer.Management.Smo.Restore
        Try
            CN = New SqlConnection(SQLconstr)
            server = New Microsoft.SqlServer.Management.Smo.Server(New Microsoft.SqlServer.Management.Common.ServerConnection(CN))
            DBrestore.Action = RestoreActionType.Database
            DBrestore.Database = DBName
            ' The same default name as DB_Backup, so an empty path in both calls restores the
            ' backup just taken.
            If RestorePath = "" Then RestorePath = DBName & ".bak"
            DBrestore.Devices.AddDevice(RestorePath, DeviceType.File)
            DBrestore.SqlRestore(server)
        Catch ex As Exception
            Console.Write("DB_Restore {0}", ex.Message)
        Finally
            server.ConnectionContext.Disconnect()
            CN.Close()
        End Try
    End Sub

    Public Function NVL(ByVal DC As Object, ByVal DefaultValue As Object) As Object
        ' Only DBNull is replaced; Nothing and every other value are returned as they are.
        If IsDBNull(DC) Then
            Return DefaultValue
        Else
            Return DC
        End If
    End Function

    Public Function MyUsqlAdapter(ByVal Sqlstr As String, ByVal CN As SqlConnection) As SqlDataAdapter
        Try
            Dim mcom As New SqlCommand(Sqlstr, CN)
            ' Allows up to 300 seconds for slow queries.
            mcom.CommandTimeout = 300
            Dim adapter As New SqlDataAdapter(mcom)
            ' The command builder lets adapter.Update generate insert, update and delete commands
            ' from the select, and AddWithKey loads primary-key information so rows can be matched
            ' on update.
            Dim commandBuilder As New SqlCommandBuilder(adapter)
            adapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            Return adapter
        Catch ex As Exception
            Add_Errors1("MyUsqlAdapter1 " & ex.Message, ErrorColor)
            Console.WriteLine("MyUsqlAdapter1 Error: {0}", ex.Message)
            Return Nothing
        End Try
    End Function
    Public Function MyUsqlAdapter(ByVal Sqlstr As String, ByVal CS As String) As SqlDataAdapter
        ' The returned adapter keeps CN, which Finally closes; Fill and Update open a closed
        ' connection themselves and close it afterwards.
        Dim CN As New SqlConnection(CS)
        CN.Open()
        Try
            Return MyUsqlAdapter(Sqlstr, CN)
        Catch ex As Exception
            Add_Errors1("MyUsqlAdapter2 " & ex.Message, ErrorColor)
            Return Nothing
        Finally
            CN.Close()
            CN = Nothing
        End Try
    End Function

    Public Function MyUdataSet(ByVal Sqlstr As String, ByVal CN As SqlConnection) As DataSet
        ' Uses the key-aware adapter, so the filled tables carry primary-key information.
        Dim adapter As SqlDataAdapter = MyUsqlAdapter(Sqlstr, CN)
        Dim ds As New DataSet
        adapter.Fill(ds)
        Return ds
    End Function
    Public Function Get_DataSet(ByVal Sqlstr As String, ByVal CN As SqlConnection) As DataSet
        Try
            Dim mcom As New SqlCommand(Sqlstr, CN)
            mcom.CommandTimeout = 300
            ' A plain adapter with no command builder or key information, for read-only use; any
            ' error returns Nothing.
            Dim mDataAdapter As New SqlDataAdapter(mcom)
            Dim ds As New System.Data.DataSet
            mDataAdapter.Fill(ds)
            Return ds
        Catch ex As Exception
            Add_Errors1("Dataset1 " & ex.Message, ErrorColor)
            Console.WriteLine("Error: {0}", ex.Message)
            Return Nothing
        End Try

    End Function
    Public Function Get_DataSet(ByVal Sqlstr As String, ByVal mCS As String) As DataSet
        ' On Error Resume Next lets each failing statement be skipped, so a failed open or query
        ' leaves the result as Nothing.
        On Error Resume Next
        Dim CN As New SqlConnection(mCS)
        CN.Open()
        Get_DataSet = Get_DataSet(Sqlstr, CN)
        CN.Close()
    End Function

    Public Sub Qryexe(ByVal Sqlstr As String, ByVal CN As SqlConnection)
        Dim mCommand As New SqlCommand(Sqlstr, CN)
        Try
            mCommand.CommandTimeout = 120
            mCommand.ExecuteNonQuery()
        Catch ex As Exception
            ' Two messages are not logged: creating an object that already exists and dropping a
            ' table that does not, which keeps repeated create and drop-then-create steps quiet.
            If InStr(ex.Message, "There is already an object named") <= 0 And InStr(ex.Message, "Cannot drop the table ") <= 0 Then
                Add_Errors1("Qryexe1 " & ex.Message, ErrorColor)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Opens and closes its own connection for this one statement; Bulk_copy uses this form for its
    ''' delete.
    ''' </summary>
    Public Sub Qryexe(ByVal Sqlstr As String, ByVal mCS As String)
        On Error Resume Next
        Dim CN As New SqlConnection(mCS)
        CN.Open()
        Qryexe(Sqlstr, CN)
        CN.Close()
    End Sub

    Public Sub Bulk_copy(ByVal Scs As String, ByVal ToCs As String, ByVal Sqlstr As String, _
                        ByVal ToTable As String, Optional ByVal DelBeforeCopy As Boolean = True, _
                        Optional ByVal Pkeymsg As Boolean = False)
        Dim CN As SqlConnection = Nothing
        Dim RCN As SqlConnection = Nothing
        Dim mCommand As SqlCommand = Nothing
        Dim Dr As SqlDataReader = Nothing
        Dim Bc As SqlBulkCopy = Nothing
        Try
            CN = New SqlConnection(Scs)
            CN.Open()
            mCommand = New SqlCommand(Sqlstr, CN)
            mCommand.CommandTimeout = 300
            ' The reader stays open on the source connection while WriteToServer streams its rows.
            Dr = mCommand.ExecuteReader
            ' The delete runs on a separate connection to the destination; ToTable is concatenated
            ' as given, so it must already be a valid table name.
            If DelBeforeCopy Then Qryexe("delete from " & ToTable, ToCs)
            ' SqlBulkCopy opens its own destination connection and, with no mappings set, matches
            ' columns by ordinal position.
            Bc = New SqlBulkCopy(ToCs)
            Bc.BulkCopyTimeout = 500
            Bc.DestinationTableName = ToTable
            Bc.WriteToServer(Dr)
        Catch ex As Exception
            ' With Pkeymsg False a primary-key violation is rethrown to the caller; every other
            ' error, and with Pkeymsg True also key violations, goes to the error list.
            If Pkeymsg = False And InStr(1, ex.Message, "Violation of PRIMARY KEY constraint", vbTextCompare) > 0 Then
                Throw ex
            Else
                Add_Errors1("Bulkcopy " & ex.Message, ErrorColor)
            End If
        Finally
            ' Copier, reader and source connection are closed in that order, each only if it was
            ' created.
            If Bc IsNot Nothing Then Bc.Close()
            Bc = Nothing
            If Dr IsNot Nothing Then Dr.Close()
            Dr = Nothing
            If CN IsNot Nothing Then CN.Close()
        End Try
    End Sub

End Module
