' Runs a command-line tool as a child process when the form loads and streams its standard output
' and error lines into ToolOutput, with error lines in red. The process is held in P from RunExe
' until ProcessFinished closes it. Lines and the exit event arrive on other threads and are passed
' to the UI thread with Invoke. The stop button and closing the form both go through
' Check_process, which stops a running tool or, once P is cleared, sets the dialog result.
Imports System.Runtime.InteropServices

Public Class Svnmigration
    ''' <summary>
    ''' Shared so the caller can read it after the dialog closes; it stays "OK" until any line
    ''' arrives on standard error, then becomes "X".
    ''' </summary>
    Public Shared MyReport As String = "OK"
    ''' <summary>
    ''' Nothing whenever no tool is running; Check_process uses this to choose between stopping the
    ''' tool and closing the form.
    ''' </summary>
    Private P As Process

    <DllImport("kernel32", EntryPoint:="GenerateConsoleCtrlEvent", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function GenerateConsoleCtrlEvent(ByVal dwCtrlEvent As Integer, ByVal dwProcessGroupId As Integer) As Boolean
    End Function

    Private Sub RunExe()
        ' The tool's arguments come from the form's Tag; with none, no process starts, P stays
        ' Nothing and the button closes the form.
        Dim cmdline As String = Me.Tag
        If (cmdline = "") Then
            Exit Sub
        End If

        Try
            P = New Process
            P.StartInfo.CreateNoWindow = True
            P.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            If mymain.Svnold.Checked Then
                P.StartInfo.FileName = "analyze.exe"

            Else
                P.StartInfo.FileName = "Svnmigration.exe"
            End If

            ' Redirection needs UseShellExecute set to False; the handlers below then receive each
            ' line on a background thread.
            P.StartInfo.RedirectStandardError = True
            P.StartInfo.RedirectStandardOutput = True
            P.StartInfo.UseShellExecute = False
            AddHandler P.OutputDataReceived, AddressOf OutputDataReceived
            AddHandler P.ErrorDataReceived, AddressOf ErrorDataReceived
            AddHandler P.Exited, AddressOf ProcessFinished

            P.StartInfo.Arguments = cmdline
            P.StartInfo.UseShellExecute = False
            P.StartInfo.WorkingDirectory = Application.StartupPath
            ' Without EnableRaisingEvents the Exited event is never raised, and the button would
            ' never become Close.
            P.EnableRaisingEvents = True
            P.Start()

            ' Asynchronous line reading can only begin after Start.
            P.BeginOutputReadLine()
            P.BeginErrorReadLine()


        Catch ex As Exception
            MsgBox(ex.Message)
            ' A tool that did not start leaves nothing to stop, so the button closes the window.
            P = Nothing
        End Try
    End Sub
    Private Sub ProcessFinished(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            ' Exited is raised off the UI thread; if the form is already gone, Invoke fails and is
            ' ignored. The tool's last output and error lines are read before it is closed.
            P.WaitForExit()
            Me.Invoke(New MethodInvoker(AddressOf ProcessFinished))
        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Runs on the UI thread: it relabels the button so the next click closes the form, then
    ''' releases the process and clears P.
    ''' </summary>
    Private Sub ProcessFinished()
        Try
            btnStop.Text = "Close"
            P.Close()
            P = Nothing
        Catch ex As Exception

        End Try

    End Sub
    Private Sub LoadReport()


    End Sub
    Private Sub OutputDataReceived(ByVal sender As Object, ByVal e As DataReceivedEventArgs)

        Try
            ' The EventHandler's sender slot carries the error flag, so AddLine serves both
            ' streams.
            Me.Invoke(New EventHandler(AddressOf AddLine), New Object() {False, e})
            Debug.WriteLine(e.Data)
        Catch ex As Exception

        End Try

    End Sub

    Private Sub ErrorDataReceived(ByVal sender As Object, ByVal e As DataReceivedEventArgs)
        Try
            ' Without the reader thread's context, AddLine finds the shown main window under Mono.
            Using Threading.ExecutionContext.SuppressFlow()
                Me.Invoke(New EventHandler(AddressOf AddLine), New Object() {True, e})
            End Using
            Debug.WriteLine(e.Data)
        Catch ex As Exception

        End Try
    End Sub
    Private Sub AddLine(ByVal Iserror As Object, ByVal e As System.EventArgs)
        Dim d As DataReceivedEventArgs = CType(e, DataReceivedEventArgs)
        ' Data is Nothing when the stream closes, so no line is added for it.
        If IsNothing(d.Data) Then
            Exit Sub
        End If

        ' Any error line marks the shared report as failed and is also passed to Add_Errors1.
        If CType(Iserror, Boolean) Then
            ToolOutput.SelectionColor = Color.Red
            MyReport = "X"
            Add_Errors1(d.Data, ErrorColor)
        Else
            ToolOutput.SelectionColor = SystemColors.ControlText
        End If
        ToolOutput.AppendText(d.Data + vbCrLf)
        ToolOutput.ScrollToCaret()
    End Sub
    Private Sub Svnmigration_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Closing while the tool runs stops it first.
        Check_process()
        ToolOutput.Clear()
    End Sub

    Private Sub Svnmigration_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ToolOutput.Clear()
        btnStop.Text = "Terminate"
        RunExe()

    End Sub

    Private Sub btnStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStop.Click
        Check_process()

    End Sub
    ''' <summary>
    ''' Once the tool has exited, P is Nothing, so the button that terminated the tool now sets
    ''' DialogResult to OK, which closes the modal form.
    ''' </summary>
    Private Sub Check_process()
        Try
            If Not IsNothing(P) Then
                ' Ctrl+C is tried first. It does not reach a process group given by id, so Kill
                ' follows it.
                GenerateConsoleCtrlEvent(0, P.Id)
                P.Kill()
            Else
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If
        Catch ex As Exception

        End Try

    End Sub
End Class
