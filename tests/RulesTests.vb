''' <summary>
''' Rules the jobs rest on that need no server.
''' </summary>
Public Class RulesTests

    <Fact>
    Public Sub Get_NextWord_TakesWordsUpToTheSeparator()
        ' Get_NextWord takes the string by reference and cuts off what it returns, so Types
        ' shrinks with each call until it is empty.
        Dim Types As String = "Add, Edit,Rename"
        Assert.Equal("Add", Get_NextWord(Types))
        ' The space left after the first comma does not reach the returned word.
        Assert.Equal("Edit", Get_NextWord(Types, ","))
        Assert.Equal("Rename", Get_NextWord(Types))
        Assert.Equal("", Types)
        Dim Leading As String = ",Edit"
        ' A leading separator yields an empty word and is itself consumed.
        Assert.Equal("", Get_NextWord(Leading))
        Assert.Equal("Edit", Leading)
    End Sub

    <Fact>
    Public Sub Create_Folders_GivesTheFolderPartOrNothing()
        Assert.Equal("C:\tmp\a", Create_Folders("C:\tmp\a\file.txt"))
        Assert.Equal("", Create_Folders("file.txt"))
    End Sub

    <Fact>
    Public Sub NVL_ReplacesOnlyDBNull()
        Assert.Equal(0, NVL(DBNull.Value, 0))
        Assert.Equal("x", NVL("x", 0))
        ' Nothing is not DBNull, so it passes through unchanged.
        Assert.Null(NVL(Nothing, 0))
    End Sub

    <Fact>
    Public Sub TFSConnect_Port_FallsBackTo8080()
        Using Dialog As New TFSConnect
            Dialog.txtPort.Text = "8081"
            Assert.Equal(8081, Dialog.Port)
            Dialog.txtPort.Text = "80a"
            ' Text that does not parse as a whole number, such as "80a", falls back to 8080, as
            ' does empty text.
            Assert.Equal(8080, Dialog.Port)
            Dialog.txtPort.Text = ""
            Assert.Equal(8080, Dialog.Port)
        End Using
    End Sub

    <Fact>
    Public Sub J16_GetStreamCodePage_TellsTheBomFromTheStartAndBinary()
        Dim Page = Function(Bytes As Byte()) Autoencoding.GetStreamCodePage(New IO.MemoryStream(Bytes))
        Assert.Equal(65001, Page({&HEF, &HBB, &HBF, &H61}))
        Assert.Equal(1200, Page({&HFF, &HFE, &H61, 0}))
        Assert.Equal(1201, Page({&HFE, &HFF}))
        ' The four-byte marker must win over its two-byte prefix, which alone gave 1200.
        Assert.Equal(12000, Page({&HFF, &HFE, 0, 0}))
        Assert.Equal(12001, Page({0, 0, &HFE, &HFF, 0, 0, 0, &H61}))
        ' A zero byte with no marker at the start gives -1.
        Assert.Equal(-1, Page({&H61, 0, &H62}))
        ' After Write the position is at the end, so the 65001 result shows the method reads from
        ' the start.
        Dim Written As New IO.MemoryStream
        Written.Write({&HEF, &HBB, &HBF, &H61}, 0, 4)
        Assert.Equal(65001, Autoencoding.GetStreamCodePage(Written))
    End Sub
End Class
