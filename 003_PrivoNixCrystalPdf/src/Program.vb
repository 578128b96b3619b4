' A console tool that either lists a Crystal report's tables and formulas (with --info) or renders
' a report to PDF from a JSON job file. In job mode, Main reads and then deletes the job file, and
' Maak opens the layout through the Crystal runtime COM object. Maak rewires database locations,
' formulas, parameters, selection and sorting, optionally writes a QR image and imports a logo
' subreport, then exports the PDF. Every helper appends to the shared _log list, which Main
' attaches to the result and prints as JSON on standard output. The exit code is 0 when Fout is
' empty, 1 otherwise, and 2 when no argument is given.
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.Json

Module Program
    ''' <summary>
    ''' Numeric values of Crystal runtime enumerations, declared here because the runtime is reached
    ''' late-bound through CreateObject.
    ''' </summary>
    Private Const crOpenReportByTempCopy As Integer = 1
    Private Const crSubreportObject As Integer = 5
    Private Const crEDTDiskFile As Integer = 1
    Private Const crEFTPortableDocFormat As Integer = 31
    Private Const crCrystalSyntaxFormula As Integer = 0
    Private Const crAscendingOrder As Integer = 0

    ''' <summary>
    ''' The log is module-level so every helper can append to it, and Main emits it even when
    ''' rendering throws.
    ''' </summary>
    Private ReadOnly _log As New List(Of String)

    <STAThread>
    Function Main(args As String()) As Integer
        ' The --info form is checked before the argument count, so "--info x" is never read as a
        ' job file.
        If args.Length >= 2 AndAlso args(0) = "--info" Then
            Return Info(args(1))
        End If
        If args.Length < 1 Then
            Console.Error.WriteLine("Gebruik: RenlaVik opdracht.json | --info lay-out.rpt")
            Return 2
        End If
        Dim res As New CrystalResultaat()
        Try
            Dim jsonTekst = File.ReadAllText(args(0))
            Try
                ' The job file is deleted before it is parsed, so it is gone even when the JSON
                ' turns out to be invalid; a failed delete is ignored.
                File.Delete(args(0))
            Catch
            End Try
            ' Any exception from reading, parsing or rendering ends up in Fout, so a JSON result
            ' is still printed.
            res = Maak(JsonSerializer.Deserialize(Of CrystalOpdracht)(jsonTekst))
        Catch ex As Exception
            res.Fout = ex.Message
        End Try
        res.Logboek = _log
        Console.Out.Write(JsonSerializer.Serialize(res))
        Return If(res.Fout = "", 0, 1)
    End Function

    Private Function Maak(o As CrystalOpdracht) As CrystalResultaat
        ' A missing layout returns before the COM runtime is created.
        If Not File.Exists(o.Rpt) Then Return New CrystalResultaat() With {.Fout = $"Lay-out niet gevonden: {o.Rpt}"}
        Dim app = CreateObject("CrystalRuntime.Application.11")
        Dim rpt = app.OpenReport(o.Rpt, crOpenReportByTempCopy)
        ' The Finally block releases the report and application objects after both success and
        ' failure.
        Try
            ' Database-locatie — hoofdrapport én alle subrapporten
            ZetLocatie(rpt, o, "hoofdrapport")
            ZetFormules(rpt, o.Formules, "hoofdrapport")
            ZetParameters(rpt, o.Parameters)

            If o.QrTekst <> "" AndAlso o.QrBestand <> "" Then MaakQr(o.QrTekst, o.QrBestand)
            ' The syntax is set before the selection formula is assigned, so Selectie is read as
            ' Crystal syntax.
            rpt.FormulaSyntax = crCrystalSyntaxFormula
            If o.Selectie <> "" Then rpt.RecordSelectionFormula = o.Selectie
            If o.Sortering <> "" Then ZetSortering(rpt, o.Sortering)

            ' Each subreport gets the same table rewiring, plus its own formulas when Subformules
            ' has an entry under its exact name; parameters and sorting apply only to the main
            ' report.
            For Each sectie In rpt.Sections
                For Each obj In sectie.ReportObjects
                    If obj.Kind = crSubreportObject Then
                        Dim naam As String = obj.SubreportName
                        Dim subrapport = rpt.OpenSubreport(naam)
                        ZetLocatie(subrapport, o, naam)
                        Dim subFormules As Dictionary(Of String, String) = Nothing
                        If o.Subformules.TryGetValue(naam, subFormules) Then ZetFormules(subrapport, subFormules, naam)
                    End If
                Next
            Next

            If o.LogoRpt <> "" AndAlso File.Exists(o.LogoRpt) Then
                ' This runs after the subreport loop, so the imported logo's tables keep their own
                ' locations. It is placed in section 1 at position 0,0.
                Dim logo = rpt.Sections(1).ImportSubreport(o.LogoRpt, 0, 0)
                logo.BorderColor = &HFFFFFF
                _log.Add("logo.rpt ingevoegd")
            End If

            Directory.CreateDirectory(Path.GetDirectoryName(o.Pdf))
            rpt.DisplayProgressDialog = False
            rpt.ExportOptions.DiskFileName = o.Pdf
            rpt.ExportOptions.DestinationType = crEDTDiskFile
            rpt.ExportOptions.FormatType = crEFTPortableDocFormat
            rpt.ExportOptions.PDFExportAllPages = True
            rpt.Export(False)
            Dim paginas As Integer = 0
            Try
                ' If the runtime cannot report a page count, the count stays 0 instead of failing
                ' the job.
                paginas = CInt(rpt.PrintingStatus.NumberOfPages)
            Catch
            End Try
            Return New CrystalResultaat() With {.Pdf = o.Pdf, .Paginas = paginas}
        Finally
            If Marshal.IsComObject(rpt) Then Marshal.FinalReleaseComObject(rpt)
            If Marshal.IsComObject(app) Then Marshal.FinalReleaseComObject(app)
        End Try
    End Function

    Private Sub ZetLocatie(rapport As Object, o As CrystalOpdracht, wat As String)
        For Each tab As Object In rapport.Database.Tables
            Dim naam As String = tab.Name
            ' Only the last dot-separated part of the old location is kept. For example,
            ' "Oud.dbo.Klant" becomes "Klant", and the new location is "<db>.TALTENIX.Klant".
            Dim kaleNaam = CStr(tab.Location).Split("."c).Last()
            ' Routing is by table name, not location: names listed in Systeemtabellen go to
            ' SysteemDatabase, and all others go to Database.
            Dim db As String = If(o.Systeemtabellen.Contains(naam), o.SysteemDatabase, o.Database)
            ' SetLogOnInfo below is still called when Gebruiker is empty, with the empty user and
            ' password.
            If o.Gebruiker = "" Then
                ' Verbinding met geïntegreerde beveiliging.
                ' Onschadelijk als de versie dit niet kent.
                Try
                    tab.ConnectionProperties.Item("Integrated Security") = True
                Catch
                End Try
            End If
            tab.SetLogOnInfo(o.Server, db, o.Gebruiker, o.Wachtwoord)
            tab.Location = db & ".TALTENIX." & kaleNaam
            _log.Add($"{wat}: {naam} → {tab.Location}")
        Next
    End Sub

    Private Sub ZetParameters(rapport As Object, parameters As Dictionary(Of String, String))
        ' A parameter missing from the layout is only logged, so the remaining parameters are
        ' still set.
        If parameters Is Nothing Then Exit Sub
        For Each p In parameters
            Try
                rapport.ParameterFields.GetItemByName(p.Key).AddCurrentValue(p.Value)
                _log.Add($"parameter {p.Key}")
            Catch ex As Exception
                _log.Add($"parameter {p.Key} niet in de lay-out ({ex.Message})")
            End Try
        Next
    End Sub

    Private Sub MaakQr(tekst As String, bestand As String)
        ' The QR code uses error correction level L and 10-pixel modules with quiet zones. It is
        ' then scaled to 100x100 pixels and saved as JPEG, replacing any existing file.
        Using generator As New QRCoder.QRCodeGenerator()
            Using data = generator.CreateQrCode(tekst, QRCoder.QRCodeGenerator.ECCLevel.L, True)
                Using code As New QRCoder.QRCode(data)
                    Using bmp = code.GetGraphic(10, Color.Black, Color.White, drawQuietZones:=True)
                        Using klein As New Bitmap(bmp, 100, 100)
                            Directory.CreateDirectory(Path.GetDirectoryName(bestand))
                            If File.Exists(bestand) Then File.Delete(bestand)
                            klein.Save(bestand, Imaging.ImageFormat.Jpeg)
                        End Using
                    End Using
                End Using
            End Using
        End Using
        _log.Add($"QR-code geschreven: {bestand}")
    End Sub

    Private Sub ZetFormules(rapport As Object, formules As Dictionary(Of String, String), wat As String)
        ' With no formulas supplied, every layout formula keeps its text.
        If formules Is Nothing OrElse formules.Count = 0 Then Exit Sub
        For Each ff In rapport.FormulaFields
            ' The braces and @ are stripped so the field name matches the dictionary keys; for
            ' example, "{@Totaal}" becomes "Totaal".
            Dim naam As String = CStr(ff.Name).TrimStart("{"c, "@"c).TrimEnd("}"c)
            ' Test-hook: formules die in TALTENIX_PDF_ZONDER staan, worden niet vervangen.
            Dim zonder = (Environment.GetEnvironmentVariable("TALTENIX_PDF_ZONDER") & "").Split(","c)
            ' Names listed in TALTENIX_PDF_ZONDER keep their layout text even when Formules
            ' supplies one.
            If zonder.Contains(naam) Then Continue For
            Dim tekst As String = Nothing
            ' Formulas without a key in the dictionary keep their layout text.
            If formules.TryGetValue(naam, tekst) Then
                ff.Text = tekst
                _log.Add($"{wat}: formule {naam}")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Stelt de sorteervelden in; de bestaande lay-out-sortering wordt eerst gewist.
    ''' </summary>
    Private Sub ZetSortering(rpt As Object, velden As String)
        ' Eerst de bestaande lay-out-sortering leegmaken.
        Do While rpt.RecordSortFields.Count > 0
            ' Index 1 is deleted repeatedly because the collection shrinks after each delete until
            ' Count reaches 0.
            rpt.RecordSortFields.Delete(1)
        Loop
        ' Sortering is a semicolon-separated list, and blank entries are skipped. "{Klant.Naam};
        ' Klant.Plaats" adds two ascending sort fields in that order.
        For Each veld As String In velden.Split(";"c).Select(Function(v) v.Trim()).Where(Function(v) v <> "")
            VoegSorteringToe(rpt, veld)
        Next
    End Sub

    ''' <summary>
    ''' Voegt één sorteerveld (tabel.veld) toe: zoekt het veld in de databasetabellen
    ''' op database-veldnaam of op volledige veldnaam.
    ''' </summary>
    Private Sub VoegSorteringToe(rpt As Object, veld As String)
        ' Accolades weghalen en splitsen in tabel en veld:
        Dim delen = veld.Trim("{"c, "}"c).Split("."c)
        ' Entries that do not split into exactly table and field are skipped without a log line.
        If delen.Length <> 2 Then Exit Sub

        For Each tabel In rpt.Database.Tables
            If Not String.Equals(CStr(tabel.Name), delen(0), StringComparison.OrdinalIgnoreCase) Then Continue For
            For Each dbveld In tabel.Fields
                ' The table must match delen(0) case-insensitively. The field then matches when
                ' its database name equals delen(1), or when its Name equals the whole entry as
                ' given, braces included. For "{Klant.Naam}" that gives delen = ("Klant", "Naam").
                If String.Equals(CStr(dbveld.DatabaseFieldName), delen(1), StringComparison.OrdinalIgnoreCase) _
                   OrElse String.Equals(CStr(dbveld.Name), veld, StringComparison.OrdinalIgnoreCase) Then
                    rpt.RecordSortFields.Add(dbveld, crAscendingOrder)
                    _log.Add($"sortering op {veld}")
                    ' Only the first matching field is added.
                    Return
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Prints the tables and formulas of the main report and of every subreport found in its
    ''' sections, and always returns 0.
    ''' </summary>
    Private Function Info(pad As String) As Integer
        Dim app = CreateObject("CrystalRuntime.Application.11")
        Dim rpt = app.OpenReport(pad, crOpenReportByTempCopy)
        Console.WriteLine($"Rapport: {pad}")
        Toon(rpt, "  ")
        For Each sectie In rpt.Sections
            For Each obj In sectie.ReportObjects
                If obj.Kind = crSubreportObject Then
                    Console.WriteLine($"  Subrapport '{obj.SubreportName}' (sectie {sectie.Name})")
                    Toon(rpt.OpenSubreport(obj.SubreportName), "    ")
                End If
            Next
        Next
        Return 0
    End Function

    Private Sub Toon(rapport As Object, inspring As String)
        For Each tab As Object In rapport.Database.Tables
            Dim driver As String = ""
            Try
                ' Reading the driver name may fail, so it then stays empty.
                driver = CStr(tab.DllName)
            Catch
            End Try
            Console.WriteLine($"{inspring}tabel {tab.Name} = {tab.Location}  [{driver}]")
        Next
        For Each ff In rapport.FormulaFields
            ' Line breaks are flattened and text longer than 140 characters is cut, keeping each
            ' formula on one output line.
            Dim tekst As String = CStr(ff.Text).Replace(vbCr, " ").Replace(vbLf, " ")
            Console.WriteLine($"{inspring}formule {ff.Name} = {If(tekst.Length > 140, tekst.Substring(0, 140) & "…", tekst)}")
        Next
    End Sub
End Module
