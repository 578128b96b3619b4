Imports System.IO
Imports System.Text.Json

''' <summary>Runs 003's TaltenixCrystalPdf.exe under mono, against the Crystal runtime stand-in (stubs/CrystalRuntime).</summary>
Public Class CrystalPdfTests
    <Fact>
    Public Sub OpdrachtZetLocatieFormulesEnParametersInDePdf()
        ' Each test works in its own new temporary folder and deletes it at the end, so runs never
        ' see each other's layouts, jobs or PDFs.
        Dim map = Directory.CreateTempSubdirectory("crystalpdf").FullName
        ' The stand-in takes the layout's tables, formulas and parameters from this description.
        File.WriteAllText(Path.Combine(map, "lay-out.rpt"),
            "{""Tabellen"": [{""Naam"": ""invoice"", ""Locatie"": ""Oud.dbo.invoice"", ""Velden"": [""id""]}], ""Formules"": {""Cur"": ""'EUR'"", ""Language"": ""1""}, ""Parameters"": [""Nummer""]}")
        Dim opdracht = Path.Combine(map, "opdracht.json")
        File.WriteAllText(opdracht, JsonSerializer.Serialize(New With {
            .Rpt = Path.Combine(map, "lay-out.rpt"), .Pdf = Path.Combine(map, "uit", "factuur.pdf"), .Server = "127.0.0.1", .Database = "DEMO", .Gebruiker = "sa",
            .Formules = New Dictionary(Of String, String) From {{"Cur", "'USD'"}}, .Parameters = New Dictionary(Of String, String) From {{"Nummer", "12"}}}))

        ' ArgumentList passes the exe path and the job path as separate arguments, so paths with
        ' spaces still reach mono whole.
        Dim start As New ProcessStartInfo("mono") With {.RedirectStandardOutput = True}
        start.ArgumentList.Add(Exe())
        start.ArgumentList.Add(opdracht)
        Using proces = Process.Start(start)
            ' Standard output is read to the end before WaitForExit, because waiting first could
            ' block for good once the child fills the redirected pipe.
            Dim resultaat = JsonDocument.Parse(proces.StandardOutput.ReadToEnd()).RootElement
            proces.WaitForExit()
            Assert.Equal("", resultaat.GetProperty("Fout").GetString())
            Assert.Equal(0, proces.ExitCode)
            ' Latin1 maps every byte to one character, so the binary PDF can be searched as text.
            Dim pdf = File.ReadAllText(resultaat.GetProperty("Pdf").GetString(), Text.Encoding.Latin1)
            Assert.StartsWith("%PDF-", pdf)
            ' The job's server and database settings must replace the layout's location
            ' Oud.dbo.invoice with DEMO.TALTENIX.invoice, the job's Cur formula must override the
            ' layout's 'EUR', and Language must keep the layout's value 1.
            Assert.Contains("Table invoice = DEMO.TALTENIX.invoice", pdf)
            Assert.Contains("Formula {@Cur} = 'USD'", pdf)
            Assert.Contains("Formula {@Language} = 1", pdf)
            Assert.Contains("Parameter Nummer = 12", pdf)
        End Using
        ' The exe is expected to delete its job file once it has finished.
        Assert.False(File.Exists(opdracht))
        Directory.Delete(map, True)
    End Sub

    <Fact>
    Public Sub OntbrekendeLayoutEnGeenOpdrachtGevenHunFoutcode()
        Dim map = Directory.CreateTempSubdirectory("crystalpdf").FullName
        Dim opdracht = Path.Combine(map, "opdracht.json")
        File.WriteAllText(opdracht, JsonSerializer.Serialize(New With {.Rpt = Path.Combine(map, "weg.rpt"), .Pdf = Path.Combine(map, "x.pdf")}))
        ' A missing layout must give exit code 1, and a run with no job argument must give exit
        ' code 2.
        Assert.Equal((1, "Lay-out niet gevonden"), Draai(opdracht))
        Assert.Equal(2, Draai().Item1)
        Directory.Delete(map, True)
    End Sub

    ''' <summary>Runs the exe under mono; gives its exit code and the start of its Fout.</summary>
    Private Shared Function Draai(ParamArray args As String()) As (Integer, String)
        Dim start As New ProcessStartInfo("mono") With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        start.ArgumentList.Add(Exe())
        For Each a In args : start.ArgumentList.Add(a) : Next
        Using proces = Process.Start(start)
            Dim uit = proces.StandardOutput.ReadToEnd()
            proces.WaitForExit()
            ' Output that does not start with "{" is not parsed, so a run that prints no JSON
            ' still returns its exit code, with an empty Fout.
            Dim fout = If(uit.StartsWith("{"), JsonDocument.Parse(uit).RootElement.GetProperty("Fout").GetString(), "")
            ' Only the text before the first colon is kept, so a message such as "Lay-out niet
            ' gevonden: <path>" compares as "Lay-out niet gevonden" whatever path follows.
            Return (proces.ExitCode, fout.Split(":"c)(0))
        End Using
    End Function

    ''' <summary>The exe as 003's build leaves it (003_PrivoNixCrystalPdf/src/bin/&lt;configuration&gt;/net48), the newest if there are several.</summary>
    Friend Shared Function Exe() As String
        Dim map = New DirectoryInfo(AppContext.BaseDirectory)
        ' This walks up from the test's output folder until a parent holds 003_PrivoNixCrystalPdf,
        ' so that folder must exist somewhere above it.
        Do Until Directory.Exists(Path.Combine(map.FullName, "003_PrivoNixCrystalPdf"))
            map = map.Parent
        Loop
        ' The newest exe by last write time wins, so a fresh build is chosen over an older one in
        ' another configuration folder; First throws when nothing has been built.
        Return Directory.GetFiles(Path.Combine(map.FullName, "003_PrivoNixCrystalPdf", "src", "bin"), "TaltenixCrystalPdf.exe", SearchOption.AllDirectories) _
            .OrderByDescending(Function(f) File.GetLastWriteTimeUtc(f)).First()
    End Function
End Class
