Imports System
Imports System.Data.SqlClient
Imports System.Security

Public Class SQLconnect

    Private m_settingsKey As Microsoft.Win32.RegistryKey
    ''' <summary>
    ''' Shared, so IsServerReady can be read after the dialog closes. It is True only when the last
    ''' OK click opened a connection.
    ''' </summary>
    Private Shared DBserverValidated As Boolean = False

    Public Shared ReadOnly Property IsServerReady() As Boolean
        Get
            Return DBserverValidated
        End Get
    End Property

    Private Sub SQLconnect_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        DBServer.Text = TFSConnect.ServerName
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Cleared first so a failed attempt never leaves an earlier success visible.
        DBserverValidated = False
        If OptUser.Checked = True Then
            ' Only the user name is required for a SQL login; an empty password is passed through
            ' as is.
            If UsernameTextBox.Text = "" Then
                MsgBox("Please Enter User Name ")
                Exit Sub
            End If
        End If

        Dim dbConn As SqlConnection = Nothing
        Cursor.Current = Cursors.WaitCursor
        Try

            'Try to connect
            SQLConStr.Text = "Data Source=" & DBServer.Text & ";Connection Timeout=300;" & UserString
            dbConn = New SqlConnection(SQLConStr.Text)
            ' Opening and closing at once only proves the server and credentials work. On failure
            ' the message is shown, the form stays open and the flag stays False.
            dbConn.Open()
            dbConn.Close()
            Me.Close()
            dbConn = Nothing
            DBserverValidated = True
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            Cursor.Current = Cursors.Default
        End Try

    End Sub


    Private Sub OptUser_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OptUser.CheckedChanged
        LoginBox.Visible = True
    End Sub


    Private Sub optTrusted_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optTrusted.CheckedChanged
        LoginBox.Visible = False
    End Sub

    Public ReadOnly Property UserString() As String
        Get
            If optTrusted.Checked Then
                Return "Trusted_Connection=True;"
            Else
                ' Values with a semicolon or quote are quoted as the connection string needs.
                Dim Login As New System.Text.StringBuilder
                Common.DbConnectionStringBuilder.AppendKeyValuePair(Login, "User Id", UsernameTextBox.Text)
                Common.DbConnectionStringBuilder.AppendKeyValuePair(Login, "Password", PasswordTextBox.Text)
                ' AppendKeyValuePair puts the separator between pairs, and the trailing semicolon
                ' ends the last one. For example, user sa with password a;b gives User
                ' Id=sa;Password="a;b";
                Return Login.ToString & ";"
            End If
        End Get
    End Property

End Class
