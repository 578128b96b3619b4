' Stand-in for the outside web services: shared helpers to read requests, write answers and keep what was posted.
Imports System.Collections.Specialized

Public Module Http
    Public ReadOnly JsonOpties As New JsonSerializerOptions With {.WriteIndented = True}

    Public Async Function LeesTekstAsync(ctx As HttpListenerContext) As Task(Of String)
        Using r As New StreamReader(ctx.Request.InputStream, If(ctx.Request.ContentEncoding, Encoding.UTF8))
            Return Await r.ReadToEndAsync()
        End Using
    End Function

    Public Async Function LeesJsonAsync(ctx As HttpListenerContext) As Task(Of JsonNode)
        Dim tekst = Await LeesTekstAsync(ctx)
        Return If(String.IsNullOrWhiteSpace(tekst), Nothing, JsonNode.Parse(tekst))
    End Function

    ''' <summary>A form body (application/x-www-form-urlencoded) as name/value pairs.</summary>
    Public Async Function LeesFormulierAsync(ctx As HttpListenerContext) As Task(Of NameValueCollection)
        Return System.Web.HttpUtility.ParseQueryString(Await LeesTekstAsync(ctx))
    End Function

    Public Function Query(ctx As HttpListenerContext) As NameValueCollection
        Return System.Web.HttpUtility.ParseQueryString(ctx.Request.Url.Query)
    End Function

    Public Async Function SchrijfAsync(ctx As HttpListenerContext, status As Integer, inhoud As Byte(), soort As String) As Task
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = soort
        ctx.Response.ContentLength64 = inhoud.Length
        Await ctx.Response.OutputStream.WriteAsync(inhoud)
        ctx.Response.Close()
    End Function

    Public Function TekstAsync(ctx As HttpListenerContext, status As Integer, tekst As String, Optional soort As String = "text/plain; charset=utf-8") As Task
        Return SchrijfAsync(ctx, status, Encoding.UTF8.GetBytes(If(tekst, "")), soort)
    End Function

    Public Function JsonAsync(ctx As HttpListenerContext, status As Integer, waarde As Object) As Task
        Dim tekst = If(TypeOf waarde Is JsonNode, DirectCast(waarde, JsonNode).ToJsonString(JsonOpties), JsonSerializer.Serialize(waarde, JsonOpties))
        Return TekstAsync(ctx, status, tekst, "application/json; charset=utf-8")
    End Function

    ''' <summary>A zip archive of text files (name, UTF-8 content without BOM), as the served xlsx and zip files are.</summary>
    Public Function Zip(bestanden As IDictionary(Of String, String)) As Byte()
        Using mem As New MemoryStream()
            Using archief As New System.IO.Compression.ZipArchive(mem, System.IO.Compression.ZipArchiveMode.Create, True)
                For Each b In bestanden
                    Using s As New StreamWriter(archief.CreateEntry(b.Key).Open(), New UTF8Encoding(False))
                        s.Write(b.Value)
                    End Using
                Next
            End Using
            Return mem.ToArray()
        End Using
    End Function
End Module

''' <summary>What a service keeps: a JSON object in memory, saved to its own file in the data folder on each change.</summary>
Public Class Opslag
    Private ReadOnly _pad As String
    Public ReadOnly Property Data As JsonObject

    Public Sub New(naam As String)
        _pad = Path.Combine(Program.DataMap, naam & ".json")
        Data = If(File.Exists(_pad), TryCast(JsonNode.Parse(File.ReadAllText(_pad)), JsonObject), Nothing)
        If Data Is Nothing Then Data = New JsonObject()
    End Sub

    ''' <summary>The array under <paramref name="naam"/>, made when absent.</summary>
    Public Function Lijst(naam As String) As JsonArray
        SyncLock Me
            If Data(naam) Is Nothing Then Data(naam) = New JsonArray()
            Return Data(naam).AsArray()
        End SyncLock
    End Function

    Public Sub Bewaar()
        SyncLock Me
            File.WriteAllText(_pad, Data.ToJsonString(Http.JsonOpties))
        End SyncLock
    End Sub
End Class
