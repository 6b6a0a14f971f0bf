''' <summary>
''' J1-J4: the start, the two connections and the licence.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub J1_Start_OpensMainWindowThenConnectsAndChecksTheLicence()
        ' Host.Start shows the main window; the host's timer answers the TFS and SQL Server
        ' dialogs, so both connections exist when it returns.
        Host.Start()
        OnUI(Sub()
                 Assert.True(Mymain.Visible)
                 ' The tab names must be exactly these two, in this order.
                 Assert.Equal({"SVN", "Backup"}, Mymain.TabControl1.TabPages.Cast(Of TabPage).Select(Function(Page) Page.Name).ToArray())
                 Assert.True(TfsUtil.IsServerReady)
                 Assert.True(SQLconnect.IsServerReady)
                 ' The licence is bound to this TFS instance and uses the same connection string
                 ' the SQL Server dialog built.
                 Assert.Equal(TfsUtil.m_TFS.InstanceId.ToString, Mymain.KL.GUID)
                 Assert.Equal(SQLconnect.SQLConStr.Text, Mymain.KL.ConectingString)
             End Sub)
    End Sub

    <Fact>
    Public Sub J2_TFSConnect_KeepsTheNameAndConnectsOnlyToAHostWithATfs()
        Host.Start()
        OnUI(Sub()
                 Dim Settings As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Alvetec\myTFS")
                 ' A name stored beforehand must appear in the dialog when it loads, and must
                 ' survive a failed connection.
                 Settings.SetValue("ConnectionString", "nosql.invalid")
                 ' As at the start: not connected yet, and the name given reaches no server.
                 TfsUtil.Disconnect()
                 Using Dialog As New TFSConnect
                     Dialog.Show()
                     Assert.Equal("nosql.invalid", Dialog.Tfsname.Text)
                     ' Hidden, so that the host does not answer it while the failure is shown.
                     Dialog.Hide()
                     ' A host with no TFS, so the OK press must fail.
                     Dialog.Tfsname.Text = "127.0.0.9"
                     Dim Seen As Integer = Prompts.Count
                     ' OK dismisses the failure message; it is put back to No right after, so
                     ' later boxes are refused.
                     MsgBoxAnswer = "OK"
                     Press(Dialog.btnOK)
                     MsgBoxAnswer = "No"
                     ' Exactly one message box, the failure, was answered.
                     Assert.Equal(Seen + 1, Prompts.Count)
                     Assert.False(TfsUtil.IsServerReady Or TFSConnect.IsServerReady)
                     Assert.True(Mymain.Visible And Not Dialog.IsDisposed)
                     ' DialogResult stays None, so the dialog remains open for another try.
                     Assert.Equal(DialogResult.None, Dialog.DialogResult)
                     Assert.Equal("nosql.invalid", Settings.GetValue("ConnectionString"))
                     Dialog.Show()
                     Dialog.Tfsname.Text = ""
                     ' An empty name disables OK.
                     Assert.False(Dialog.btnOK.Enabled)
                     Dialog.Tfsname.Text = TfsHost
                     ' Shown again, so PerformClick works here.
                     Dialog.btnOK.PerformClick()
                 End Using
                 Assert.True(TfsUtil.IsServerReady And TFSConnect.IsServerReady)
                 Assert.Equal("http://" & TfsHost & ":8080", TfsUtil.m_TFS.Name)
                 ' Only the successful connection writes the name back to the registry.
                 Assert.Equal(TfsHost, Settings.GetValue("ConnectionString"))
             End Sub)
    End Sub

    <Fact>
    Public Sub J3_SQLconnect_TestsTheLoginAndAsksForAnEmptyUserName()
        Host.Start()
        OnUI(Sub()
                 ' Counting from here shows how many message boxes each press raised.
                 Dim Seen As Integer = Prompts.Count
                 MsgBoxAnswer = "OK"
                 Try
                     Using Dialog As New SQLconnect
                         ' Not shown, so that the host does not answer it.
                         Dim Click = Sub() Press(Dialog.btnOK)
                         Dialog.DBServer.Text = TfsHost
                         Dialog.OptUser.Checked = True
                         ' User login with an empty user name gives one message, no connection, no
                         ' connection string, and the dialog stays open.
                         Click()
                         Assert.Equal(Seen + 1, Prompts.Count)
                         Assert.False(SQLconnect.IsServerReady)
                         Assert.Equal("", Dialog.SQLConStr.Text)
                         Assert.Equal(DialogResult.None, Dialog.DialogResult)
                         Dialog.UsernameTextBox.Text = "sa"
                         ' A server name the connection string cannot hold is reported.
                         Dialog.DBServer.Text = """" & TfsHost
                         ' A leading double quote makes the server name unusable in a connection
                         ' string, and the dialog reports it in a second message instead of
                         ' connecting.
                         Click()
                         Assert.Equal(Seen + 2, Prompts.Count)
                         Assert.False(SQLconnect.IsServerReady)
                         Dialog.DBServer.Text = TfsHost
                         Click()
                         Assert.True(SQLconnect.IsServerReady)
                         ' Built from the fields: the server as Data Source, a 300 second timeout,
                         ' user sa and an empty password.
                         Assert.Equal("Data Source=" & TfsHost & ";Connection Timeout=300;User Id=sa;Password=;", Dialog.SQLConStr.Text)
                         ' A password with a semicolon stays one value.
                         Dialog.PasswordTextBox.Text = "p;w"
                         Click()
                         Assert.True(SQLconnect.IsServerReady)
                         ' Parsing the string back returns the whole password, so the semicolon
                         ' was quoted rather than ending the value.
                         Assert.Equal("p;w", New SqlClient.SqlConnectionStringBuilder(Dialog.SQLConStr.Text).Password)
                     End Using
                 Finally
                     ' Restored even when an assertion fails, since the host reads MsgBoxAnswer
                     ' for every later box.
                     MsgBoxAnswer = "No"
                 End Try
             End Sub)
    End Sub

    <Fact>
    Public Sub J4_Licence_RegistersTheTrialAndRefusesJobsWithoutALicence()
        ' The time suffix gives each run its own project and migration database name.
        Dim Project As String = "LicNo" & Now.ToString("HHmmss")
        Host.NewRun(Project)
        OnUI(Sub()
                 Assert.Equal("OK", Mymain.KL.Validate)
                 ' The trial path sets 20 as the limit.
                 Assert.Equal(20, Mymain.KL.TrialLimits)
                 ' The licence keeps its entries in TfsIntegration's registry tables under type
                 ' Jalmedor; after the trial exactly the two names checked below are there.
                 Dim Names As DataRowCollection = Get_DataSet("select a.name from TfsIntegration.dbo.tbl_registration_extended_attributes a, TfsIntegration.dbo.tbl_registry_entry e where e.id = a.fk_registration_entry_id and e.type = 'Jalmedor'", Mymain.KL.ConectingString).Tables(0).Rows
                 Assert.Equal({"ST_Event", "TRST20"}, Names.Cast(Of DataRow).Select(Function(R) R(0).ToString).OrderBy(Function(N) N).ToArray())
                 ' Kept so the Finally block can put the validated licence back for later tests.
                 Dim Licence As JalmedorLicense.TFSProductKey = Mymain.KL
                 Try
                     ' A new key of product SW replaces it, so the job has to ask for a licence.
                     Mymain.KL = New JalmedorLicense.TFSProductKey With {.Product = "SW"}
                     ' The licence-number input box gets this text and OK, and key creation from
                     ' it must fail.
                     InputAnswer = "garbage"
                     Mymain.TabControl1.SelectedTab = Mymain.TabControl1.TabPages("Backup")
                     Mymain.RichTextBox1.Clear()
                     Dim Seen As Integer = Prompts.Count
                     ' Starting a job runs the licence check before any work.
                     Mymain.ANALYZEBUTTON.PerformClick()
                     Assert.Contains(Prompts.Skip(Seen), Function(Text) Text.Contains("License Number"))
                     Assert.Contains("<CreateKey> Failed", Mymain.RichTextBox1.Text)
                     Assert.NotEqual("OK", Mymain.KL.Validate)
                     ' The refused job never created the project's migration database.
                     Assert.DoesNotContain(dbcreate.DBpreFix & Project, Get_DataSet("select name from sys.databases", SQLconnect.SQLConStr.Text).Tables(0).Rows.Cast(Of DataRow).Select(Function(R) R(0).ToString))
                 Finally
                     Mymain.KL = Licence
                     InputAnswer = ""
                 End Try
             End Sub)
    End Sub
End Class
