' Dialog that collects a server name, protocol and port, and on OK passes them to TfsUtil.Connect.
' On Load, the server name last saved under a current-user registry key fills the name box. A
' ready server writes the name back to that key and closes the dialog. The shared flag records
' whether the last OK produced a ready server and is cleared by Cancel, so callers read
' IsServerReady after the dialog closes.
Option Explicit On

Public Class TFSConnect

    Private m_settingsKey As Microsoft.Win32.RegistryKey

    Private Shared myregKey As Microsoft.Win32.RegistryKey

    Private Shared TFSserverValidated As Boolean = False

    Public Shared ReadOnly Property IsServerReady() As Boolean
        Get
            Return TFSserverValidated
        End Get
    End Property


    Public ReadOnly Property Port() As Integer
        Get

            ' Text that does not parse as an integer, such as "80a", falls back to 8080.
            Dim _Port As Integer = 0
            If Integer.TryParse(txtPort.Text, _Port) Then
                Return _Port
            End If

            Return 8080

        End Get
    End Property

    Public ReadOnly Property Protocol() As String
        Get
            If optHTTP.Checked Then
                Return "http"
            Else
                Return "https"
            End If
        End Get
    End Property

    Public Property ServerName() As String
        Get
            Return Tfsname.Text
        End Get
        Set(ByVal value As String)
            Tfsname.Text = value
        End Set
    End Property

    Private Sub TfsName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tfsname.TextChanged
        ' OK is disabled whenever the name box becomes empty.
        btnOK.Enabled = (Tfsname.Text.Length > 0)
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click

        Try
            TfsUtil.Connect(ServerName, Protocol, Port, True)
        Catch ex As TfsUtil.TFSloginException
            MsgBox(ex.InnerException.Message)
        End Try

        ' Readiness comes from TfsUtil.IsServerReady, not from whether Connect threw.
        If TfsUtil.IsServerReady Then

            TFSserverValidated = True

            ' m_settingsKey must already be open, which Check_License does on Load.
            m_settingsKey.SetValue("ConnectionString", ServerName)

            Close()
            Application.DoEvents()

        Else

            TFSserverValidated = False
        End If
    End Sub


    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        TFSserverValidated = False
    End Sub

    Private Sub TFSConnect_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Check_License()
    End Sub

    Public Sub Check_License()

        Dim licenseString As Object
        Try
            ' The key of the previous showing is closed before it is opened again.
            If m_settingsKey IsNot Nothing Then m_settingsKey.Close()
            m_settingsKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Alvetec\myTFS")

            licenseString = m_settingsKey.GetValue("ConnectionString")

            If licenseString <> "" Then
                Tfsname.Text = licenseString.ToString
            End If

        Catch ex As Exception
            Add_Errors1("Registry  " & ex.Message, ErrorColor)
        End Try

    End Sub


End Class
