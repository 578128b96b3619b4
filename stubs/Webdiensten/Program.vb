' Stand-in for the outside web services (not those services): one HttpListener on 127.0.0.1, port PRIVONIX_WEBPORT
' (default 18090), data folder PRIVONIX_WEBDATA (default /tmp/privonix-web). Each service is a class implementing
' IDienst in its own file, under its own path prefix; this file only finds them and hands each request on.
Imports System.Reflection

Public Interface IDienst
    ''' <summary>Path prefix of this service, e.g. "/exact/".</summary>
    ReadOnly Property Prefix As String
    ''' <summary>Answers one request; <paramref name="pad"/> is the path after the prefix (no leading slash).</summary>
    Function BehandelAsync(ctx As HttpListenerContext, pad As String) As Task
End Interface

Module Program
    Public ReadOnly Property DataMap As String =
        If(Environment.GetEnvironmentVariable("PRIVONIX_WEBDATA"), Path.Combine(Path.GetTempPath(), "privonix-web"))

    Function Main(args As String()) As Integer
        Dim poort = If(Environment.GetEnvironmentVariable("PRIVONIX_WEBPORT"), "18090")
        For i = 0 To args.Length - 2
            If args(i) = "--port" Then poort = args(i + 1)
        Next
        Directory.CreateDirectory(DataMap)
        Dim diensten = Assembly.GetExecutingAssembly().GetTypes().
            Where(Function(t) GetType(IDienst).IsAssignableFrom(t) AndAlso Not t.IsInterface AndAlso Not t.IsAbstract).
            Select(Function(t) CType(Activator.CreateInstance(t), IDienst)).
            OrderByDescending(Function(d) d.Prefix.Length).ToList()
        Dim luisteraar As New HttpListener()
        luisteraar.Prefixes.Add($"http://127.0.0.1:{poort}/")
        luisteraar.Start()
        Console.WriteLine($"Webdiensten op http://127.0.0.1:{poort}/ ({String.Join(", ", diensten.Select(Function(d) d.Prefix))})")
        While True
            Dim ctx = luisteraar.GetContext()
            Task.Run(Function() BehandelAsync(ctx, diensten))
        End While
        Return 0
    End Function

    Private Async Function BehandelAsync(ctx As HttpListenerContext, diensten As List(Of IDienst)) As Task
        Dim pad = ctx.Request.Url.AbsolutePath
        Try
            Dim dienst = diensten.FirstOrDefault(Function(d) pad.StartsWith(d.Prefix, StringComparison.OrdinalIgnoreCase))
            If dienst Is Nothing Then
                Await Http.TekstAsync(ctx, 404, "Onbekende dienst: " & pad)
            Else
                Await dienst.BehandelAsync(ctx, pad.Substring(dienst.Prefix.Length))
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString())
            Try
                Http.TekstAsync(ctx, 500, ex.Message).Wait()
            Catch
            End Try
        End Try
        Console.WriteLine($"{ctx.Request.HttpMethod} {ctx.Request.Url.PathAndQuery} -> {ctx.Response.StatusCode}")
    End Function
End Module
