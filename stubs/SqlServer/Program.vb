' Stand-in for SQL Server: listens for TDS on loopback and hands every statement on to PostgreSQL.
Module Program
    Public ReadOnly Ajustes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Sub Main(args As String())
        Dim ini = If(args.Length > 0, args(0), Path.Combine(AppContext.BaseDirectory, "settings.ini"))
        For Each l In File.ReadAllLines(ini)
            Dim p = l.IndexOf("="c)
            If p > 0 Then Ajustes(l.Substring(0, p).Trim()) = l.Substring(p + 1).Trim()
        Next
        ' Only loopback is used: unlike a SQL Server open to TCP, no other machine can connect.
        Dim escucha As New TcpListener(IPAddress.Loopback, CInt(Ajustes("port")))
        escucha.Start()
        Console.Error.WriteLine("SqlServer stand-in on 127.0.0.1:" & Ajustes("port") & " -> PostgreSQL " & Ajustes("pghost") & ":" & Ajustes("pgport") & "/" & Ajustes("pgdatabase"))
        Do
            Dim c = escucha.AcceptTcpClient()
            Task.Run(Sub() Call New Sesion(c).Atender())
        Loop
    End Sub
End Module
