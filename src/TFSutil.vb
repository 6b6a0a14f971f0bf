Imports System.Security.Principal
Imports Microsoft.TeamFoundation
Imports Microsoft.TeamFoundation.Client
Imports Microsoft.TeamFoundation.VersionControl.Client

Public Class TfsUtil
    Public Const STATUS_UNKNOWN As String = "<< Unknown >>"
    Private Const MSG_UNEXPECTED As String = "Unexpected exception in VssUtil.{0}."
    Private Const MSG_SERVER_NOT_VALIDATED As String = "Connection to Vss Server is not initialized correctly. Please call VssUtil.Connect first."
    ''' <summary>
    ''' Carries the server name alongside the wrapped cause. The one-argument constructor leaves the
    ''' name as "Unknown".
    ''' </summary>
    Public Class TFSloginException
        Inherits ApplicationException
        Private m_serverName As String = "Unknown"
        Public ReadOnly Property ServerName() As String
            Get
                Return m_serverName
            End Get
        End Property
        Public Sub New(ByVal message As String, ByVal innerException As Exception, ByVal serverName As String)
            MyBase.New(message, innerException)
            Me.m_serverName = serverName
        End Sub
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class
    ''' <summary>
    ''' Becomes True only after Authenticate succeeds. Disconnect is the only code that sets it back
    ''' to False.
    ''' </summary>
    Private Shared serverValidated As Boolean = False
    Public Shared ReadOnly Property IsServerReady() As Boolean
        Get
            Return TfsUtil.serverValidated
        End Get
    End Property
    ''' <summary>
    ''' One shared connection serves the whole process, and each Connect call replaces it.
    ''' </summary>
    Public Shared m_TFS As TeamFoundationServer = Nothing
    Private Shared m_serverName As String = Nothing
    ''' <summary>
    ''' showLoginUI chooses a UICredentialsProvider, which can prompt for credentials. Without it
    ''' GetServer is called with the server name alone. Any failure is rethrown as TFSloginException
    ''' with the server name and the original exception inside.
    ''' </summary>
    Public Shared Sub Connect(ByVal fqServerName As String, ByVal showLoginUI As Boolean)
        Cursor.Current = Cursors.WaitCursor
        Try
            m_serverName = fqServerName

            If (showLoginUI) Then
                Dim credentialsProvider As ICredentialsProvider = New UICredentialsProvider
                m_TFS = TeamFoundationServerFactory.GetServer(m_serverName, credentialsProvider)
            Else
                m_TFS = TeamFoundationServerFactory.GetServer(m_serverName)
            End If
            m_TFS.Authenticate()
            serverValidated = True
        Catch e As Exception
            Throw New TFSloginException(String.Format(MSG_UNEXPECTED, "Connect"), e, m_serverName)
        Finally
            ' Restores the normal cursor whether or not the connection succeeded.
            Cursor.Current = Cursors.Default
        End Try
    End Sub
    Public Shared Sub Connect(ByVal serverName As String, ByVal protocol As String, ByVal port As Integer, ByVal showLoginUI As Boolean)
        m_serverName = String.Format("{0}://{1}:{2}", protocol, serverName, port)
        Connect(m_serverName, showLoginUI)
    End Sub
    Public Shared Sub Disconnect()
        serverValidated = False
        m_serverName = Nothing
        ' m_TFS is only assigned by Connect, so Disconnect must follow a Connect call that got as
        ' far as GetServer.
        m_TFS.Dispose()
        m_TFS = Nothing
    End Sub
End Class
