Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.IO

Module BasicModule


	''' <summary>
	''' Colors passed to Add_Errors1 and Add_Errors2 to mark the kind of each message line.
	''' </summary>
	Public ErrorColor As System.Drawing.Color = System.Drawing.Color.Red
	Public WarningColor As System.Drawing.Color = System.Drawing.Color.Orange
	Public CheckColor As System.Drawing.Color = System.Drawing.Color.Blue
	Public UndoColor As System.Drawing.Color = System.Drawing.Color.Violet

	Public Svn_efile As String = "AnalyzeErrors.Log"
	Public Analyze_eFile As String = "TFSAnalyze.rtf"
	Public Migration_eFile As String = "TFSmigration.rtf"

	''' <summary>
	''' Setting SelectionColor before SelectedText makes the inserted line take that color at the
	''' caret. The box is shown if hidden and scrolled to the new text. Any exception is shown in a
	''' message box and not rethrown.
	''' </summary>
	Public Sub Add_Errors1(ByVal Mstr As String, ByVal mColor As Drawing.Color)
		Try
			Mstr = Mstr & vbCrLf
			Mymain.RichTextBox1.SelectionColor = mColor
			Mymain.RichTextBox1.SelectedText = Mstr
			If Mymain.RichTextBox1.Visible = False Then
				Mymain.RichTextBox1.Visible = True
			End If
			Mymain.RichTextBox1.ScrollToCaret()
		Catch ex As Exception
			MsgBox(ex.Message)
		End Try
	End Sub
	''' <summary>
	''' Same as Add_Errors1, but it writes to RichTextBox2.
	''' </summary>
	Public Sub Add_Errors2(ByVal Mstr As String, ByVal mColor As Drawing.Color)
		Try
			Mstr = Mstr & vbCrLf
			Mymain.RichTextBox2.SelectionColor = mColor
			Mymain.RichTextBox2.SelectedText = Mstr
			If Mymain.RichTextBox2.Visible = False Then
				Mymain.RichTextBox2.Visible = True
			End If
			Mymain.RichTextBox2.ScrollToCaret()
		Catch ex As Exception
			MsgBox(ex.Message)
		End Try
	End Sub

	''' <summary>
	''' An empty path, or one that is not an existing directory, is ignored with no error.
	''' </summary>
	Public Sub RecursiveDirectoryDelete(ByVal path As String)
		If (path.ToString <> "") And IO.Directory.Exists(path) Then
			Dim di As IO.DirectoryInfo = New IO.DirectoryInfo(path)
			RecursiveDirectoryDelete(di)
		End If
	End Sub
	''' <summary>
	''' Depth-first: subdirectories are removed first, then the files, then the directory itself.
	''' </summary>
	Public Sub RecursiveDirectoryDelete(ByVal di As IO.DirectoryInfo)
		Dim dir As IO.DirectoryInfo
		Dim file As IO.FileInfo
		Dim i As Integer

		' Attributes are reset to Normal so read-only flags do not make the later deletes fail.
		di.Attributes = IO.FileAttributes.Normal
		Dim fiArray As IO.DirectoryInfo() = di.GetDirectories()
		' Resursivity
		i = 0
		Do While i < fiArray.Length
			dir = fiArray(i)
			Call RecursiveDirectoryDelete(dir)

			i = (i + 1)
		Loop

		' delete files
		Dim fArray As IO.FileInfo() = di.GetFiles()
		i = 0
		Do While i < fArray.Length
			file = fArray(i)
			' A read-only file cannot be deleted until its attributes are cleared.
			file.Attributes = IO.FileAttributes.Normal
			file.Delete()

			i = (i + 1)
		Loop

		' delete directory
		di.Delete(True)


	End Sub

	Public Sub RecursiveDirectoryCopy(ByVal sourcePath As String, ByVal destinationPath As String)
		If (sourcePath.ToString <> "") And IO.Directory.Exists(sourcePath) Then
			Dim sourceInfo As New IO.DirectoryInfo(sourcePath)
			Dim destinationInfo As New IO.DirectoryInfo(destinationPath)
			RecursiveDirectoryCopy(sourceInfo, destinationInfo)
		End If
	End Sub
	''' <summary>
	''' Creates the destination, recurses into a same-named folder for each subdirectory, then
	''' copies files, overwriting existing ones and clearing their attributes. As a side effect, the
	''' source directory's attributes are reset to Normal.
	''' </summary>
	Public Sub RecursiveDirectoryCopy(ByVal sourcedi As IO.DirectoryInfo, ByVal destinationdi As IO.DirectoryInfo)
		Dim dir As IO.DirectoryInfo
		Dim newdir As IO.DirectoryInfo
		Dim file As IO.FileInfo
		Dim newfile As IO.FileInfo
		Dim i As Integer

		sourcedi.Attributes = IO.FileAttributes.Normal
		destinationdi.Create()
		Dim fiArray As IO.DirectoryInfo() = sourcedi.GetDirectories()
		' Resursivity
		i = 0
		Do While i < fiArray.Length
			dir = fiArray(i)
			newdir = IO.Directory.CreateDirectory(System.IO.Path.Combine(destinationdi.FullName, dir.Name))
			Call RecursiveDirectoryCopy(dir, newdir)

			i = (i + 1)
		Loop

		' copy files
		Dim fArray As IO.FileInfo() = sourcedi.GetFiles()
		i = 0
		Do While i < fArray.Length
			file = fArray(i)
			newfile = file.CopyTo(System.IO.Path.Combine(destinationdi.FullName, file.Name), True)
			newfile.Attributes = IO.FileAttributes.Normal
			i = (i + 1)
		Loop

	End Sub

	''' <summary>
	''' Leaves an empty file with Normal attributes at mFileName. It deletes any existing file first
	''' and creates the parent folder. Folder errors are ignored; any other failure is written to
	''' the console and rethrown.
	''' </summary>
	Public Sub File_Create(ByVal mFileName As String)
		Dim fstream As FileStream
		Try
			' first delete file
			If System.IO.File.Exists(mFileName) = True Then
				System.IO.File.SetAttributes(mFileName, IO.FileAttributes.Normal)
				System.IO.File.Delete(mFileName)
			End If
			' create directory
			Try
				System.IO.Directory.CreateDirectory(Create_Folders(mFileName))
			Catch ex As Exception

			End Try
			fstream = New System.IO.FileStream(mFileName, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite, System.IO.FileShare.ReadWrite)
			fstream.Close()
			System.IO.File.SetAttributes(mFileName, IO.FileAttributes.Normal)
		Catch ex As Exception
			Console.Write("< File Create > {0}", ex.Message)
			Throw
		Finally
		End Try

	End Sub
	''' <summary>
	''' Returns the text before the last backslash: "C:\a\b.txt" gives "C:\a", and "C:\f.txt" gives
	''' "C:". With no backslash, or the last one at position 1 or 2, it returns "".
	''' </summary>
	Public Function Create_Folders(ByVal Path As String) As String
		Dim i As Integer = 0
		Dim mPos As Integer = -1
		Do While True
			' Leaves i at the 1-based position of the last backslash, or 0 if there is none.
			mPos = InStr(i + 1, Path, "\", CompareMethod.Text)
			If mPos = 0 Then Exit Do
			i = mPos
		Loop
		If i > 2 Then Return Mid(Path, 1, i - 1)
		Return ""
	End Function

	''' <summary>
	''' Deletes the file if it exists, clearing read-only first; every error is swallowed.
	''' </summary>
	Public Sub Delete_File(ByVal mFilename As String)
		Try
			' first delete file
			If System.IO.File.Exists(mFilename) = True Then
				System.IO.File.SetAttributes(mFilename, IO.FileAttributes.Normal)
				System.IO.File.Delete(mFilename)
			End If
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Writes ImageData to mFileName, replacing any existing file and creating its parent folder;
	''' errors go to the console and are rethrown.
	''' </summary>
	Public Sub Convert_BinaryToFile(ByVal ImageData() As Byte, ByVal mFileName As String)
		Dim memstream As MemoryStream
		Dim fstream As FileStream
		memstream = New MemoryStream(ImageData)
		Dim mArray() As Byte = memstream.ToArray()

		Try
			' first delete file
			If System.IO.File.Exists(mFileName) = True Then
				System.IO.File.SetAttributes(mFileName, IO.FileAttributes.Normal)
				System.IO.File.Delete(mFileName)
			End If
			' create directory
			Try
				System.IO.Directory.CreateDirectory(Create_Folders(mFileName))
			Catch ex As Exception

			End Try
			' regenerate file from DB
			fstream = New System.IO.FileStream(mFileName, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite, System.IO.FileShare.ReadWrite)

			' bytes array 
			Dim bw As BinaryWriter = New BinaryWriter(fstream)
			bw.Write(mArray)
			bw.Close()
			fstream.Close()
		Catch ex As Exception
			Console.Write("< File Convert > {0} " + ex.Message)
			Throw
		Finally
			If fstream IsNot Nothing Then fstream.Close()
		End Try
	End Sub
	''' <summary>
	''' Returns the trimmed text before the first mSep and, through ByRef, drops it and one more
	''' character from mStr. For example, "a, b,c" returns "a" and leaves " b,c". A leading
	''' separator returns "", and no separator returns the whole trimmed text and empties mStr. Only
	''' one character is skipped, so a multi-character mSep leaves its tail in mStr.
	''' </summary>
	Public Function Get_NextWord(ByRef mStr As String, Optional ByVal mSep As String = ",") As String
		Dim mPos As Integer = InStr(1, mStr, mSep, CompareMethod.Text)
		If mPos > 1 Then
			Get_NextWord = Trim(Mid(mStr, 1, mPos - 1))
			mStr = Mid(mStr, mPos + 1)
		ElseIf mPos = 1 Then
			Get_NextWord = ""
			mStr = Mid(mStr, mPos + 1)
		Else
			Get_NextWord = Trim(mStr)
			mStr = ""
		End If
	End Function

	''' <summary>
	''' Reads the whole file into the "FileContent" column of RS. An empty file leaves the column
	''' untouched.
	''' </summary>
	Public Sub Convert_FileToBinary(ByVal RS As DataRow, ByVal mFileName As String)
		Dim fstream As FileStream = Nothing
		Try
			fstream = New System.IO.FileStream(mFileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)

			Dim br As BinaryReader = New BinaryReader(fstream)

			If fstream.Length > 0 Then
				RS("FileContent") = br.ReadBytes(CInt(fstream.Length))
			End If
			br.Close()
		Catch ex As Exception
			' A folder or a deleted item has no file to read; a file that is there and cannot be
			' read is reported.
			If IO.File.Exists(mFileName) Then Add_Errors1("< File Read > " & mFileName & " " & ex.Message, ErrorColor)
		Finally
			If fstream IsNot Nothing Then fstream.Close()
		End Try
	End Sub

	''' <summary>
	''' Reverses two shifts, offset2 first and then offset1. If the result both begins and ends with
	''' one of the two fixed marker pairs, that pair is stripped; otherwise the shifted text is
	''' returned as is.
	''' </summary>
	Public Function decryptText(ByVal text As String, ByVal offset1 As Long, ByVal offset2 As Long) As String
		decryptText = text

		Dim str1 As String = "dkfgskdsfsddsg"
		Dim str2 As String = "gsifgakfasdf"

		Dim str3 As String = "jadfgdajkfkfsdf"
		Dim str4 As String = "iuetrfwegfk"


		If Not IsDBNull(text) Then
			decryptText = basicDecryptText(basicDecryptText(text, offset2), offset1)
			If decryptText.StartsWith(str1) = True And decryptText.EndsWith(str2) = True Then
				decryptText = Mid(decryptText, str1.Length + 1, decryptText.Length - str1.Length - str2.Length)
			ElseIf decryptText.StartsWith(str3) = True And decryptText.EndsWith(str4) = True Then
				decryptText = Mid(decryptText, str3.Length + 1, decryptText.Length - str3.Length - str4.Length)
			End If
		End If
	End Function


	''' <summary>
	''' Shifts each character code down by offset Mod 38 and adds 128 when the result drops below
	''' zero. For example, offset 40 gives a shift of 2, so 'A' (65) becomes 63 and code 1 becomes
	''' 127. A negative offset keeps its sign under Mod, so it shifts upward.
	''' </summary>
	Private Function basicDecryptText(ByVal text As String, ByVal offset As Long) As String
		basicDecryptText = text
		If Not IsDBNull(text) Then
			basicDecryptText = ""
			Dim i As Integer
			Dim real_offset As Integer
			Dim ch As Char
			Dim ascii_code As Integer
			Dim new_ascii_code As Integer

			real_offset = CInt(offset Mod 38)

			For i = 1 To text.Length

				ch = CChar(Mid(text, i, 1))
				ascii_code = Asc(ch)

				new_ascii_code = ascii_code - real_offset
				If new_ascii_code < 0 Then new_ascii_code += 128

				basicDecryptText = basicDecryptText & Chr(new_ascii_code)
			Next
		End If
	End Function

End Module
