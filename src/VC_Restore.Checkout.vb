Partial Public Class VC_Restore
    ''' <summary>
    ''' Waits until the checkout started by SvnFilesCheckout.Run has ended. False when it reported
    ''' an error. For the spooler (serverItem "") the spooled revision becomes the temp area;
    ''' for a single item, True when the item arrived under path.
    ''' </summary>
    Private Shared Function Check_process(ByVal path As String, ByVal serverItem As String) As Boolean
        Do While SvnFilesCheckout.Checkoutprocess
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
        If SvnFilesCheckout.MyReport = "X" Then Return False
        If serverItem = "" Then
            RecursiveDirectoryDelete(TempPath)
            If IO.Directory.Exists(path) Then
                IO.Directory.Move(path, TempPath)
            Else
                IO.Directory.CreateDirectory(TempPath)
            End If
            SVNChangesetmoved = True
            Return True
        End If
        Dim ItemPath As String = Get_Path(serverItem, path)
        Return IO.File.Exists(ItemPath) Or IO.Directory.Exists(ItemPath)
    End Function
End Class
