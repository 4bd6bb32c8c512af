' Starts the stand-ins of stubs/ (see README):
'   sql PORT STOREFILE DATABASE USER PASSWORD   the SQL Server stand-in (TdsServer, tables in Store)
'   certifier PORT FOLDER                       the certifier stand-in (CertifierService)
'   put STOREFILE SERIE NUMERO JSONFILE         puts a document's invoice JSON into the store
Imports System.IO
Imports System.Threading

Module Program
    Sub Main(args As String())
        Select Case args(0)
            Case "sql"
                Dim server As New TdsServer(CInt(args(1)), New Store(args(2)), args(3), args(4), args(5))
                server.Start()
                Console.WriteLine($"SQL Server stand-in on 127.0.0.1,{server.Port}, database {args(3)}, tables in {args(2)}")
            Case "certifier"
                Call New CertifierService(CInt(args(1)), args(2)).Start()
                Console.WriteLine($"Certifier stand-in on http://127.0.0.1:{args(1)}/, certified documents in {args(2)}")
            Case "put"
                Call New Store(args(1)).Put(args(2), args(3), File.ReadAllText(args(4)))
                Return
        End Select
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
