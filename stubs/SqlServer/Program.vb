' SQL Server stand-in (stands in for Microsoft SQL Server): a TDS server over SQLite files.
' Start: SqlServer [address,port] [data folder]   (defaults 127.0.0.1,1433 and "data")
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
	Sub Main(ByVal args As String())
		Dim ep = If(args.Length > 0, args(0), "127.0.0.1,1433").Split(","c)
		Dim folder = If(args.Length > 1, args(1), "data")
		Dim eng As New Engine(folder)
		Dim listener As New TcpListener(IPAddress.Parse(ep(0)), If(ep.Length > 1, CInt(ep(1)), 1433))
		listener.Start()
		Console.WriteLine("SQL Server stand-in listening on " & String.Join(",", ep) & ", data in " & folder)
		Do
			Dim c As New TdsConnection(listener.AcceptTcpClient(), eng)
			Dim t As New Thread(AddressOf c.Serve) With {.IsBackground = True}
			t.Start()
		Loop
	End Sub
End Module
