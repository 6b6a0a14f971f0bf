' SQL Server stand-in: the types shared by the TDS front end (TdsServer.vb) and the engine (Engine.vb).

''' <summary>A column of a result set: what COLMETADATA, TABNAME and COLINFO carry.</summary>
Public Class SqlColumn
	Public Name As String
	''' <summary>SQL Server type name in lower case (int, nvarchar, datetime ...).</summary>
	Public SqlType As String = "nvarchar"
	''' <summary>Characters or bytes; -1 for max.</summary>
	Public MaxLength As Integer = 4000
	Public Precision As Byte = 18
	Public Scale As Byte
	Public Nullable As Boolean = True
	Public IsIdentity, IsKey As Boolean
	''' <summary>db.dbo.table and its column; Nothing for an expression.</summary>
	Public BaseTable, BaseColumn As String
End Class

''' <summary>Rows hold .NET values of the columns' types; DBNull.Value for NULL.</summary>
Public Class SqlResultSet
	Public Columns As New List(Of SqlColumn)
	Public Rows As New List(Of Object())
End Class

''' <summary>The outcome of one statement: a result set, or a row count (-1 when none applies).</summary>
Public Class SqlOutcome
	Public ResultSet As SqlResultSet
	Public RowCount As Integer = -1
End Class

''' <summary>An error answered with SQL Server's number and text.</summary>
Public Class SqlServerError
	Inherits Exception
	Public Number As Integer
	Public Sub New(ByVal number As Integer, ByVal message As String)
		MyBase.New(message)
		Me.Number = number
	End Sub
End Class

''' <summary>A parameter of an RPC; Name with "@".</summary>
Public Class SqlParam
	Public Name As String
	Public Value As Object
End Class

''' <summary>One client connection.</summary>
Public Class Session
	Public Id As Integer
	Public Database As String = "master"
	''' <summary>SET FMTONLY ON: result sets without rows.</summary>
	Public FmtOnly As Boolean
	''' <summary>SCOPE_IDENTITY() as SQL text.</summary>
	Public LastId As String = "NULL"
	''' <summary>Set by the front end: ends the connection (KILL).</summary>
	Public Kill As Action
End Class
