Imports System.Data.SqlClient
Imports System.Diagnostics

Public Class SvnFilesCheckout
    ''' <summary>
    ''' Set to True when RunExe starts a process and back to False once ProcessFinished has seen it
    ''' exit.
    ''' </summary>
    Public Shared Checkoutprocess As Boolean = False
    Public Shared P As Process

    Public Declare Auto Function GenerateConsoleCtrlEvent Lib "kernel32" _
   (ByVal dwCtrlEvent As Integer, _
   ByVal dwProcessGroupId As Integer) _
   As Boolean
    ''' <summary>
    ''' Starts as "OK" and becomes "X" as soon as any error line arrives; nothing here resets it
    ''' between runs.
    ''' </summary>
    Public Shared MyReport As String = "OK"
    ''' <summary>
    ''' Holds the most recent line from either stream.
    ''' </summary>
    Public Shared Msg As String = ""

    Public Shared Sub Run(ByVal Args As String)
        RunExe(Args)
    End Sub

    Private Shared Sub RunExe(ByVal Args As String)

        ' An empty argument string starts nothing and leaves all shared state untouched.
        If Args = "" Then Exit Sub
        Try

            Checkoutprocess = True
            P = New System.Diagnostics.Process()

            P.StartInfo.CreateNoWindow = True
            P.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            P.StartInfo.FileName = "Svnmigration.exe"
            P.StartInfo.RedirectStandardError = True
            P.StartInfo.RedirectStandardOutput = True

            ' Redirection and the asynchronous line events require UseShellExecute to be False.
            P.StartInfo.UseShellExecute = False
            AddHandler P.OutputDataReceived, New DataReceivedEventHandler(AddressOf OutputDataReceived)
            AddHandler P.ErrorDataReceived, New DataReceivedEventHandler(AddressOf ErrorDataReceived)
            AddHandler P.Exited, AddressOf ProcessFinished
            P.StartInfo.Arguments = Args
            P.StartInfo.UseShellExecute = False
            P.StartInfo.WorkingDirectory = Application.StartupPath
            ' Needed for Exited to fire, which is what calls ProcessFinished.
            P.EnableRaisingEvents = True

            P.Start()

            ' Asynchronous reading can only begin after Start. The handlers then run on background
            ' threads, with one call per line.
            P.BeginOutputReadLine()
            P.BeginErrorReadLine()

        Catch ex As Exception

            MsgBox(ex.Message)
        End Try


    End Sub

    Private Shared Sub ProcessFinished()
        'if we want to know when the process is finished  so that parentprocess flag can be toggled
        Try
            ' The last output and error lines are read before the checkout counts as ended.
            P.WaitForExit()
            Checkoutprocess = False
            P.Close()
            P = Nothing
        Catch ex As Exception

        End Try
    End Sub

    Private Shared Sub OutputDataReceived(ByVal sender As Object, ByVal e As DataReceivedEventArgs)

        Try
            ' A Nothing Data marks the end of the output stream, so Msg shows a waiting text
            ' instead of the last real line.
            If IsNothing(e.Data) Then
                Msg = "waiting for response(OutputDataReceived)"
                Exit Sub
            Else
                Msg = e.Data

            End If
            Application.DoEvents()
        Catch ex As Exception
        End Try

    End Sub

    Private Shared Sub ErrorDataReceived(ByVal sender As Object, ByVal e As DataReceivedEventArgs)


        Try
            If IsNothing(e.Data) Then
                Exit Sub
            End If
            ' A single stderr line marks the whole run as failed, even if the process later exits
            ' normally.
            MyReport = "X"
            Msg = e.Data
            Add_Errors2(e.Data, ErrorColor)
            Application.DoEvents()
        Catch ex As Exception

        End Try

    End Sub

End Class
