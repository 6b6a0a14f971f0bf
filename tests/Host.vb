Imports System.Collections.Concurrent
Imports System.Threading

''' <summary>
''' Runs the program's forms on one UI thread (My.Forms keeps its default instances per thread) and
''' answers its dialogs as a user would: the TFS and SQL Server dialogs, message and input boxes,
''' and the tool window's Close button. The SQL Server stand-ins run on 127.0.0.1 and 127.0.0.2.
''' </summary>
Public Module Host
    ''' <summary>The two SQL Server stand-ins (TEST_SERVERS overrides them, e.g. "127.0.0.3 127.0.0.4").</summary>
    Public ReadOnly Servers As String() = If(Environment.GetEnvironmentVariable("TEST_SERVERS"), "127.0.0.1 127.0.0.2").Split(" "c)
    Public TfsHost As String = Servers(0)
    ''' <summary>Button pressed on message boxes.</summary>
    Public MsgBoxAnswer As String = "No"
    ''' <summary>Text typed into input boxes; empty presses Cancel.</summary>
    Public InputAnswer As String = ""
    ''' <summary>Prompts of the input boxes answered, and the message boxes answered.</summary>
    Public Prompts As New List(Of String)

    ''' <summary>The build folder of MigrationTool.exe, where the tools are started from.</summary>
    Public ReadOnly BuildFolder As String = IO.Path.GetFullPath(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Host).Assembly.Location), "..", "..", "..", "..", "src", "bin", "Debug", "net48"))

    Private ReadOnly Work As New BlockingCollection(Of Action)
    Private UiThread As Thread

    Public Sub OnUI(ByVal Job As Action)
        SyncLock Work
            If UiThread Is Nothing Then
                UiThread = New Thread(AddressOf UiLoop)
                UiThread.SetApartmentState(ApartmentState.STA)
                UiThread.IsBackground = True
                UiThread.Start()
            End If
        End SyncLock
        Dim Failure As Exception = Nothing
        Dim Done As New ManualResetEvent(False)
        Work.Add(Sub()
                     Try
                         Job()
                     Catch ex As Exception
                         Failure = ex
                     End Try
                     Done.Set()
                 End Sub)
        Done.WaitOne()
        If Failure IsNot Nothing Then Throw New Exception(Failure.Message, Failure)
    End Sub

    Private Sub UiLoop()
        Environment.CurrentDirectory = BuildFolder
        Dim Answering As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler Answering.Tick, AddressOf Answer
        Answering.Start()
        For Each Job As Action In Work.GetConsumingEnumerable()
            Job()
        Next
    End Sub

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
        For Each Shown As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Not Shown.Visible Or TypeOf Shown Is Mymain Then Continue For
            If TypeOf Shown Is TFSConnect Then
                Dim Dialog As TFSConnect = Shown
                Dialog.Tfsname.Text = TfsHost
                Dialog.btnOK.PerformClick()
            ElseIf TypeOf Shown Is SQLconnect Then
                Dim Dialog As SQLconnect = Shown
                Dialog.OptUser.Checked = True
                Dialog.UsernameTextBox.Text = "sa"
                Dialog.btnOK.PerformClick()
            ElseIf TypeOf Shown Is Svnmigration Then
                Dim Window As Svnmigration = Shown
                If Window.btnStop.Text = "Close" Then Window.btnStop.PerformClick()
            Else
                Dim Boxes As List(Of Control) = Shown.Controls.Cast(Of Control).ToList()
                Dim Input As TextBox = Boxes.OfType(Of TextBox).FirstOrDefault()
                Dim Press As String = MsgBoxAnswer
                If Input IsNot Nothing Then
                    Prompts.Add(Boxes.OfType(Of Label).First().Text)
                    Input.Text = InputAnswer
                    Press = If(InputAnswer = "", "Cancel", "OK")
                Else
                    Prompts.Add(Shown.Text)
                End If
                For Each Choice As Button In Boxes.OfType(Of Button)
                    If Choice.Text.Replace("&", "") = Press Then Choice.PerformClick()
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Starts the program once: the main window, the TFS and SQL Server dialogs and the licence
    ''' check, whose prompts are cancelled.
    ''' </summary>
    Public Sub Start()
        OnUI(Sub()
                 If Mymain.Visible Then Exit Sub
                 Mymain.Show()
                 Wait(Function() Mymain.KL IsNot Nothing)
             End Sub)
    End Sub

    ''' <summary>
    ''' Starts the program and goes behind the licence through its own trial path.
    ''' </summary>
    Public Sub Licensed()
        Start()
        OnUI(Sub()
                 If Mymain.KL.Validate = "OK" Then Exit Sub
                 Mymain.KL.CreateKey("TRIAL")
                 Mymain.KL.Get_AvailableLimits()
             End Sub)
    End Sub

    ''' <summary>
    ''' Emulates a new start of the program: the connections are made again through the dialogs
    ''' to TfsHost. The job classes take project and TFS when a job starts; their connection
    ''' string, which VC_Restore's analysis and the tests' queries read first, is set here.
    ''' </summary>
    Public Sub NewRun(ByVal Project As String, Optional ByVal Server As String = Nothing)
        Licensed()
        OnUI(Sub()
                 If TfsUtil.IsServerReady Then TfsUtil.Disconnect()
                 TfsHost = If(Server, Servers(0))
                 TFSConnect.ShowDialog()
                 SQLconnect.ShowDialog()
                 Mymain.TFSProject.Text = Project
                 dbcreate.MigrationDB = dbcreate.DBpreFix & Project
                 VC_Restore.SqlConStr = SQLconnect.SQLConStr.Text
             End Sub)
    End Sub

    ''' <summary>Clicks a button of a form that is not shown (PerformClick needs it shown).</summary>
    Public Sub Press(ByVal Button As Button)
        GetType(Button).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Button, {EventArgs.Empty})
    End Sub

    ''' <summary>Keeps the UI thread's messages flowing until the condition holds (60 s at most).</summary>
    Public Sub Wait(ByVal Condition As Func(Of Boolean))
        Dim Deadline As Date = Now.AddSeconds(60)
        Do Until Condition() Or Now > Deadline
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
    End Sub
End Module
