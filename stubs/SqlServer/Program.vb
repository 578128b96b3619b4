' SQL Server stand-in (not SQL Server): the listener. Accepts TDS clients (Microsoft.Data.SqlClient) on 127.0.0.1 and
' runs each session on its own thread against PostgreSQL. Arguments: --port N (default 14333), --pg "Npgsql connection string".

Module Program

    Sub Main(args As String())
        Dim poort = 14333, pg = "Host=127.0.0.1;Port=5433;Username=postgres;Database=taltenix"
        For i = 0 To args.Length - 2
            If args(i) = "--port" Then poort = Integer.Parse(args(i + 1))
            If args(i) = "--pg" Then pg = args(i + 1)
        Next
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        ThreadPool.SetMinThreads(64, 64)                ' requests block on PostgreSQL: no slow pool growth when 16 pools open at once
        Dim cert As X509Certificate2
        Using sleutel = RSA.Create(2048)
            Dim aanvraag As New CertificateRequest("CN=localhost", sleutel, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            Using tijdelijk = aanvraag.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddYears(5))
                cert = X509CertificateLoader.LoadPkcs12(tijdelijk.Export(X509ContentType.Pfx), Nothing)
            End Using
        End Using
        Dim luisteraar As New TcpListener(Net.IPAddress.Loopback, poort)
        luisteraar.Start()
        Console.WriteLine($"SQL Server stand-in op 127.0.0.1,{poort} -> PostgreSQL {pg}")
        Do
            Dim client = luisteraar.AcceptTcpClient()
            client.NoDelay = True
            Dim sessie As New TdsVerbinding(client, cert, pg, New TsqlUitvoerder())
            Dim draad As New Thread(AddressOf sessie.Draai) With {.IsBackground = True}
            draad.Start()
        Loop
    End Sub
End Module
