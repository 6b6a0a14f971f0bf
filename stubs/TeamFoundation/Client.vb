' Stand-in for the TFS client library and server (Microsoft.TeamFoundation.Client). The data tier
' is the SQL Server at the TFS URL's host, with the SQL login of the environment variables
' TFS_SQL_USER (default "sa"), TFS_SQL_PASSWORD and TFS_SQL_PORT (default 1433).
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.TeamFoundation.VersionControl.Client
Imports Microsoft.TeamFoundation.WorkItemTracking.Client

Namespace Microsoft.TeamFoundation.Client

	Public Interface ICredentialsProvider
	End Interface

	' Sign-in is not rebuilt: the SQL login of the environment is used.
	Public Class UICredentialsProvider
		Implements ICredentialsProvider
	End Class

	Public NotInheritable Class TeamFoundationServerFactory
		Public Shared Function GetServer(ByVal url As String) As TeamFoundationServer
			Return New TeamFoundationServer(url)
		End Function
		''' <summary>
		''' The credentials provider is ignored here, and each call builds a new server object,
		''' whereas the real factory returns a cached instance for the URL.
		''' </summary>
		Public Shared Function GetServer(ByVal url As String, ByVal credentialsProvider As ICredentialsProvider) As TeamFoundationServer
			Return GetServer(url)
		End Function
	End Class

	Public Class TeamFoundationServer
		Implements IDisposable
		Private mHost As String
		Private mId As Guid
		Private mVcs As VersionControlServer

		Friend Sub New(ByVal url As String)
			Name = url
			mHost = New Uri(url).Host
		End Sub

		Public ReadOnly Property Name As String

		' The GUID kept in TfsIntegration.
		Public ReadOnly Property InstanceId() As Guid
			Get
				' In this stub the ID is set only by Authenticate; the real property fetches the
				' server's ID itself.
				Return mId
			End Get
		End Property

		Friend ReadOnly Property ConnectionString() As String
			Get
				Dim user As String = Environment.GetEnvironmentVariable("TFS_SQL_USER")
				Dim port As String = Environment.GetEnvironmentVariable("TFS_SQL_PORT")
				If String.IsNullOrEmpty(user) Then user = "sa"
				If Not String.IsNullOrEmpty(port) Then port = "," & port
				Return "Data Source=" & mHost & port & ";User Id=" & user & ";Password=" & Environment.GetEnvironmentVariable("TFS_SQL_PASSWORD") & ";"
			End Get
		End Property

		''' <summary>
		''' This is the local process's user name, not the identity the server authenticated, which
		''' the real property gives.
		''' </summary>
		Friend ReadOnly AuthenticatedUserName As String = Environment.UserName

		Public Function GetService(ByVal serviceType As Type) As Object
			If serviceType Is GetType(VersionControlServer) Then
				If mVcs Is Nothing Then mVcs = New VersionControlServer(Me)
				Return mVcs
			End If
			If serviceType Is GetType(WorkItemStore) Then Return New WorkItemStore(Me)
			Return Nothing
		End Function

		' Reaches the data tier and creates what is missing of the TFS databases.
		Public Sub Authenticate()
			Using cn As SqlConnection = TfsSql.Open(Me, "master")
				TfsSql.CreateTables(cn, "CREATE DATABASE TfsVersionControl", "CREATE DATABASE TfsWorkItemTracking", _
					"CREATE DATABASE TfsWorkItemTrackingAttachments", "CREATE DATABASE TfsIntegration")
			End Using
			Using cn As SqlConnection = TfsSql.Open(Me, "TfsIntegration")
				TfsSql.CreateTables(cn, _
					"CREATE TABLE tbl_registry_entry (id int IDENTITY(1,1) PRIMARY KEY, type nvarchar(256))", _
					"CREATE TABLE tbl_registration_extended_attributes (fk_registration_entry_id int NOT NULL, name nvarchar(256) NOT NULL, value nvarchar(max), PRIMARY KEY (fk_registration_entry_id, name))", _
					"CREATE TABLE tbl_instance (InstanceId nvarchar(36))")
				Dim v As Object = TfsSql.SqlValue(cn, "SELECT InstanceId FROM tbl_instance")
				If v Is Nothing Then
					mId = Guid.NewGuid()
					TfsSql.SqlRun(cn, "INSERT INTO tbl_instance (InstanceId) VALUES (@p0)", mId.ToString())
				Else
					mId = New Guid(v.ToString())
				End If
			End Using
			DirectCast(GetService(GetType(VersionControlServer)), VersionControlServer).CreateSchema()
			WorkItemStore.CreateSchema(Me)
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			If mVcs IsNot Nothing Then mVcs.Close()
			mVcs = Nothing
		End Sub
	End Class

	' Plain parameterized SQL against the data tier: arguments become @p0, @p1, ...
	Friend Module TfsSql
		Friend Function Open(ByVal tfs As TeamFoundationServer, ByVal db As String) As SqlConnection
			Dim cn As New SqlConnection(tfs.ConnectionString & "Initial Catalog=" & db & ";")
			cn.Open()
			Return cn
		End Function

		Private Function Cmd(ByVal cn As SqlConnection, ByVal sql As String, ByVal args() As Object) As SqlCommand
			Dim c As New SqlCommand(sql, cn)
			For i As Integer = 0 To args.Length - 1
				If args(i) Is Nothing Then
					c.Parameters.Add("@p" & i, SqlDbType.NVarChar).Value = DBNull.Value
				ElseIf TypeOf args(i) Is Byte() Then
					c.Parameters.Add("@p" & i, SqlDbType.Image).Value = args(i)
				Else
					c.Parameters.AddWithValue("@p" & i, args(i))
				End If
			Next
			Return c
		End Function

		Friend Function SqlRun(ByVal cn As SqlConnection, ByVal sql As String, ByVal ParamArray args() As Object) As Integer
			Using c As SqlCommand = Cmd(cn, sql, args)
				Return c.ExecuteNonQuery()
			End Using
		End Function

		Friend Function SqlValue(ByVal cn As SqlConnection, ByVal sql As String, ByVal ParamArray args() As Object) As Object
			Using c As SqlCommand = Cmd(cn, sql, args)
				Return c.ExecuteScalar()
			End Using
		End Function

		Friend Function SqlRows(ByVal cn As SqlConnection, ByVal sql As String, ByVal ParamArray args() As Object) As DataTable
			Dim t As New DataTable
			Using da As New SqlDataAdapter(Cmd(cn, sql, args))
				da.Fill(t)
			End Using
			Return t
		End Function

		' Runs each CREATE (database or table); one that is already there is kept.
		Friend Sub CreateTables(ByVal cn As SqlConnection, ByVal ParamArray ddl() As String)
			For Each s As String In ddl
				Try
					SqlRun(cn, s)
				Catch ex As SqlException
					If ex.Message.IndexOf("already", StringComparison.OrdinalIgnoreCase) < 0 Then Throw
				End Try
			Next
		End Sub
	End Module
End Namespace
