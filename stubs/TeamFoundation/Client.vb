' Stand-in for the TFS client library and server (Microsoft.TeamFoundation.Client): the server
' object. Its data tier is the SQL Server (stand-in) at the host of the TFS URL, reached with the
' SQL login of the environment variables TFS_SQL_USER (default "sa"), TFS_SQL_PASSWORD (default
' empty) and TFS_SQL_PORT (default 1433). Authenticate creates the TFS databases when missing.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient

Namespace Microsoft.TeamFoundation.Client

    Public Interface ICredentialsProvider
    End Interface

    ''' <summary>Sign-in is not rebuilt: the SQL login of the environment is used.</summary>
    Public Class UICredentialsProvider
        Implements ICredentialsProvider
    End Class

    Public NotInheritable Class TeamFoundationServerFactory
        Private Sub New()
        End Sub
        Public Shared Function GetServer(ByVal url As String) As TeamFoundationServer
            Return New TeamFoundationServer(url)
        End Function
        Public Shared Function GetServer(ByVal url As String, ByVal credentialsProvider As ICredentialsProvider) As TeamFoundationServer
            Return New TeamFoundationServer(url)
        End Function
    End Class

    Public Class TeamFoundationServer
        Implements IDisposable
        Private mUrl As String
        Private mHost As String
        Private mId As Guid = Guid.Empty
        Private mVcs As Microsoft.TeamFoundation.VersionControl.Client.VersionControlServer

        Friend Sub New(ByVal url As String)
            mUrl = url
            mHost = New Uri(url).Host
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return mUrl
            End Get
        End Property

        ''' <summary>The GUID the server keeps in TfsIntegration (made on the first Authenticate).</summary>
        Public ReadOnly Property InstanceId() As Guid
            Get
                Return mId
            End Get
        End Property

        Friend ReadOnly Property ConnectionString() As String
            Get
                Dim user As String = Environment.GetEnvironmentVariable("TFS_SQL_USER")
                If String.IsNullOrEmpty(user) Then user = "sa"
                Dim port As String = Environment.GetEnvironmentVariable("TFS_SQL_PORT")
                Dim src As String = mHost
                If Not String.IsNullOrEmpty(port) Then src = mHost & "," & port
                Return "Data Source=" & src & ";User Id=" & user & ";Password=" & Environment.GetEnvironmentVariable("TFS_SQL_PASSWORD") & ";"
            End Get
        End Property

        Friend ReadOnly Property AuthenticatedUserName() As String
            Get
                Return Environment.UserName
            End Get
        End Property

        Public Function GetService(ByVal serviceType As Type) As Object
            If serviceType Is GetType(Microsoft.TeamFoundation.VersionControl.Client.VersionControlServer) Then
                If mVcs Is Nothing Then mVcs = New Microsoft.TeamFoundation.VersionControl.Client.VersionControlServer(Me)
                Return mVcs
            End If
            If serviceType Is GetType(Microsoft.TeamFoundation.WorkItemTracking.Client.WorkItemStore) Then
                Return New Microsoft.TeamFoundation.WorkItemTracking.Client.WorkItemStore(Me)
            End If
            Return Nothing
        End Function

        ''' <summary>Reaches the data tier and creates what is missing of the TFS databases.</summary>
        Public Sub Authenticate()
            Using cn As New SqlConnection(ConnectionString)
                cn.Open()
                Dim have As New List(Of String)
                For Each r As DataRow In TfsSql.SqlRows(cn, "SELECT name FROM sys.databases").Rows
                    have.Add(r(0).ToString().ToLower())
                Next
                For Each db As String In New String() {"TfsVersionControl", "TfsWorkItemTracking", "TfsWorkItemTrackingAttachments", "TfsIntegration"}
                    If Not have.Contains(db.ToLower()) Then TfsSql.SqlRun(cn, "CREATE DATABASE [" & db & "]")
                Next
            End Using
            Using cn As SqlConnection = TfsSql.Open(Me, "TfsIntegration")
                TfsSql.CreateTables(cn, _
                    "CREATE TABLE tbl_registry_entry (id int IDENTITY(1,1) NOT NULL PRIMARY KEY, type nvarchar(256) NULL)", _
                    "CREATE TABLE tbl_registration_extended_attributes (fk_registration_entry_id int NOT NULL, name nvarchar(256) NOT NULL, value nvarchar(max) NULL, PRIMARY KEY (fk_registration_entry_id, name))", _
                    "CREATE TABLE tbl_instance (InstanceId nvarchar(36) NOT NULL)")
                Dim v As Object = TfsSql.SqlValue(cn, "SELECT InstanceId FROM tbl_instance")
                If v Is Nothing OrElse IsDBNull(v) Then
                    mId = Guid.NewGuid()
                    TfsSql.SqlRun(cn, "INSERT INTO tbl_instance (InstanceId) VALUES (@p0)", mId.ToString())
                Else
                    mId = New Guid(v.ToString())
                End If
            End Using
            Microsoft.TeamFoundation.VersionControl.Client.VersionControlServer.CreateSchema(Me)
            Microsoft.TeamFoundation.WorkItemTracking.Client.WorkItemStore.CreateSchema(Me)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If mVcs IsNot Nothing Then mVcs.Close()
            mVcs = Nothing
        End Sub
    End Class

    ''' <summary>Plain parameterized SQL against the data tier: arguments become @p0, @p1, ...</summary>
    Friend Module TfsSql
        Friend Function Open(ByVal tfs As TeamFoundationServer, ByVal db As String) As SqlConnection
            Dim cn As New SqlConnection(tfs.ConnectionString & "Initial Catalog=" & db & ";")
            cn.Open()
            Return cn
        End Function

        Private Function Cmd(ByVal cn As SqlConnection, ByVal sql As String, ByVal args() As Object) As SqlCommand
            Dim c As New SqlCommand(sql, cn)
            For i As Integer = 0 To args.Length - 1
                Dim p As SqlParameter
                Dim a As Object = args(i)
                If a Is Nothing Then
                    p = c.Parameters.Add("@p" & i, SqlDbType.NVarChar)
                    p.Value = DBNull.Value
                ElseIf TypeOf a Is Byte() Then
                    p = c.Parameters.Add("@p" & i, SqlDbType.Image)
                    p.Value = a
                Else
                    p = c.Parameters.AddWithValue("@p" & i, a)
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
            Using c As SqlCommand = Cmd(cn, sql, args)
                Using da As New SqlDataAdapter(c)
                    da.Fill(t)
                End Using
            End Using
            Return t
        End Function

        ''' <summary>Runs each CREATE TABLE; a table that is already there is kept.</summary>
        Friend Sub CreateTables(ByVal cn As SqlConnection, ByVal ParamArray ddl() As String)
            For Each s As String In ddl
                Try
                    SqlRun(cn, s)
                Catch ex As SqlException
                    If ex.Message.IndexOf("already an object", StringComparison.OrdinalIgnoreCase) < 0 Then Throw
                End Try
            Next
        End Sub
    End Module
End Namespace
