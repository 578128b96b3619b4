' Keeps offer signing requests in a SQL Server table and keeps them in step with a remote signing
' handler through form-encoded HTTP posts. AanvragenAsync uploads the PDF, checks the returned
' token and SHA-256 fingerprint, creates the table if needed and inserts the row. VernieuwAsync
' later polls the server in batches for open tokens and copies each decision into its row.
' GetekendePdfAsync rebuilds a signed PDF from the stored original through Stempel. Every server
' call goes through PostAsync, which adds the credentials from the login delegate, and every
' reader checks that the table exists first.
Imports System.Globalization
Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Threading
Imports PrivoNix.Afdrukken
Imports PrivoNix.Documenten
Imports PrivoNix.Uren
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.Content
Imports UglyToad.PdfPig.Fonts.Standard14Fonts
Imports UglyToad.PdfPig.Writer

Namespace Documenten

''' <summary>
''' Keeps signing requests for offers in TALTENIX.erp_handtekening and talks to the signing server.
''' The table is created on the first request, and every reader returns empty or 0 until it exists.
''' </summary>
Public Class SqlHandtekeningen
    Implements IHandtekeningen

    'Het tekenblad op de TaltenixMobile-server.
    Public Const StandaardUrl As String = "https://sign.example/Util/Tekenen.ashx"

    ''' <summary>
    ''' Connections are opened per operation and closed before any HTTP call, so no connection is
    ''' held while waiting on the server.
    ''' </summary>
    Private ReadOnly _db As TaltenixDatabase
    ''' <summary>
    ''' Invoked again by every server operation instead of being cached; a Nothing or incomplete
    ''' result means signing is unavailable.
    ''' </summary>
    Private ReadOnly _aanmelding As Func(Of Task(Of TaltenixMobileVerbinding))

    ''' <summary>
    ''' Both the table and the index are guarded by existence checks, so running this before every
    ''' insert is harmless. Status 0 is open, IntrekkenAsync sets 3, VernieuwAsync counts 1 and 2 as
    ''' decisions, and Kolommen reports 4 for expired open rows.
    ''' </summary>
    Private Const MaakTabel As String = vbLf &
        "IF OBJECT_ID(N'TALTENIX.erp_handtekening', N'U') IS NULL" & vbLf &
        "CREATE TABLE TALTENIX.erp_handtekening (" & vbLf &
        "    id int IDENTITY(1, 1) NOT NULL CONSTRAINT PK_erp_handtekening PRIMARY KEY," & vbLf &
        "    soort int NOT NULL, nummer nvarchar(60) NOT NULL, token char(32) NOT NULL, link nvarchar(400) NOT NULL," & vbLf &
        "    email nvarchar(200) NULL, klant nvarchar(200) NULL, titel nvarchar(200) NULL, taal char(2) NOT NULL," & vbLf &
        "    pdf varbinary(max) NOT NULL, pdf_hash char(64) NOT NULL, verstuurd datetime NOT NULL, vervalt date NOT NULL," & vbLf &
        "    status tinyint NOT NULL, bekeken datetime NULL, beslist datetime NULL, naam nvarchar(200) NULL, functie nvarchar(200) NULL," & vbLf &
        "    opmerking nvarchar(2000) NULL, ip varchar(100) NULL, browser nvarchar(400) NULL, handtekening varbinary(max) NULL," & vbLf &
        "    verwerkt bit NOT NULL CONSTRAINT DF_erp_handtekening_verwerkt DEFAULT 0, user_crea nvarchar(15) NULL);" & vbLf &
        "IF NOT EXISTS (SELECT 1 FROM sys.indexes WHERE name = N'IX_erp_handtekening_document')" & vbLf &
        "    CREATE INDEX IX_erp_handtekening_document ON TALTENIX.erp_handtekening (soort, nummer);"

    ''' <summary>
    ''' Shared select list whose aliases Dapper maps onto Handtekeningaanvraag. NULL text becomes ""
    ''' so callers can compare with "". Expiry is computed on read and never stored: with status 0
    ''' and vervalt yesterday, Status comes back as 4. The pdf and handtekening blobs are left out
    ''' and read separately by GetekendePdfAsync.
    ''' </summary>
    Private Const Kolommen As String =
        "id AS Id, soort AS Soort, nummer AS Nummer, token AS Token, link AS Link, ISNULL(email, N'') AS Email, ISNULL(klant, N'') AS Klant," & vbLf &
        "       ISNULL(titel, N'') AS Titel, verstuurd AS Verstuurd, CAST(vervalt AS datetime) AS Vervalt," & vbLf &
        "       CASE WHEN status = 0 AND vervalt < CAST(GETDATE() AS date) THEN 4 ELSE status END AS Status, bekeken AS Bekeken, beslist AS Beslist," & vbLf &
        "       ISNULL(naam, N'') AS Naam, ISNULL(functie, N'') AS Functie, ISNULL(opmerking, N'') AS Opmerking, ISNULL(ip, '') AS Ip, pdf_hash AS PdfHash," & vbLf &
        "       verwerkt AS Verwerkt, ISNULL(user_crea, N'') AS Door"

    ''' <summary>
    ''' Shared by all instances; the 120 second timeout leaves room for uploading a base64-encoded
    ''' PDF.
    ''' </summary>
    Private Shared ReadOnly Http As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(120)}

    ''' <summary>
    ''' Used both as the post target and as the base of the customer link, which is Url &amp; "?t="
    ''' &amp; token.
    ''' </summary>
    Public Property Url As String
    ''' <summary>
    ''' Optional; when Nothing, VernieuwAsync skips automatically saving signed PDFs.
    ''' </summary>
    Public Property Mappen As IDocumentmappen

    Public Sub New(db As TaltenixDatabase, aanmelding As Func(Of Task(Of TaltenixMobileVerbinding)))
        Url = StandaardUrl
        _db = db
        _aanmelding = aanmelding
    End Sub

    'Stempel een beslissing in de PDF: bestaande bladzijden blijven onaangeroerd (zo blijft de vingerafdruk ervan sluitend),
    'het bewijs voegt een bladzijde toe.
    Public Shared Function Stempel(pdf As Byte(), png As Byte(), a As Handtekeningaanvraag, browser As String) As Byte()
        ' Copies each original page unchanged and then appends one evidence page, so the stored
        ' fingerprint still describes the leading pages.
        Dim b As PdfDocumentBuilder = New PdfDocumentBuilder()
        Using doc = PdfDocument.Open(pdf)
            For p = 1 To doc.NumberOfPages
                b.AddPage(doc, p)
            Next
        End Using
        ' Standard 14 fonts need no embedding but only cover a limited character set, which is why
        ' every line passes through Veilig.
        Dim basis = b.AddStandard14Font(Standard14Font.Helvetica),
            vet = b.AddStandard14Font(Standard14Font.HelveticaBold)
        ' A portrait A4 page.
        Dim blad = b.AddPage(PageSize.A4, True)
        ' Vertical position in points from the bottom. Each line first moves down by its "voor"
        ' gap and is then drawn at x = 56, so the title sits at 780 and a line with gap 24 at 756.
        Dim y As Double = 780
        Dim regel = Sub(tekst As String, grootte As Double, f As PdfDocumentBuilder.AddedFont, voor As Double)
                        y -= voor
                        blad.AddText(Veilig(tekst), grootte, New UglyToad.PdfPig.Core.PdfPoint(56, y), f)
                    End Sub
        ' The closure captures y, so every call advances the shared cursor.
        regel($"{a.SoortTekst} {a.Nummer}" & If(a.Titel <> "", " - " & a.Titel, ""), 16, vet, 0)
        regel("Voor akkoord digitaal getekend", 12, basis, 24)
        regel($"Door: {a.Naam}" & If(a.Functie <> "", $" ({a.Functie})", ""), 11, basis, 30)
        If a.Klant <> "" Then regel($"Voor: {a.Klant}", 11, basis, 16)
        ' Shows the decision time and falls back to the sending time when no decision time is
        ' stored.
        regel($"Op: {If(a.Beslist, a.Verstuurd):dd/MM/yyyy HH:mm:ss}", 11, basis, 16)
        ' The signature image goes into a 260 by 90 point box: y drops by 20, the image spans from
        ' y - 90 to y, and the cursor ends below it.
        If png IsNot Nothing AndAlso png.Length > 0 Then
            y -= 20
            Dim breedte As Double = 260, hoogte As Double = 90
            ' If the PNG cannot be embedded, the error is ignored and the page keeps its signature
            ' line and text.
            Try
                blad.AddPng(png, New UglyToad.PdfPig.Core.PdfRectangle(56, y - hoogte, 56 + breedte, y))
            Catch
            End Try
            y -= hoogte
            blad.DrawLine(New UglyToad.PdfPig.Core.PdfPoint(56, y - 2), New UglyToad.PdfPig.Core.PdfPoint(56 + breedte, y - 2), 0.5)
        End If
        regel("Bewijs", 11, vet, 40)
        regel($"Link verstuurd op {a.Verstuurd:dd/MM/yyyy HH:mm}" & If(a.Email <> "", $" naar {a.Email}", "") & If(a.Bekeken.HasValue, $", geopend op {a.Bekeken.Value:dd/MM/yyyy HH:mm}", ""), 9, basis, 16)
        regel($"IP-adres: {a.Ip}", 9, basis, 13)
        If browser <> "" Then regel("Browser: " & Kort(browser, 110), 9, basis, 13)
        regel("Vingerafdruk (SHA-256) van de verstuurde offerte, de bladzijden hiervoor:", 9, basis, 13)
        ' The 64-character hex fingerprint from the row, which readers can compare with
        ' Vingerafdruk of the leading pages.
        regel(a.PdfHash, 9, basis, 12)
        If a.Opmerking <> "" Then
            regel("Opmerking van de klant:", 9, vet, 20)
            ' The comment is wrapped to 100 characters per line and cut off after 8 lines.
            For Each lijn In Knip(a.Opmerking, 100).Take(8) : regel(lijn, 9, basis, 12) : Next
        End If
        regel("Elektronische handtekening (eIDAS art. 25): de klant tekende met naam en handtekening op de beveiligde link uit de e-mail.", 8, basis, 26)
        Return b.Build()
    End Function

    Private Shared Function Veilig(s As String) As String
        ' Normalizing to composed form turns a base letter plus a combining accent into one
        ' character in the Latin-1 range. Control characters become spaces, and anything above
        ' U+00FF or in 127–159 becomes '?'. For example, "é" is kept and "€" prints as "?";
        ' Nothing gives "".
        Return New String(If(s, "").Normalize(NormalizationForm.FormC).Select(Function(c) If(c < ChrW(32), " "c, If(c > ChrW(255) OrElse (c >= ChrW(127) AndAlso c < ChrW(160)), "?"c, c))).ToArray())
    End Function
    ''' <summary>
    ''' Greedy word wrap. With n = 10, "aaaa bbbb cccc" gives "aaaa bbbb" (length 9), because 9 + 4
    ''' + 1 = 14 exceeds 10 and "cccc" starts a new line. A single word longer than n stays whole on
    ''' its own line, and CR/LF count as spaces.
    ''' </summary>
    Private Shared Function Knip(s As String, n As Integer) As IEnumerable(Of String)
        Dim lijnen As New List(Of String)()
        Dim b As StringBuilder = New StringBuilder()
        For Each w In s.Replace(vbCr, " ").Replace(vbLf, " ").Split(" "c, StringSplitOptions.None).Where(Function(x) x <> "")
            If b.Length + w.Length + 1 > n AndAlso b.Length > 0 Then lijnen.Add(b.ToString()) : b.Clear()
            If b.Length > 0 Then b.Append(" "c)
            b.Append(w)
        Next
        If b.Length > 0 Then lijnen.Add(b.ToString())
        Return lijnen
    End Function

    'De vingerafdruk van de PDF (SHA-256, hex, kleine letters), zoals die ook in de tabel staat.
    Public Shared Function Vingerafdruk(b As Byte()) As String
        ' Lowercase hex of 64 characters fits the char(64) column and must match the server's
        ' "hash" format exactly, because AanvragenAsync compares the two as strings.
        Return Convert.ToHexString(SHA256.HashData(b)).ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Returns "" when the property is missing or is not a string. Getal likewise returns 0 when
    ''' the property is missing or is not a number.
    ''' </summary>
    Private Shared Function Tekst(e As JsonElement, n As String) As String
        Dim v As JsonElement
        If Not e.TryGetProperty(n, v) OrElse v.ValueKind <> JsonValueKind.String Then Return ""
        Return v.GetString()
    End Function
    Private Shared Function Getal(e As JsonElement, n As String) As Integer
        Dim v As JsonElement
        If Not e.TryGetProperty(n, v) OrElse v.ValueKind <> JsonValueKind.Number Then Return 0
        Return v.GetInt32()
    End Function
    Private Shared Function Datum(e As JsonElement, n As String) As Date?
        Dim d As Date
        ' Accepts only this exact invariant format, with no fractions or offset. Anything else,
        ' including "", yields Nothing, which is stored as NULL.
        If Date.TryParseExact(Tekst(e, n), "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Return Nothing
    End Function
    Private Shared Function Kort(s As String, n As Integer) As String
        ' Trims values to their column widths so inserts and updates do not fail on length.
        s = If(s, "") : Return If(s.Length <= n, s, s.Substring(0, n))
    End Function

    Private Shared Async Function BestaatAsync(conn As SqlConnection) As Task(Of Boolean)
        ' Uses the same OBJECT_ID test as MaakTabel. Readers call it so they return empty results
        ' before the first request creates the table.
        Return Await conn.ExecuteScalarAsync(Of Integer)("SELECT CASE WHEN OBJECT_ID(N'TALTENIX.erp_handtekening', N'U') IS NULL THEN 0 ELSE 1 END") = 1
    End Function

    ''' <summary>
    ''' Returns "" when the login is complete, otherwise the user-facing message that the other
    ''' methods reuse as exception text.
    ''' </summary>
    Public Async Function KlaarAsync() As Task(Of String) Implements IHandtekeningen.KlaarAsync
        Dim v = Await _aanmelding()
        If v Is Nothing OrElse Not v.IsVolledig Then Return "Digitaal tekenen loopt via de TaltenixMobile-server, met de aanmelding van de synctool. " &
            "Die staat niet in deze database."
        Return ""
    End Function

    Public Async Function AanvragenAsync(soort As DocumentSoort, nummer As String, pdf As Byte(), titel As String, bedrijf As String, klant As String, email As String, taal As String, dagen As Integer) As Task(Of Handtekeningaanvraag) Implements IHandtekeningen.AanvragenAsync
        ' Only rejects a missing or near-empty array; the content is not validated here.
        If pdf Is Nothing OrElse pdf.Length < 5 Then Throw New InvalidOperationException("Geen PDF van de offerte.")
        Dim v = Await _aanmelding()
        If v Is Nothing OrElse Not v.IsVolledig Then Throw New InvalidOperationException(Await KlaarAsync())
        ' Nothing becomes "nl", "EN" becomes "en", and any language other than fr or en, such as
        ' "de", falls back to "nl".
        taal = If(taal, "nl").ToLowerInvariant()
        If taal <> "fr" AndAlso taal <> "en" Then taal = "nl"
        ' Clamps the validity period to between 1 and 365 days: 0 becomes 1 and 400 becomes 365.
        dagen = Math.Max(1, Math.Min(365, dagen))
        If String.IsNullOrWhiteSpace(bedrijf) Then
            Using conn = Await _db.OpenAsync(CancellationToken.None)
                ' Falls back to the company name in the first row of the system table, or "" when
                ' there is none.
                bedrijf = If(Await conn.ExecuteScalarAsync(Of String)("SELECT TOP (1) ISNULL(name, N'') FROM TALTENIX.[system]"), "")
            End Using
        End If
        ' Earlier open requests for the same document are withdrawn first, so at most one stays
        ' open. Each withdrawal also polls the server, so a decision that arrived meanwhile is
        ' stored instead of being overwritten.
        For Each oud In (Await VanDocumentAsync(soort, nummer)).Where(Function(a) a.Status = Handtekeningstatus.Open)
            Await IntrekkenAsync(oud.Id)
        Next
        Dim rijen = Await PostAsync(v, New Dictionary(Of String, String) From {
            {"actie", "nieuw"}, {"document", nummer}, {"titel", If(titel, "")}, {"bedrijf", If(bedrijf, "")}, {"klant", If(klant, "")},
            {"email", If(email, "")}, {"taal", taal}, {"dagen", dagen.ToString(CultureInfo.InvariantCulture)}, {"pdf", Convert.ToBase64String(pdf)}})
        Dim token = If(rijen.Count > 0, Tekst(rijen(0), "token"), Nothing)
        ' The token must be exactly 32 lowercase hex characters. It fills the char(32) column and
        ' is appended to the link as it stands.
        If String.IsNullOrEmpty(token) OrElse Not Regex.IsMatch(token, "^[0-9a-f]{32}$") Then Throw New InvalidOperationException("De server gaf geen link terug.")
        Dim hash = Vingerafdruk(pdf)
        ' The server's fingerprint must equal the local one, which confirms it stored the same
        ' bytes that were sent.
        If Tekst(rijen(0), "hash") <> hash Then Throw New InvalidOperationException("De server bewaarde een andere PDF dan verstuurd (vingerafdruk verschilt).")
        Dim link = Url & "?t=" & token
        Using conn = Await _db.OpenAsync(CancellationToken.None)
            ' The table is created here, just before the first insert.
            Await conn.ExecuteAsync(MaakTabel)
            ' vervalt is today plus dagen as a date. With dagen 14 the row stays open through that
            ' fourteenth day and reads as 4 from the day after. OUTPUT returns the new identity
            ' value.
            Dim id = Await conn.ExecuteScalarAsync(Of Integer)(vbLf &
                "INSERT INTO TALTENIX.erp_handtekening (soort, nummer, token, link, email, klant, titel, taal, pdf, pdf_hash, verstuurd, vervalt, status, verwerkt, user_crea)" & vbLf &
                "OUTPUT INSERTED.id" & vbLf &
                "VALUES (@soort, @nummer, @token, @link, @email, @klant, @titel, @taal, @pdf, @hash, GETDATE(), DATEADD(day, @dagen, CAST(GETDATE() AS date)), 0, 0, @wie)",
                New With {.soort = CInt(soort), nummer, token, link, .email = Kort(email, 200), .klant = Kort(klant, 200), .titel = Kort(titel, 200),
                          taal, pdf, hash, dagen, .wie = Kort(If(_db.Gebruiker, ""), 15)})
            ' Re-read through Kolommen so the returned object carries the same computed fields as
            ' every other reader.
            Return Await conn.QueryFirstAsync(Of Handtekeningaanvraag)($"SELECT {Kolommen} FROM TALTENIX.erp_handtekening WHERE id = @id", New With {id})
        End Using
    End Function

    Public Async Function VanDocumentAsync(soort As DocumentSoort, nummer As String) As Task(Of List(Of Handtekeningaanvraag)) Implements IHandtekeningen.VanDocumentAsync
        Using conn = Await _db.OpenAsync(CancellationToken.None)
            If Not Await BestaatAsync(conn) Then Return New List(Of Handtekeningaanvraag)()
            ' Newest first; id breaks ties between requests sent in the same instant.
            Return (Await conn.QueryAsync(Of Handtekeningaanvraag)($"SELECT {Kolommen} FROM TALTENIX.erp_handtekening WHERE soort = @soort AND nummer = @nummer ORDER BY verstuurd DESC, id DESC",
                                                                    New With {.soort = CInt(soort), nummer})).ToList()
        End Using
    End Function

    Public Async Function TeVerwerkenAsync() As Task(Of List(Of Handtekeningaanvraag)) Implements IHandtekeningen.TeVerwerkenAsync
        Using conn = Await _db.OpenAsync(CancellationToken.None)
            If Not Await BestaatAsync(conn) Then Return New List(Of Handtekeningaanvraag)()
            ' Decided rows (status 1 or 2) that AlsVerwerktAsync has not yet marked.
            Return (Await conn.QueryAsync(Of Handtekeningaanvraag)($"SELECT {Kolommen} FROM TALTENIX.erp_handtekening WHERE status IN (1, 2) AND verwerkt = 0 ORDER BY beslist DESC")).ToList()
        End Using
    End Function

    ''' <summary>
    ''' Returns how many rows the server reports with status 1 or 2 in this run, whether or not the
    ''' local update changed a row.
    ''' </summary>
    Public Async Function VernieuwAsync() As Task(Of Integer) Implements IHandtekeningen.VernieuwAsync
        Dim openstaand As List(Of (Integer, String))
        Using conn = Await _db.OpenAsync(CancellationToken.None)
            If Not Await BestaatAsync(conn) Then Return 0
            ' Polls open rows up to three days past expiry so late decisions are still collected.
            ' Older open rows are no longer asked about.
            openstaand = (Await conn.QueryAsync(Of (Integer, String))("SELECT id, token FROM TALTENIX.erp_handtekening WHERE status = 0 AND vervalt >= DATEADD(day, -3, CAST(GETDATE() AS date))")).ToList()
        End Using
        ' Skips the login lookup and all HTTP traffic when nothing is open.
        If openstaand.Count = 0 Then Return 0
        Dim v = Await _aanmelding()
        If v Is Nothing OrElse Not v.IsVolledig Then Return 0
        Dim aantal = 0
        ' Groups tokens by index divided by 200, so 450 tokens go out in three posts of 200, 200
        ' and 50.
        For Each groep In openstaand.Select(Function(w, i) (w, i)).GroupBy(Function(x) x.Item2 \ 200)
            Dim tokens = groep.Select(Function(x) x.Item1.Item2).ToList()
            Dim rijen = Await PostAsync(v, New Dictionary(Of String, String) From {{"actie", "status"}, {"tokens", String.Join(",", tokens)}})
            Using conn = Await _db.OpenAsync(CancellationToken.None)
                For Each r In rijen
                    Dim status = Getal(r, "status")
                    Dim token = Tekst(r, "token")
                    Dim bekeken = Datum(r, "bekeken")
                    Dim png As Byte() = Nothing
                    Dim b64 = Tekst(r, "handtekening")
                    ' The signature image arrives base64-encoded and stays Nothing when the server
                    ' sends none.
                    If Not String.IsNullOrEmpty(b64) Then png = Convert.FromBase64String(b64)
                    ' The first statement writes a decision only while the local row is still open
                    ' and the server status is non-zero, so repeated polls never overwrite an
                    ' earlier decision. The second statement records the first view time even for
                    ' undecided rows.
                    Await conn.ExecuteAsync(vbLf &
                        "UPDATE TALTENIX.erp_handtekening SET status = @status, bekeken = ISNULL(bekeken, @bekeken), beslist = @beslist, naam = @naam, functie = @functie," & vbLf &
                        "       opmerking = @opmerking, ip = @ip, browser = @browser, handtekening = @png" & vbLf &
                        "WHERE token = @token AND status = 0 AND @status <> 0;" & vbLf &
                        "UPDATE TALTENIX.erp_handtekening SET bekeken = @bekeken WHERE token = @token AND bekeken IS NULL AND @bekeken IS NOT NULL;" & vbLf &
                        "SELECT @@ROWCOUNT;",
                        New With {status, bekeken, .beslist = Datum(r, "beslist"), .naam = Kort(Tekst(r, "naam"), 200), .functie = Kort(Tekst(r, "functie"), 200),
                                  .opmerking = Kort(Tekst(r, "opmerking"), 2000), .ip = Kort(Tekst(r, "ip"), 100), .browser = Kort(Tekst(r, "browser"), 400), png, token})
                    ' On a signed result the stamped PDF is rebuilt and saved. Document type 7
                    ' goes to the project folder and all others to the customer folder. Any
                    ' failure is swallowed so polling continues.
                    If status = 1 AndAlso Mappen IsNot Nothing Then
                        Try
                            ' A missing row gives the default tuple, whose id of 0 skips the save.
                            Dim gevonden = Await conn.QueryFirstOrDefaultAsync(Of (Integer, Integer, String))("SELECT id, soort, nummer FROM TALTENIX.erp_handtekening WHERE token = @token", New With {token})
                            If gevonden.Item1 <> 0 Then
                                Dim getekend As Byte()
                                Dim bron As Bewaarbron
                                getekend = Await GetekendePdfAsync(gevonden.Item1)
                                bron = If(gevonden.Item2 = 7, Bewaarbron.Project, Bewaarbron.Klant)
                                Await Mappen.AutomatischBewarenAsync("GetekendeOffertes", bron, gevonden.Item3, $"Offerte {gevonden.Item3} getekend.pdf", getekend)
                            End If
                        Catch
                        End Try
                    End If
                    ' Decided tokens are reported back as collected. A failed report is ignored,
                    ' and the local row no longer qualifies for polling once its status is
                    ' non-zero.
                    If status = 1 OrElse status = 2 Then
                        aantal += 1
                        Try
                            Await PostAsync(v, New Dictionary(Of String, String) From {{"actie", "opgehaald"}, {"token", token}})
                        Catch
                        End Try
                    End If
                Next
            End Using
        Next
        Return aantal
    End Function

    ''' <summary>
    ''' Only acts on open rows; for any other id it returns without contacting the server.
    ''' </summary>
    Public Async Function IntrekkenAsync(id As Integer) As Task Implements IHandtekeningen.IntrekkenAsync
        Dim token As String
        Using conn = Await _db.OpenAsync(CancellationToken.None)
            token = Await conn.ExecuteScalarAsync(Of String)("SELECT token FROM TALTENIX.erp_handtekening WHERE id = @id AND status = 0", New With {id})
        End Using
        If token Is Nothing Then Return
        Dim v = Await _aanmelding()
        If v Is Nothing OrElse Not v.IsVolledig Then Throw New InvalidOperationException(Await KlaarAsync())
        Await PostAsync(v, New Dictionary(Of String, String) From {{"actie", "intrekken"}, {"token", token}})
        ' Polls before the local update so that a decision made just before the withdrawal is
        ' stored. The status = 0 guard below then leaves that decision in place.
        Await VernieuwAsync()
        Using conn = Await _db.OpenAsync(CancellationToken.None)
            Await conn.ExecuteAsync("UPDATE TALTENIX.erp_handtekening SET status = 3, beslist = GETDATE() WHERE id = @id AND status = 0", New With {id})
        End Using
    End Function

    ''' <summary>
    ''' A processed row drops out of TeVerwerkenAsync; no other column changes.
    ''' </summary>
    Public Async Function AlsVerwerktAsync(id As Integer) As Task Implements IHandtekeningen.AlsVerwerktAsync
        Using conn = Await _db.OpenAsync(CancellationToken.None)
            Await conn.ExecuteAsync("UPDATE TALTENIX.erp_handtekening SET verwerkt = 1 WHERE id = @id", New With {id})
        End Using
    End Function

    ''' <summary>
    ''' Reads the metadata through Kolommen so the computed status applies, then reads the blobs in
    ''' a second query on the same connection.
    ''' </summary>
    Public Async Function GetekendePdfAsync(id As Integer) As Task(Of Byte()) Implements IHandtekeningen.GetekendePdfAsync
        Dim pdf As Byte(), png As Byte(), aanvraag As Handtekeningaanvraag, browser As String
        Using conn = Await _db.OpenAsync(CancellationToken.None)
            aanvraag = Await conn.QueryFirstOrDefaultAsync(Of Handtekeningaanvraag)($"SELECT {Kolommen} FROM TALTENIX.erp_handtekening WHERE id = @id", New With {id})
            If aanvraag Is Nothing Then Throw New InvalidOperationException("Deze aanvraag bestaat niet.")
            Dim rij = Await conn.QueryFirstAsync(Of (Byte(), Byte(), String))("SELECT pdf, handtekening, ISNULL(browser, N'') FROM TALTENIX.erp_handtekening WHERE id = @id", New With {id})
            pdf = rij.Item1
            png = rij.Item2
            browser = rij.Item3
        End Using
        ' Only a signed request can be stamped; an expired, withdrawn or other decided request
        ' throws.
        If aanvraag.Status <> Handtekeningstatus.Getekend Then Throw New InvalidOperationException("Deze offerte is (nog) niet getekend.")
        ' Builds the PDF on a pool thread instead of the caller's.
        Return Await Task.Run(Function() Stempel(pdf, png, aanvraag, browser))
    End Function

    Private Async Function PostAsync(v As TaltenixMobileVerbinding, extra As Dictionary(Of String, String)) As Task(Of List(Of JsonElement))
        ' Credentials are sent in every request, and a key in extra with the same name replaces
        ' them.
        Dim velden As New Dictionary(Of String, String) From {{"company", v.Bedrijf}, {"companykey", v.Sleutel}, {"login", v.Gebruiker}, {"password", v.Wachtwoord}}
        For Each paar In extra
            velden(paar.Key) = paar.Value
        Next
        ' EscapeDataString produces pure ASCII, so encoding the body as ASCII loses nothing.
        Dim body = String.Join("&", velden.Select(Function(kv) Uri.EscapeDataString(kv.Key) & "=" & Uri.EscapeDataString(kv.Value)))
        Using inhoud As New StringContent(body, Encoding.ASCII, "application/x-www-form-urlencoded")
            Using antwoord = Await Http.PostAsync(Url, inhoud)
                Dim json = Await antwoord.Content.ReadAsStringAsync()
                Dim doc As JsonDocument
                Try
                    ' A body that is not JSON becomes an error; a 404 gets its own message,
                    ' anything else reports the numeric status.
                    doc = JsonDocument.Parse(json)
                Catch
                    If antwoord.StatusCode = HttpStatusCode.NotFound Then Throw New InvalidOperationException("Tekenen.ashx staat nog niet op de TaltenixMobile-server (cafcamobile-export).")
                    Throw New InvalidOperationException($"Onverwacht antwoord van de TaltenixMobile-server ({CInt(antwoord.StatusCode)}).")
                End Try
                Using doc
                    Dim root = doc.RootElement
                    Dim ok As JsonElement
                    ' "ok" must be the JSON literal true. Otherwise the server's "error" text is
                    ' used, or the HTTP status when there is none.
                    If Not root.TryGetProperty("ok", ok) OrElse ok.ValueKind <> JsonValueKind.True Then
                        Dim fout As JsonElement
                        Throw New InvalidOperationException("TaltenixMobile: " & If(root.TryGetProperty("error", fout), fout.GetString(), $"fout {CInt(antwoord.StatusCode)}"))
                    End If
                    ' Each row is cloned so it stays usable after the JsonDocument is disposed at
                    ' the end of this block.
                    Return root.GetProperty("rows").EnumerateArray().Select(Function(e) e.Clone()).ToList()
                End Using
            End Using
        End Using
    End Function

End Class

End Namespace
