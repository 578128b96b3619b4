' Reads import files into ImportRecords and provides the helpers a profile-driven import uses to
' check, convert and compare values. LeesBestand uses the profile's format and the path to choose
' the Excel, CSV or JSON route, and VoorbeeldAsync passes at most the first rows to VerwerkAsync.
' The private helpers read mapped values through the profile's Koppeling and check them. They
' resolve countries, choice lists and VAT numbers, and reduce a relation, work order or custom row
' to a pipe-joined signature string. Resultaattekst writes a plain-text report of an outcome, and
' VrijePlaats finds an unused file name in a folder.
Imports System.Globalization
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Dapper
Imports PrivoNix.Eigen
Imports PrivoNix.Contract
Imports PrivoNix.Documenten
Imports PrivoNix.Importeren
Imports PrivoNix.Relaties

Namespace Importeren
    ''' <summary>
    ''' Voert ImportProfielen uit.
    ''' </summary>
    Partial Public Class ImportUitvoerder
        Public Const Door = "ERP-import"

        ''' <summary>
        ''' The folder names used by the import; MapFout also becomes the Actie value of a failed
        ''' row in Fout.
        ''' </summary>
        Public Const MapVerwerkt = "verwerkt"
        Public Const MapFout = "fout"
        Public Const MapBezig = "bezig"

        Private Const BtwNietGekend = 1

        Private Shared ReadOnly Rust As TimeSpan = TimeSpan.FromSeconds(10)
        Private Shared ReadOnly JsonOpties As New JsonSerializerOptions With {.Encoder = Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping}

        Private ReadOnly _services As ImportDiensten

        Public Sub New(d As ImportDiensten)
            _services = d
        End Sub

        ''' <summary>
        ''' Leest het bestand volgens het formaat van het profiel.
        ''' Een Excel komt via <seealso cref="ImportDiensten.LeesExcel"/>.
        ''' </summary>
        Public Function LeesBestand(p As ImportProfiel, pad As String) As List(Of ImportRecord)
            Dim formaat = ImportFormaat.Van(p.Formaat, pad)

            If formaat = "excel" Then
                ' Excel can only be read through the injected LeesExcel delegate; without one, an
                ' Excel file raises InvalidOperationException rather than being decoded as text.
                If _services.LeesExcel Is Nothing Then Throw New InvalidOperationException("Excel inlezen kan hier niet.")
                Return ImportBestand.LeesTabel(_services.LeesExcel.Invoke(pad, p.Werkblad))
            End If

            Dim inhoud As Byte()
            ' FileShare.ReadWrite lets the file be read while another process still holds it open
            ' for writing; all bytes are read before ImportBestand.Tekst decodes them.
            Using f As New IO.FileStream(pad, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                Using m As New IO.MemoryStream
                    f.CopyTo(m)
                    inhoud = m.ToArray
                End Using
            End Using

            Dim tekst = ImportBestand.Tekst(inhoud)

            If formaat = "csv" Then Return ImportBestand.LeesTabel(ImportBestand.LeesCsv(tekst))

            ' Any format other than excel or csv is read as JSON, with p.Lijst telling where the
            ' list of records is.
            Return ImportBestand.LeesJson(tekst, p.Lijst)
        End Function

        ''' <summary>
        ''' Loopt de eerste rijen om ze in het scherm te tonen — geen import.
        ''' </summary>
        Public Function VoorbeeldAsync(p As ImportProfiel, records As IEnumerable(Of ImportRecord), Optional maximum As Integer = 200) As Task(Of ImportUitkomst)
            ' Take plus ToList passes at most maximum rows to VerwerkAsync, with False as its last
            ' argument; a 1000-row file previews only its first 200 rows by default.
            Return VerwerkAsync(p, records.Take(maximum).ToList, False)
        End Function

        Private Shared Function Fout(r As ImportRecord, sleutel As String, melding As String) As ImportRijUitkomst
            Return New ImportRijUitkomst With {
                .Nummer = r.Nummer, .Sleutel = sleutel, .Actie = MapFout, .Melding = melding
            }
        End Function

        Private Shared Function MappedValue(p As ImportProfiel, r As ImportRecord, veld As String) As String
            ' Looks up the source column that the profile maps to the target field and reads that
            ' value from the record.
            Return ImportRegels.Waarde(r, p.Koppeling(veld))
        End Function

        Private Shared Function WaardeFouten(p As ImportProfiel, ronde As Ronde, r As ImportRecord, groep As String) As List(Of String)
            Dim fouten As New List(Of String)

            ' Only the fields of the given group are checked; an empty message means the value
            ' passed, so the list holds just the failures.
            For Each v In ronde.Velden.Where(Function(x) x.Groep = groep)
                Dim melding = ImportRegels.WaardeFout(v, MappedValue(p, r, v.Sleutel))
                If melding <> "" Then fouten.Add(melding)
            Next

            Return fouten
        End Function

        Private Shared Function Elementen(p As ImportProfiel, r As ImportRecord, groep As String) As List(Of ImportRecord)
            ' A named sublist supplies the group's elements. Without one, the record itself is the
            ' single element if any mapping targets the group, e.g. 'adres.straat' for group
            ' 'adres'. Otherwise the list is empty and the group has nothing to process.
            Dim naam = p.Sublijst(groep)

            If naam <> "" Then Return r.Lijst(naam)

            If p.Koppelingen.Any(Function(k) k.Doel.StartsWith(groep & ".")) Then Return New List(Of ImportRecord) From {r}

            Return New List(Of ImportRecord)
        End Function

        Private Shared Function Kort(s As String, n As Integer) As String
            ' Nothing counts as empty text; e.g. Kort("Antwerpen", 4) gives "Antw", and shorter
            ' text is returned whole.
            s = If(s, "")
            Return If(s.Length <= n, s, s.Substring(0, n))
        End Function

        ' Een postcode staat vaak als 'NL-2612' geschreven; de postcode is
        ' '2612'. Zit er geen land voor, dan blijft de tekst ongemoeid.
        Private Shared Function KalePostcode(s As String) As String
            Dim t = If(s, "").Trim
            ' One to three letters, an optional hyphen with optional spaces, then a digit: 'B
            ' 1000' gives '1000' and 'AB1234' gives '1234'. '2612 AB' starts with a digit, so it
            ' stays as it is.
            Dim m = Regex.Match(t, "^[A-Za-z]{1,3}\s*-?\s*(\d.*)$")
            Return If(m.Success, m.Groups(1).Value.Trim, t)
        End Function

        ' De velden van de relatie als één tekst.
        Private Shared Function Handtekening(f As RelatieFiche) As String
            ' Fields are joined in a fixed order, and numbers use InvariantCulture so the string
            ' does not depend on the machine's culture; booleans appear as True or False.
            Dim v As String() = {
                f.Naam, f.Titel, f.IsKlant.ToString, f.IsLeverancier.ToString, f.IsOnderaannemer.ToString, f.IsAndere.ToString,
                f.Klantnummer, f.Leveranciersnummer, f.Straat, f.Postcode, f.Gemeente, f.Land.ToString(CultureInfo.InvariantCulture),
                f.Telefoon1, f.Telefoon2, f.Gsm, f.Email, f.Website,
                f.BtwType.ToString(CultureInfo.InvariantCulture), f.Btw, f.BtwCode.ToString(CultureInfo.InvariantCulture), f.Taal.ToString(CultureInfo.InvariantCulture),
                f.BetalingstermijnKlant.ToString(CultureInfo.InvariantCulture), f.BetalingstermijnLeverancier.ToString(CultureInfo.InvariantCulture),
                f.Gearchiveerd.ToString, f.Geblokkeerd.ToString
            }
            Return String.Join("|", v)
        End Function

        ' De landcode van een land ('BE').
        Private Shared Function Landcode(k As RelatieKeuzelijsten, waarde As Integer) As String
            ' An unknown country number yields an empty code rather than Nothing.
            Return If(k.Landen.FirstOrDefault(Function(x) x.Waarde = waarde)?.Code, "").Trim
        End Function

        ' Zoekt het land zoals het in de cel staat: als nummer, als code, als naam
        ' of als een bekende schrijfwijze van de naam.
        Private Shared Function Land(k As RelatieKeuzelijsten, s As String) As Integer
            ' Tries in order: a number (kept only if it is a known Waarde), a case-insensitive
            ' code, the normalized name, and finally the alias table. 0 means not found; e.g. 'be'
            ' matches the code 'BE' before any name is compared.
            Dim t = s.Trim
            Dim getal As Integer
            If Integer.TryParse(t, getal) Then
                Return If(k.Landen.Any(Function(x) x.Waarde = getal), getal, 0)
            End If

            Dim code = k.Landen.FirstOrDefault(Function(x) x.Code.Equals(t, StringComparison.OrdinalIgnoreCase))
            If code IsNot Nothing Then Return code.Waarde

            Dim genormaliseerd = ImportRegels.Normaal(t)
            Dim opTekst = k.Landen.FirstOrDefault(Function(x) x.Tekst.Equals(genormaliseerd, StringComparison.OrdinalIgnoreCase))
            If opTekst IsNot Nothing Then Return opTekst.Waarde

            Dim alternatieveCode = ""
            Select Case genormaliseerd
                Case "belgium", "belgique", "belgie", "belgien" : alternatieveCode = "BE"
                Case "netherlands", "the netherlands", "nederland", "pays bas", "holland" : alternatieveCode = "NL"
                Case "france", "frankrijk", "frankreich" : alternatieveCode = "FR"
                Case "germany", "duitsland", "allemagne", "deutschland" : alternatieveCode = "DE"
                Case "luxembourg", "luxemburg" : alternatieveCode = "LU"
            End Select

            ' An alias only helps if its code exists in the country list; otherwise the result is
            ' 0.
            If alternatieveCode <> "" Then Return If(k.Landen.FirstOrDefault(Function(x) x.Code = alternatieveCode)?.Waarde, 0)

            Return 0
        End Function

        ''' <summary>
        ''' Tries the normalized text first, then a number, then a prefix that matches exactly one
        ''' entry. With dagen set, '30' first matches an entry whose text starts with '30 ', before
        ''' 30 is looked up as a Waarde. No match, or several prefix matches, returns Nothing.
        ''' </summary>
        Private Shared Function Kies(lijst As IEnumerable(Of Keuze), s As String, Optional dagen As Boolean = False) As Integer?
            Dim t = s.Trim
            Dim genormaliseerd = ImportRegels.Normaal(t)

            Dim gevonden = lijst.FirstOrDefault(Function(x) ImportRegels.Normaal(x.Tekst) = genormaliseerd)
            If gevonden IsNot Nothing Then Return gevonden.Waarde

            Dim getal As Integer
            If Integer.TryParse(t, NumberStyles.Integer, CultureInfo.InvariantCulture, getal) Then
                If dagen Then
                    Dim opDagen = lijst.FirstOrDefault(Function(x) x.Tekst.StartsWith(getal.ToString(CultureInfo.InvariantCulture) & " "))
                    If opDagen IsNot Nothing Then Return opDagen.Waarde
                End If

                If lijst.Any(Function(x) x.Waarde = getal) Then Return getal
            End If

            Dim begin = lijst.Where(Function(x) ImportRegels.Normaal(x.Tekst).StartsWith(genormaliseerd)).ToList
            If begin.Count = 1 Then Return begin(0).Waarde

            Return Nothing
        End Function

        ' Spaties, punten of streepjes in 'BE 0123.456.789' of 'be0123 456 789'
        ' worden weggelaten; een los nummer krijgt het label van het land, anders BE.
        Private Shared Function BtwNummer(s As String, code As String) As String
            ' Keeps only letters and digits in upper case, so 'be0123 456 789' becomes
            ' 'BE0123456789'.
            Dim toegelaten = (If(s, "")).ToUpperInvariant.Where(Function(c) Char.IsLetterOrDigit(c)).ToArray
            Dim nummer = New String(toegelaten)

            If nummer = "" Then Return ""

            If Char.IsDigit(nummer(0)) Then
                ' A number without a label gets the given country code or BE; '0123.456.789' with
                ' code 'nl' becomes 'NL0123456789'.
                nummer = If(code = "", "BE", code.ToUpperInvariant) & nummer
            End If

            ' Only Belgian numbers get the extra RelatieRegels.NormaalBtw treatment.
            If nummer.StartsWith("BE") Then nummer = RelatieRegels.NormaalBtw(nummer)

            Return nummer
        End Function

        Private Shared Function WerkbonHandtekening(bon As Werkbon) As String
            ' The date is cut to yyyyMMdd, so its time part plays no role. Workers are sorted, so
            ' their order in the list does not change the string, and a missing appointment time
            ' gives an empty part.
            Dim v As String() = {
                bon.Datum.ToString("yyyyMMdd", CultureInfo.InvariantCulture), bon.Opmerking1, bon.Opmerking2, bon.InterneOpmerking,
                bon.OnzeReferentie, bon.ReferentieKlant, bon.Contactpersoon, bon.Email,
                If(bon.AfspraakVan?.ToString, ""), If(bon.AfspraakTot?.ToString, ""),
                bon.Status.ToString(CultureInfo.InvariantCulture), String.Join(",", bon.Werknemers.OrderBy(Function(x) x)),
                bon.InAanvraag.ToString, bon.Gepland.ToString, bon.ExtraVeld1, bon.ExtraVeld2, bon.ExtraVeld3,
                bon.LeveringsadresVolgnr.ToString(CultureInfo.InvariantCulture)
            }
            Return String.Join("|", v)
        End Function

        Private Shared Function LegeSleutel(p As ImportProfiel, ronde As Ronde, sleutelWaarde As String) As String
            ' A warning is produced only when the profile has a key field and this row's key value
            ' is blank; otherwise the result is empty.
            If p.Sleutel = "" OrElse sleutelWaarde.Trim <> "" Then Return ""

            ' The key field's label from the round is preferred; if none is found, the raw key
            ' name is shown.
            Dim naam = If(ronde.Velden.FirstOrDefault(Function(x) x.Sleutel = p.Sleutel)?.Label, p.Sleutel)

            Return $"De sleutel ({naam}) is leeg: altijd als nieuw toegevoegd."
        End Function

        ' Relatie, project en de gevulde waarden, op sleutel gesorteerd.
        Private Shared Function EigenHandtekening(rij As EigenRij) As String
            ' Empty values are left out and keys are sorted case-insensitively; relation 7,
            ' project 3 with {b:"2", A:"1", c:""} gives "7|3|A=1|b=2".
            Dim waarden = rij.Waarden.Where(Function(kv) Not String.IsNullOrEmpty(kv.Value)) _
                .OrderBy(Function(kv) kv.Key, StringComparer.OrdinalIgnoreCase) _
                .Select(Function(kv) kv.Key & "=" & kv.Value)

            Return $"{rij.RelatieId}|{rij.ProjectId}|" & String.Join("|", waarden)
        End Function

        ' Zet de waarde in de vorm die de bewaarlaag ook gebruikt, of geeft de reden
        ' waarom dat niet kan.
        Private Shared Function BewaardeWaarde(v As EigenVeld, waarde As String) As (Waarde As String, Reden As String)
            Dim t = waarde.Trim
            ' On failure the value is Nothing and the reason names the field label and the
            ' rejected text; on success the reason is empty.
            Select Case v.Soort
                Case "datum"
                    Dim d = ImportRegels.Datum(t)
                    If d Is Nothing Then Return (Nothing, $"'{v.Label}': '{t}' is geen datum.")
                    ' Dates become yyyy-MM-dd, numbers use InvariantCulture, yes/no becomes "1" or
                    ' "0", and any other kind keeps the trimmed text.
                    Return (d.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), "")
                Case "getal", "bedrag"
                    Dim g = ImportRegels.Getal(t)
                    If g Is Nothing Then Return (Nothing, $"'{v.Label}': '{t}' is geen getal.")
                    Return (g.Value.ToString(CultureInfo.InvariantCulture), "")
                Case "janee"
                    Dim jn = ImportRegels.JaNee(t)
                    If jn Is Nothing Then Return (Nothing, $"'{v.Label}': '{t}' is geen ja of nee.")
                    Return (If(jn.Value, "1", "0"), "")
                Case "keuze"
                    ' The choice list's own spelling is stored, so 'rood' becomes 'Rood' if the
                    ' list holds 'Rood'.
                    Dim key = v.KeuzeLijst.FirstOrDefault(Function(k) k.Equals(t, StringComparison.OrdinalIgnoreCase))
                    If key Is Nothing Then Return (Nothing, $"'{v.Label}': '{t}' is geen keuze ({String.Join(", ", v.KeuzeLijst)}).")
                    Return (key, "")
                Case Else
                    Return (t, "")
            End Select
        End Function

        Public Shared Function Resultaattekst(p As ImportProfiel, bestand As String, u As ImportUitkomst) As String
            Dim sb As New Text.StringBuilder
            sb.AppendLine($"Import '{p.Naam}' — {bestand}")
            sb.AppendLine($"{Date.Now:dd/MM/yyyy HH:mm:ss} op {Environment.MachineName}")
            ' A temporary ImportLogRegel is used only to turn the outcome code into its display
            ' text.
            Dim tekst = (New ImportLogRegel With {.Uitkomst = u.Uitkomst}).UitkomstTekst
            sb.AppendLine($"Uitkomst: {tekst} — {u.Samenvatting}")
            sb.AppendLine()

            For Each rij In u.Rijen
                ' Empty parts are dropped, and a missing key shows as '-'. Row 4 with no key,
                ' action text A and message M prints "Rij 4 | - | A | M" when Wat is empty.
                Dim delen As String() = {$"Rij {rij.Nummer}", If(rij.Sleutel <> "", rij.Sleutel, "-"), rij.ActieTekst, rij.Wat, rij.Melding}
                sb.AppendLine(String.Join(" | ", delen.Where(Function(y) y <> "")))
            Next

            Return sb.ToString
        End Function

        Private Shared Function VrijePlaats(map As String, naam As String) As String
            ' The name gets a timestamp prefix. If that path exists, " (2)", " (3)" and so on go
            ' before the extension, e.g. '<stamp> klanten (2).csv', until an unused path is found.
            Dim bestandsnaam = $"{Date.Now:yyyyMMdd-HHmmss} {naam}"
            Dim pad = IO.Path.Combine(map, bestandsnaam)
            Dim n = 2

            While IO.File.Exists(pad)
                pad = IO.Path.Combine(map, $"{IO.Path.GetFileNameWithoutExtension(bestandsnaam)} ({n}){IO.Path.GetExtension(bestandsnaam)}")
                n += 1
            End While

            Return pad
        End Function
    End Class
End Namespace
