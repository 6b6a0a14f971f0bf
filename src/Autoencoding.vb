Option Strict On
Option Explicit On
Option Compare Binary

Imports System.IO
Imports System.Runtime.InteropServices


Public NotInheritable Class Autoencoding

	''' <summary>
	''' Sentinel results of GetStreamCodePage; both are negative, so they cannot clash with a real
	''' code page number.
	''' </summary>
	Public Const CodePage_Binary As Integer = -1, CodePage_Unknown As Integer = -2
	Private Shared ReadOnly BOM_UTF16_BigEndian() As Byte = {&HFE, &HFF},
	BOM_UTF16_LittleEndian() As Byte = {&HFF, &HFE},
	BOM_UTF32_BigEndian() As Byte = {&H0, &H0, &HFE, &HFF},
	BOM_UTF32_LittleEndian() As Byte = {&HFF, &HFE, &H0, &H0},
	BOM_UTF8() As Byte = {&HEF, &HBB, &HBF}

	Public Shared ReadOnly CodePage_UTF16_BigEndian,
		CodePage_UTF16_LittleEndian, CodePage_UTF32_BigEndian, CodePage_UTF32_LittleEndian, CodePage_UTF8 As Integer
	Shared Sub New()
		CodePage_UTF16_BigEndian = 1201
		CodePage_UTF16_LittleEndian = 1200
		CodePage_UTF32_BigEndian = 12001
		CodePage_UTF32_LittleEndian = 12000
		CodePage_UTF8 = 65001
	End Sub


	''' <summary>
	''' Rewinds the stream and checks up to the first eight bytes against the known byte order
	''' marks. Without a mark, it scans the first 64 KiB: any zero byte means binary, and no zero
	''' byte means the system ANSI code page. An IOException gives CodePage_Unknown. The stream is
	''' not closed and is left after the last read.
	''' </summary>
	Public Shared Function GetStreamCodePage(ByVal mstream As Stream) As Integer
		Dim fstream As Stream = mstream
		Try
			Dim BOMbyte(7) As Byte, bytes() As Byte, N As Integer, cnt As Integer

			fstream.Seek(0, SeekOrigin.Begin)
			cnt = fstream.Read(BOMbyte, 0, BOMbyte.Length)

			' The UTF-32 little-endian mark starts with the UTF-16 little-endian mark FF FE, so it
			' must be tested first or such files would be reported as UTF-16.
			If CompareBytes(BOM_UTF32_LittleEndian, BOMbyte, cnt) Then Return CodePage_UTF32_LittleEndian
			If CompareBytes(BOM_UTF32_BigEndian, BOMbyte, cnt) Then Return CodePage_UTF32_BigEndian
			If CompareBytes(BOM_UTF16_LittleEndian, BOMbyte, cnt) Then Return CodePage_UTF16_LittleEndian
			If CompareBytes(BOM_UTF16_BigEndian, BOMbyte, cnt) Then Return CodePage_UTF16_BigEndian
			If CompareBytes(BOM_UTF8, BOMbyte, cnt) Then Return CodePage_UTF8

			' Index 65535 gives 65536 bytes; a zero byte beyond this point is never seen.
			ReDim bytes(65535)
			fstream.Seek(0, SeekOrigin.Begin)
			cnt = fstream.Read(bytes, 0, bytes.Length)
			For N = 0 To cnt - 1
				If bytes(N) = 0 Then Return CodePage_Binary
			Next

			Return CodePage_ANSI
		Catch ex As IOException
			Return CodePage_Unknown
		End Try
	End Function

	''' <summary>
	''' The count check runs before indexing, so a short read fails instead of comparing stale
	''' buffer bytes; for example, 2 bytes read cannot match a 4-byte UTF-32 mark.
	''' </summary>
	Private Shared Function CompareBytes(ByVal expected() As Byte, ByVal toCompare() As Byte, ByVal bytesRead As Integer) As Boolean
		If bytesRead < expected.Length Then Return False
		For N As Integer = 0 To expected.Length - 1
			If expected(N) <> toCompare(N) Then Return False
		Next
		Return True
	End Function

    <DllImport("Kernel32.dll", EntryPoint:="GetACP")> _
    Private Shared Function GetACP() As UInteger
    End Function

	Public Shared ReadOnly Property CodePage_ANSI() As Integer
		Get
			' GetACP is called on every access, so the value follows the system's current ANSI
			' code page.
			Return CInt(GetACP())
		End Get
	End Property

End Class
