' Records snapshots of quotes, sales quotes, invoices and credit notes in a version table, and can
' list, compare and restore them. Info picks the header table and line tables for a soort.
' LeesAsync reads them into a Momentopname. Inpakken turns that into gzip-compressed JSON plus a
' SHA-256 hash, and VastleggenInAsync stores a new row only when the hash differs from the latest
' one. Verschillen compares two snapshots through the canonical text of Tekst, both for the stored
' summary and for VerschilAsync. TerugzettenAsync does its work in one transaction: it locks the
' header, checks what blocks a restore, captures the current state, overwrites header, texts and
' lines, then captures again.
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Text.Json
Imports Microsoft.Data.SqlClient

Namespace Documenten

    ''' <summary>Versiebeheer van documenten: momentopnames van offertes,
    ''' verkoopoffertes en facturen vastleggen, oplijsten, vergelijken en
    ''' terugzetten. Een momentopname bevat de kop, de lijnen en de teksten;
    ''' elke versie krijgt een samenvatting tegenover de vorige.</summary>
    Public Class SqlVersies
        Implements PrivoNix.Documenten.IVersies

        ''' <summary>
        ''' Supplies the connections, connection string, schema prefix, current user and system
        ''' database name that every query here depends on.
        ''' </summary>
        Private ReadOnly _db As TaltenixDatabase
        ''' <summary>
        ''' Set only after MaakTabel has run without throwing, so a failed creation is tried again
        ''' on the next call.
        ''' </summary>
        Private _klaar As Boolean = False

        ''' <summary>Maakt de versietabel en haar index aan als ze nog niet bestaat.</summary>
        Private Const MaakTabel As String =
            "
IF OBJECT_ID(N'TALTENIX.erp_versie', N'U') IS NULL
BEGIN
    CREATE TABLE TALTENIX.erp_versie (
        id bigint IDENTITY(1, 1) NOT NULL PRIMARY KEY,
        db nvarchar(128) NOT NULL, soort nvarchar(20) NOT NULL, nummer nvarchar(50) NOT NULL,
        tijd datetime2(0) NOT NULL, wie nvarchar(50) NOT NULL, bron nvarchar(30) NOT NULL,
        hash varbinary(32) NOT NULL, totaal float NULL, lijnen int NULL, samenvatting nvarchar(1000) NULL,
        inhoud varbinary(max) NOT NULL);
    CREATE INDEX ix_erp_versie_doc ON TALTENIX.erp_versie (db, soort, nummer, id);
END"

        ''' <summary>
        ''' Display culture for Tekst and the summary: decimal comma and dot as thousands separator,
        ''' for example 1234.5 formatted "#,##0.00" gives "1.234,50".
        ''' </summary>
        Private Shared ReadOnly Be As CultureInfo = CultureInfo.GetCultureInfo("nl-BE")

        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub

        ''' <summary>De database van deze verbinding – elke versie draagt haar ‘db’.</summary>
        Private ReadOnly Property Databank As String
            Get
                ' Each version row stores this catalog name, and every query filters on it, so the
                ' versions of different databases sharing one version table never mix.
                Return New Microsoft.Data.SqlClient.SqlConnectionStringBuilder(_db.ConnectionString).InitialCatalog
            End Get
        End Property

        ''' <summary>Wat een soort document inhoudt: de koptabel en haar
        ''' voorwaarde, het type, de kolom van het totaal en de lijnen
        ''' (tabel, voorwaarde, sorteervelden).</summary>
        Private Class Soortinfo
            Public Kop As String = ""
            Public Waar As String = ""
            Public [Type] As Integer
            ''' <summary>
            ''' Column that Getal reads for the total shown in the list and the summary.
            ''' </summary>
            Public Totaal As String = ""
            ''' <summary>
            ''' Each line table has its WHERE clause and sort fields; the sort fields serve both as
            ''' ORDER BY when reading and as the matching key in Verschillen. The empty default
            ''' makes loops over Lijnen run zero times.
            ''' </summary>
            Public Lijnen As (Tabel As String, Waar As String, Sorteer As String())() =
                New (Tabel As String, Waar As String, Sorteer As String())(-1) {}
        End Class

        ''' <summary>
        ''' Matches soort case-insensitively; null or unknown soort gives Nothing, which callers
        ''' treat as "no versions for this kind".
        ''' </summary>
        Private Shared Function Info(soort As String) As Soortinfo
            Select Case If(soort, "").ToLowerInvariant()
                Case "factuur", "creditnota"
                    ' Invoice and credit note share the invoice tables and are told apart by type
                    ' 1 or 2, both in the header and in the lines.
                    Return New Soortinfo() With {.Kop = "invoice", .Waar = "id = @nummer AND type = @type",
                        .Type = If(soort.ToLowerInvariant() = "creditnota", 2, 1), .Totaal = "total_price_vat_excl",
                        .Lijnen = New (String, String, String())() {("invoice_line", "invoice_id = @nummer AND type = @type", New String() {"seq_nr"})}}
                Case "verkoopofferte"
                    Return New Soortinfo() With {.Kop = "sales_estimate", .Waar = "id = @nummer", .Totaal = "total_price",
                        .Lijnen = New (String, String, String())() {("sales_estimate_line", "invoice_id = @nummer", New String() {"seq_nr"})}}
                ' A quote has two line tables; the element tree is keyed on four fields because
                ' seq_nr alone repeats across compositions and levels.
                Case "offerte"
                    Return New Soortinfo() With {.Kop = "estimate", .Waar = "id = @nummer", .Totaal = "total_price",
                        .Lijnen = New (String, String, String())() {
                            ("estimate_item", "estimate_id = @nummer", New String() {"seq_nr"}),
                            ("estimate_element_tree", "estimate_id = @nummer", New String() {"composition_id", "level_nr", "parent_seqnr", "seq_nr"})}}
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>Betekenisvolle naam van een zakelijke kolom (waarde
        ''' 'Vervaldag' i.p.v. 'date_expiration'). De kolom zelf, als niet
        ''' gekend.</summary>
        Private Shared Function Label(k As String) As String
            ' Case-insensitive lookup, so "Date" and "date" get the same label; an unknown column
            ' keeps its raw name.
            Return If(Labels.ContainsKey(k), Labels(k), k)
        End Function

        ''' <summary>Leesbare namen van zakelijke kolommen.</summary>
        Private Shared ReadOnly Labels As Dictionary(Of String, String) =
            New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"name", "Klant"}, {"date", "Datum"}, {"date_expiration", "Vervaldag"}, {"ref", "Referentie"}, {"ref_cust", "Referentie klant"},
                {"status", "Status"}, {"total_price", "Totaal"}, {"total_price_vat_excl", "Totaal excl. btw"}, {"total_costprice", "Kostprijs"},
                {"descr", "Omschrijving"}, {"subject", "Onderwerp"}, {"remark1", "Opmerking 1"}, {"remark2", "Opmerking 2"}, {"memo", "Memo"},
                {"project_id", "Project"}, {"project_name", "Projectnaam"}, {"dossier_id", "Dossier"}, {"vat_code", "Btw-code"}, {"vat_type", "Btw-type"},
                {"payment_term", "Betalingstermijn"}, {"customer_discount", "Klantkorting"}, {"quantity", "Aantal"}, {"unit_price", "Eenheidsprijs"},
                {"call_id", "Code"}, {"discount", "Korting"}, {"costprice", "Kostprijs"}, {"unit", "Eenheid"}, {"contact_name", "Contactpersoon"},
                {"contact_email", "E-mail"}, {"fl_approved", "Goedgekeurd"}, {"fl_sent", "Verstuurd"}, {"fl_printed", "Afgedrukt"}, {"fl_paid", "Betaald"},
                {"total_paid", "Betaald bedrag"}, {"textstart", "Begintekst"}, {"textend", "Eindtekst"}, {"project_address", "Werfadres"}, {"title", "Titel/post"},
                {"estimate_position", "Positie"}, {"total_salesprice", "Totaal lijn"}}

        ''' <summary>
        ''' The hash is taken over these exact bytes, so a change to these options would make the
        ''' next capture of every document differ from its stored hash and add one version.
        ''' </summary>
        Private Shared ReadOnly JsonOpties As New JsonSerializerOptions With {.WriteIndented = False}

        ''' <summary>De momentopname: kop‑document, lijnen per tabel (documentniveau,
        ''' met compositie), echte ruimteteksten.</summary>
        Private Class Momentopname
            ''' <summary>
            ''' Column name to value of the single header row; RijenAsync and Uitpakken make it
            ''' case-insensitive.
            ''' </summary>
            Public Property Kop As Dictionary(Of String, Object) = New Dictionary(Of String, Object)()
            ''' <summary>
            ''' Keyed by line table name; each list keeps the ORDER BY of its sort fields.
            ''' </summary>
            Public Property Lijnen As Dictionary(Of String, List(Of Dictionary(Of String, Object))) =
                New Dictionary(Of String, List(Of Dictionary(Of String, Object)))()
            ''' <summary>
            ''' Keyed by the header column that holds the text id, with the resolved text itself as
            ''' value.
            ''' </summary>
            Public Property Teksten As Dictionary(Of String, String) = New Dictionary(Of String, String)()
        End Class

        ' Kolommen die nooit in een momentopname komen (open-signaal en synchronisatie).
        Private Shared ReadOnly Vluchtig As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"user_open", "ts_saved", "ts_sync"}

        ' Technische kolommen die bij het vergelijken niet meetellen.
        Private Shared ReadOnly Stil As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "ts_modif", "user_modif", "ts_crea", "user_crea", "ts_saved", "ts_sync", "user_open"}

        ''' <summary>
        ''' Header columns that hold text ids into TALTENIX.txt rather than text itself.
        ''' </summary>
        Private Shared ReadOnly Tekstkolommen As String() =
            {"memo", "project_address", "textstart", "textend", "internal_remark"}

        ''' <summary>Legt een document vast als nieuwe versie. False wanneer de
        ''' soort of het document onbekend is, of wanneer de toestand niet
        ''' veranderd is ten opzichte van de laatste versie (hash gelijk).</summary>
        Public Async Function VastleggenAsync(soort As String, nummer As String,
                                              bron As String) As Task(Of Boolean) Implements PrivoNix.Documenten.IVersies.VastleggenAsync
            ' Rejects an empty number or unknown soort before any connection is opened.
            If String.IsNullOrWhiteSpace(nummer) OrElse Info(soort) Is Nothing Then Return False
            Using conn = Await _db.OpenAsync()
                Await KlaarAsync(conn)
                ' Lowercased because versions are stored and looked up by lowercase soort; no
                ' transaction is used for a plain capture.
                Return Await VastleggenInAsync(conn, Nothing, soort.ToLowerInvariant(), nummer, bron)
            End Using
        End Function

        ''' <summary>
        ''' Shared by LijstAsync and TerugzettenAsync, which call it inside its transaction. Steps:
        ''' read the current state, pack and hash it, compare with the latest stored hash, decode
        ''' the previous content only for the summary, then insert.
        ''' </summary>
        Private Async Function VastleggenInAsync(conn As SqlConnection, tx As SqlTransaction,
                                          soort As String, nummer As String, bron As String) As Task(Of Boolean)
            Dim details = Info(soort)
            If details Is Nothing Then Return False
            Dim nu = Await LeesAsync(conn, tx, details, nummer)
            If nu Is Nothing Then Return False
            Dim pak = Inpakken(nu)
            Dim vorige = Await LaatsteAsync(conn, tx, soort, nummer)
            ' When no version exists, the default tuple has a Nothing hash, so the capture always
            ' goes ahead; equal hashes mean an identical snapshot and nothing is stored.
            If vorige.Item2 IsNot Nothing AndAlso Enumerable.SequenceEqual(vorige.Item2, pak.Item2) Then Return False
            ' A Nothing previous snapshot makes Samenvatting write the first-version sentence.
            Dim teruggezet = If(vorige.Item3 Is Nothing, Nothing, Uitpakken(vorige.Item3))

            Dim wie As Object = Nothing
            ' Captures made by this application or just before a restore are attributed to the
            ' current user. A capture that noticed an outside change takes user_modif from the
            ' header, and Tekst turns a missing value into "".
            Dim naam = If(bron = "ERP" OrElse bron = "Voor terugzetten", _db.Gebruiker, If(nu.Kop.TryGetValue("user_modif", wie), Tekst(wie), ""))
            If naam Is Nothing Then naam = ""
            Dim tijd = Date.Now
            ' For an outside change the version time is the header's ts_modif when it holds a
            ' Date; otherwise it is the local time now.
            If bron = "TALTENIX" AndAlso nu.Kop.TryGetValue("ts_modif", wie) AndAlso TypeOf wie Is Date Then tijd = CDate(wie)

            ' LEFT trims the user to the 50-character column. The line count covers only the first
            ' line table in the snapshot, and the summary is built before the insert.
            Await Dapper.SqlMapper.ExecuteAsync(conn, $"
INSERT INTO {_db.SchemaPrefix}erp_versie (db, soort, nummer, tijd, wie, bron, hash, totaal, lijnen, samenvatting, inhoud)
VALUES (@db, @soort, @nummer, @tijd, LEFT(@wie, 50), @bron, @hash, @totaal, @lijnen, @samen, @inhoud)",
                New With {.db = Databank, .soort = soort, .nummer = nummer, .tijd = tijd, .wie = naam, .bron = bron,
                          .hash = pak.Item2, .totaal = Getal(nu, details.Totaal),
                          .lijnen = If(nu.Lijnen.Values.FirstOrDefault()?.Count, 0), .samen = Samenvatting(details, teruggezet, nu), .inhoud = pak.Item1},
                tx)
            ' True means a new version row was written.
            Return True
        End Function

        ''' <summary>
        ''' Returns the compressed bytes and the hash of the uncompressed JSON, so the hash does not
        ''' depend on the compression level.
        ''' </summary>
        Private Shared Function Inpakken(m As Momentopname) As (Byte(), Byte())
            Dim json = JsonSerializer.SerializeToUtf8Bytes(m, JsonOpties)
            Using buf As New MemoryStream()
                ' leaveOpen keeps buf usable after gz is disposed. gz must be closed before
                ' ToArray, or the gzip trailer is missing from the stored bytes.
                Using gz As New GZipStream(buf, CompressionLevel.Optimal, True)
                    gz.Write(json, 0, json.Length)
                End Using
                Return (buf.ToArray(), System.Security.Cryptography.SHA256.HashData(json))
            End Using
        End Function

        ''' <summary>
        ''' Rebuilds a snapshot through Waarde, so types differ from a fresh read: dates come back
        ''' as ISO strings, whole numbers as Long and other numbers as Double. Tekst and SqlWaarde
        ''' account for this.
        ''' </summary>
        Private Shared Function Uitpakken(bytes As Byte()) As Momentopname
            Using buf As New MemoryStream(bytes),
                  gz As New GZipStream(buf, CompressionMode.Decompress),
                  doc = JsonDocument.Parse(gz)
                Dim m As New Momentopname()
                For Each pp In doc.RootElement.GetProperty("Kop").EnumerateObject()
                    m.Kop(pp.Name) = Waarde(pp.Value)
                Next
                ' Rebuilt with a case-insensitive comparer so later lookups such as user_modif,
                ' ts_modif and the text id columns match whatever casing the JSON kept.
                m.Kop = New Dictionary(Of String, Object)(m.Kop, StringComparer.OrdinalIgnoreCase)
                For Each pp In doc.RootElement.GetProperty("Lijnen").EnumerateObject()
                    Dim rijen As New List(Of Dictionary(Of String, Object))()
                    For Each rk In pp.Value.EnumerateArray()
                        Dim rd As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                        For Each cp In rk.EnumerateObject()
                            rd(cp.Name) = Waarde(cp.Value)
                        Next
                        rijen.Add(rd)
                    Next
                    m.Lijnen(pp.Name) = rijen
                Next
                Dim tx As JsonElement
                ' Teksten is read only if present; Kop and Lijnen are required by GetProperty.
                If doc.RootElement.TryGetProperty("Teksten", tx) Then
                    For Each pp In tx.EnumerateObject()
                        m.Teksten(pp.Name) = pp.Value.GetString()
                    Next
                End If
                Return m
            End Using
        End Function

        ''' <summary>
        ''' A whole number that fits Int64 becomes Long, anything else Double; for example 3 gives
        ''' 3L and 12.5 gives 12.5. Null and undefined become Nothing.
        ''' </summary>
        Private Shared Function Waarde(e As JsonElement) As Object
            Select Case e.ValueKind
                Case JsonValueKind.Undefined, JsonValueKind.Null : Return Nothing
                Case JsonValueKind.True : Return True
                Case JsonValueKind.False : Return False
                Case JsonValueKind.Number
                    Dim lang As Long
                    If e.TryGetInt64(lang) Then Return lang
                    Return e.GetDouble()
                Case Else : Return e.GetString()
            End Select
        End Function

        ''' <summary>Canonieke tekstweergave nl‑BE: datum zonder tijddeel apart,
        ''' getal op 4 decimalen, booleaan ja/nee; null → lege tekst.</summary>
        Private Shared Function Tekst(v As Object) As String
            If v Is Nothing Then Return ""
            If TypeOf v Is Date Then
                Dim d = CDate(v)
                ' A value at midnight prints as dd/MM/yyyy only, anything else adds HH:mm.
                Return If(d.TimeOfDay = TimeSpan.Zero, d.ToString("dd/MM/yyyy"), d.ToString("dd/MM/yyyy HH:mm"))
            End If
            If TypeOf v Is String Then
                Dim s = CStr(v), d As Date
                ' na JSON zijn datums ISO-tekst geworden: die weer als datum weergeven
                If s.Length >= 19 AndAlso s(4) = "-"c AndAlso s(10) = "T"c AndAlso
                        Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                    Return Tekst(d)
                End If
                ' Trimmed so leading or trailing spaces do not count as a change.
                Return s.Trim()
            End If
            If TypeOf v Is Boolean Then Return If(CBool(v), "ja", "nee")
            If TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal Then
                ' At most four decimals and no grouping; for example 1234.56789 gives "1234,5679".
                Return Convert.ToDouble(v, Be).ToString("0.####", Be)
            End If
            ' Long and other integers fall through to plain nl-BE text, for example 42 gives "42".
            Return Convert.ToString(v, Be)
        End Function

        ''' <summary>
        ''' Formats the value with invariant culture and parses it back, so Long, Double, Decimal
        ''' and numeric strings all work; a missing, null or non-numeric value gives 0.
        ''' </summary>
        Private Shared Function Getal(m As Momentopname, kolom As String) As Double
            Dim wie As Object = Nothing, x As Double
            If m.Kop.TryGetValue(kolom, wie) AndAlso wie IsNot Nothing AndAlso
                Double.TryParse(Convert.ToString(wie, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, x) Then Return x
            Return 0
        End Function

        ''' <summary>Sleutel van een lijnrij: de sorteervelden van haar tabel.</summary>
        Private Shared Function Sleutel(info As Soortinfo, tabel As String, rij As Dictionary(Of String, Object)) As String
            ' Joins the Tekst of each sort field with "|". A quote item with seq_nr 3 gives "3"; a
            ' tree row with composition 7, level 2, parent 1 and seq 4 gives "7|2|1|4". A missing
            ' field gives an empty segment.
            Return String.Join("|", (From k In info.Lijnen Where k.Tabel = tabel).First().Sorteer.
                                        Select(Function(k) If(rij.ContainsKey(k), Tekst(rij(k)), "")))
        End Function

        ''' <summary>
        ''' Gives a readable line name such as "Lijn 3 (descr)". Element-tree rows are called
        ''' "Middel", and descriptions over 50 characters are cut and end in an ellipsis.
        ''' </summary>
        Private Shared Function LijnNaam(tabel As String, rij As Dictionary(Of String, Object)) As String
            Dim seq As Object = Nothing
            Dim nr = If(rij.TryGetValue("seq_nr", seq), Tekst(seq), "")
            Dim omschr = If(rij.TryGetValue("descr", seq), Tekst(seq), "")
            If omschr.Length > 50 Then omschr = omschr.Substring(0, 50) & "…"
            Return If(tabel = "estimate_element_tree", "Middel ", "Lijn ") & nr &
                   If(omschr <> "", $" ({omschr})", "")
        End Function

        ''' <summary>Het verschil tussen twee momentopnames: de kop per kolom,
        ''' de teksten, en de lijnen per tabel, gekoppeld op hun sleutel.</summary>
        Private Shared Function Verschillen(info As Soortinfo, toen As Momentopname,
                                            nu As Momentopname) As List(Of PrivoNix.Documenten.VersieVerschil)
            ' Works in three passes: header columns, resolved texts, then each line table matched
            ' on its key. The result lists the Toen and Nu text for each difference.
            Dim v As New List(Of PrivoNix.Documenten.VersieVerschil)()
            ' The union includes columns present in only one snapshot; the missing side compares
            ' as "".
            For Each k In toen.Kop.Keys.Union(nu.Kop.Keys, StringComparer.OrdinalIgnoreCase)
                If Stil.Contains(k) OrElse Tekstkolommen.Contains(k, StringComparer.OrdinalIgnoreCase) Then Continue For
                Dim a = Tekst(If(toen.Kop.ContainsKey(k), toen.Kop(k), Nothing))
                Dim b = Tekst(If(nu.Kop.ContainsKey(k), nu.Kop(k), Nothing))
                If a <> b Then v.Add(New PrivoNix.Documenten.VersieVerschil() With {.Waar = "Kop", .Veld = Label(k), .Toen = a, .Nu = b})
            Next
            ' Texts are compared trimmed, without Tekst formatting. The keys are matched
            ' case-sensitively, and the texts are reported under "Kop" with the label of their id
            ' column.
            For Each k In toen.Teksten.Keys.Union(nu.Teksten.Keys)
                Dim a = If(toen.Teksten.ContainsKey(k), toen.Teksten(k), ""),
                    b = If(nu.Teksten.ContainsKey(k), nu.Teksten(k), "")
                If a.Trim() <> b.Trim() Then v.Add(New PrivoNix.Documenten.VersieVerschil() With {.Waar = "Kop", .Veld = Label(k), .Toen = a.Trim(), .Nu = b.Trim()})
            Next
            ' Only line tables defined for the soort are compared; any other table in a snapshot
            ' is ignored.
            For Each deel In info.Lijnen
                Dim oudeRijen = If(toen.Lijnen.ContainsKey(deel.Tabel), toen.Lijnen(deel.Tabel), New List(Of Dictionary(Of String, Object))()),
                    nieuweRijen = If(nu.Lijnen.ContainsKey(deel.Tabel), nu.Lijnen(deel.Tabel), New List(Of Dictionary(Of String, Object))())
                ' Rows sharing a key are grouped, and only the first row of each group is
                ' compared.
                Dim oud = oudeRijen.GroupBy(Function(r) Sleutel(info, deel.Tabel, r)).ToDictionary(Function(g) g.Key, Function(g) g.First())
                Dim nieuw = nieuweRijen.GroupBy(Function(r) Sleutel(info, deel.Tabel, r)).ToDictionary(Function(g) g.Key, Function(g) g.First())
                For Each s In oud.Keys.Union(nieuw.Keys)
                    If Not nieuw.ContainsKey(s) Then
                        ' A key only in the old snapshot is a removed line named after the old
                        ' row; a key only in the new one is an added line.
                        v.Add(New PrivoNix.Documenten.VersieVerschil() With {.Waar = LijnNaam(deel.Tabel, oud(s)), .Veld = "(lijn)", .Toen = "er was een lijn", .Nu = "weg"}) : Continue For
                    End If
                    If Not oud.ContainsKey(s) Then
                        v.Add(New PrivoNix.Documenten.VersieVerschil() With {.Waar = LijnNaam(deel.Tabel, nieuw(s)), .Veld = "(lijn)", .Toen = "geen lijn", .Nu = "nieuw"}) : Continue For
                    End If
                    ' For matched rows every column is compared except the technical ones; the
                    ' line is named after the new row, so a changed description shows its new
                    ' text.
                    For Each k In oud(s).Keys.Union(nieuw(s).Keys, StringComparer.OrdinalIgnoreCase)
                        If Stil.Contains(k) Then Continue For
                        Dim a = Tekst(If(oud(s).ContainsKey(k), oud(s)(k), Nothing)),
                            b = Tekst(If(nieuw(s).ContainsKey(k), nieuw(s)(k), Nothing))
                        If a <> b Then v.Add(New PrivoNix.Documenten.VersieVerschil() With {.Waar = LijnNaam(deel.Tabel, nieuw(s)), .Veld = Label(k), .Toen = a, .Nu = b})
                    Next
                Next
            Next
            Return v
        End Function

        ''' <summary>Eén zin die een versie samenvat tegenover de vorige.</summary>
        Private Shared Function Samenvatting(info As Soortinfo, vorige As Momentopname, nu As Momentopname) As String
            ' Nullable count of the first line table; with no line table it prints as empty.
            ' Example: "Eerste versie: 12 lijnen, totaal € 1.234,50".
            Dim lijnen = nu.Lijnen.Values.FirstOrDefault()?.Count
            Dim tot = Getal(nu, info.Totaal)
            If vorige Is Nothing Then Return $"Eerste versie: {lijnen} lijnen, totaal € {tot.ToString("#,##0.00", Be)}"

            Dim lijst = Verschillen(info, vorige, nu)
            ' Reached when only technical columns differ, because those are in the hash but not in
            ' the comparison.
            If lijst.Count = 0 Then Return "Geen inhoudelijke wijziging (enkel datum of gebruiker van wijzigen)"

            ' Header labels are deduplicated. Lines with field changes are counted once each by
            ' their name, however many fields changed.
            Dim kop = (From x In lijst Where x.Waar = "Kop" Select x.Veld).Distinct().ToList()
            Dim toe = lijst.Where(Function(x) x.Nu = "nieuw").Count()
            Dim weg = lijst.Where(Function(x) x.Nu = "weg").Count()
            Dim gew = (From x In lijst Where x.Waar <> "Kop" AndAlso x.Veld <> "(lijn)" Select x.Waar).Distinct().Count()

            Dim d As New List(Of String)()
            ' At most five header fields are named; seven changes give the first five plus " en 2
            ' meer".
            If kop.Count > 0 Then d.Add(String.Join(", ", kop.Take(5)) & If(kop.Count > 5, $" en {kop.Count - 5} meer", ""))
            If toe > 0 Then d.Add($"{toe} lijn(en) bij")
            If weg > 0 Then d.Add($"{weg} lijn(en) weg")
            If gew > 0 Then d.Add($"{gew} lijn(en) gewijzigd")
            Dim prev = Getal(vorige, info.Totaal)
            ' Differences under half a cent are ignored, so 100.00 against 100.004 adds no total
            ' entry.
            If Math.Abs(prev - tot) > 0.005 Then d.Add($"totaal € {prev.ToString("#,##0.00", Be)} → € {tot.ToString("#,##0.00", Be)}")

            Dim resultaat = String.Join("; ", d)
            ' Cut to 990 characters to stay inside the nvarchar(1000) column.
            Return If(resultaat.Length > 990, resultaat.Substring(0, 990), resultaat)
        End Function

        ''' <summary>Zet een waarde uit de momentopname om naar het SQL-type
        ''' van de kolom (naam zoals TYPE_NAME die geeft).</summary>
        Private Shared Function SqlWaarde(v As Object, soort As String) As Object
            If v Is Nothing Then Return Nothing
            Select Case soort
                Case "datetime", "datetime2", "smalldatetime", "date"
                    If TypeOf v Is Date Then Return v
                    Dim d As Date
                    If Date.TryParse(Convert.ToString(v, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
                    Return Nothing
                Case "bit" : Return If(TypeOf v Is Boolean, v, Convert.ToInt64(v, CultureInfo.InvariantCulture) <> 0)
                Case "float", "real", "decimal", "numeric", "money", "smallmoney" : Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
                Case "int", "smallint", "tinyint", "bigint" : Return Convert.ToInt64(v, CultureInfo.InvariantCulture)
                ' A value that is not a GUID makes Guid.Parse throw, which ends the restore
                ' without a commit.
                Case "uniqueidentifier" : Return Guid.Parse(Convert.ToString(v, CultureInfo.InvariantCulture))
                Case Else : Return Convert.ToString(v, CultureInfo.InvariantCulture)
            End Select
        End Function

#Region "data"
        Private Shared Async Function RijenAsync(conn As SqlConnection, tx As SqlTransaction,
                                          sql As String, nummer As String, type As Integer) As Task(Of List(Of Dictionary(Of String, Object)))
            Dim lijst As New List(Of Dictionary(Of String, Object))()
            Using c As New SqlCommand(sql, conn, tx)
                c.CommandTimeout = 120
                c.Parameters.AddWithValue("@nummer", nummer)
                c.Parameters.AddWithValue("@type", type)
                Using crs = Await c.ExecuteReaderAsync()
                    While Await crs.ReadAsync()
                        Dim rij As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                        For i = 0 To crs.FieldCount - 1
                            ' binaire en vluchtige kolommen horen niet in een versie
                            If crs.GetFieldType(i) Is GetType(Byte()) OrElse Vluchtig.Contains(crs.GetName(i)) Then Continue For
                            Dim w = crs.GetValue(i)
                            ' DBNull becomes Nothing, which serializes as JSON null and shows as
                            ' "" in Tekst.
                            rij(crs.GetName(i)) = If(TypeOf w Is DBNull, Nothing, w)
                        Next
                        lijst.Add(rij)
                    End While
                End Using
            End Using
            Return lijst
        End Function

        ''' <summary>
        ''' Returns Nothing when the header row is missing; only the first header row is used. Lines
        ''' are read with ORDER BY on their sort fields, so row order stays stable and an unchanged
        ''' document keeps the same hash.
        ''' </summary>
        Private Async Function LeesAsync(conn As SqlConnection, tx As SqlTransaction,
                                 info As Soortinfo, nummer As String) As Task(Of Momentopname)
            Dim k = Await RijenAsync(conn, tx, $"SELECT * FROM TALTENIX.{info.Kop} WHERE {info.Waar}", nummer, info.Type)
            If k.Count = 0 Then Return Nothing
            Dim m As New Momentopname() With {.Kop = k(0)}
            For Each deel In info.Lijnen
                m.Lijnen(deel.Tabel) = Await RijenAsync(conn, tx, $"SELECT * FROM TALTENIX.{deel.Tabel} WHERE {deel.Waar} ORDER BY {String.Join(", ", deel.Sorteer)}", nummer, info.Type)
            Next
            For Each tk In Tekstkolommen
                Dim id As Object = Nothing
                ' Skips a text column that is absent, null or holds an id of 0 or less.
                If Not m.Kop.TryGetValue(tk, id) OrElse id Is Nothing OrElse Convert.ToInt64(id, Be) <= 0 Then Continue For
                Dim tekstwaarde = Await Dapper.SqlMapper.ExecuteScalarAsync(Of String)(conn, "SELECT CAST(txt AS nvarchar(max)) FROM TALTENIX.txt WHERE txt_id = @id",
                                                   New With {.id = Convert.ToInt64(id, Be)}, tx)
                ' An id that finds no text row is stored as "".
                m.Teksten(tk) = If(tekstwaarde, "")
            Next
            Return m
        End Function

        ''' <summary>
        ''' The highest id is the latest version. Without a match, Dapper's default tuple comes back
        ''' with Nothing arrays.
        ''' </summary>
        Private Async Function LaatsteAsync(conn As SqlConnection, tx As SqlTransaction,
                                     soort As String, nummer As String) As Task(Of (Id As Long, Hash As Byte(), Inhoud As Byte()))
            Return Await Dapper.SqlMapper.QueryFirstOrDefaultAsync(Of (Long, Byte(), Byte()))(conn, $"SELECT TOP (1) id, hash, inhoud FROM {_db.SchemaPrefix}erp_versie WHERE db = @db AND soort = @soort AND nummer = @nummer ORDER BY id DESC", New With {.db = Databank, .soort = soort, .nummer = nummer}, tx)
        End Function

        ''' <summary>De versies van een document, nieuwste eerst. Legt eerst de
        ''' huidige toestand vast als die intussen veranderd is.</summary>
        Public Async Function LijstAsync(soort As String, nummer As String) As Task(Of List(Of PrivoNix.Documenten.DocumentVersie)) Implements PrivoNix.Documenten.IVersies.LijstAsync
            ' Lowercased to match the stored soort.
            soort = soort.ToLowerInvariant
            Using conn = Await _db.OpenAsync()
                Await KlaarAsync(conn)
                ' The current state is captured first, with source TALTENIX, so a change made
                ' outside the ERP appears as its own version before listing. For an unknown soort
                ' nothing is captured.
                Await VastleggenInAsync(conn, Nothing, soort, nummer, "TALTENIX")   'eerst de intussen veranderde toestand
                ' ISNULL keeps nullable columns from mapping to missing values; rows come newest
                ' first.
                Return (Await Dapper.SqlMapper.QueryAsync(Of PrivoNix.Documenten.DocumentVersie)(conn, $"
SELECT id AS Id, tijd AS Tijd, wie AS Wie, bron AS Bron, ISNULL(samenvatting, N'') AS Samenvatting, ISNULL(totaal, 0) AS Totaal, ISNULL(lijnen, 0) AS Lijnen
FROM {_db.SchemaPrefix}erp_versie WHERE db = @db AND soort = @soort AND nummer = @nummer ORDER BY id DESC",
                    New With {.db = Databank, .soort = soort, .nummer = nummer})).ToList()
            End Using
        End Function

        ''' <summary>Het verschil van de versie tegenover de huidige toestand.
        ''' Lege lijst als de versie of het document niet bestaat.</summary>
        Public Async Function VerschilAsync(soort As String, nummer As String, versieId As Long) As Task(Of List(Of PrivoNix.Documenten.VersieVerschil)) Implements PrivoNix.Documenten.IVersies.VerschilAsync
            ' Toen is the stored version and Nu the current state.
            soort = soort.ToLowerInvariant
            Dim details = Info(soort)
            Using conn = Await _db.OpenAsync()
                Await KlaarAsync(conn)
                Dim inhoud = Await Dapper.SqlMapper.ExecuteScalarAsync(Of Byte())(conn,
                    $"SELECT inhoud FROM {_db.SchemaPrefix}erp_versie WHERE id = @versieId AND db = @db AND nummer = @nummer",
                    New With {.versieId = versieId, .db = Databank, .nummer = nummer})
                ' An unknown version id or a version for another number gives an empty list.
                If inhoud Is Nothing Then Return New List(Of PrivoNix.Documenten.VersieVerschil)()
                Dim nu = Await LeesAsync(conn, Nothing, details, nummer)
                If nu Is Nothing Then Return New List(Of PrivoNix.Documenten.VersieVerschil)()
                Return Verschillen(details, Uitpakken(inhoud), nu)
            End Using
        End Function

        ''' <summary>De lijnen (estimate_item) van een offerteversie, volgens
        ''' seq_nr – een losse kopie, raakt de werkelijke lijnen niet aan.</summary>
        Public Async Function OfferteLijnenAsync(nummer As String, versieId As Long) As Task(Of List(Of PrivoNix.Offertes.OfferteLijn)) Implements PrivoNix.Documenten.IVersies.OfferteLijnenAsync
            ' Restricted to quote versions. The lines come from the stored snapshot, not from the
            ' live tables.
            Using conn = Await _db.OpenAsync()
                Await KlaarAsync(conn)
                Dim inhoud = Await Dapper.SqlMapper.ExecuteScalarAsync(Of Byte())(conn,
                    $"SELECT inhoud FROM {_db.SchemaPrefix}erp_versie WHERE id = @versieId AND db = @db AND soort = N'offerte' AND nummer = @nummer",
                    New With {.versieId = versieId, .db = Databank, .nummer = nummer})
                If inhoud Is Nothing Then Return New List(Of PrivoNix.Offertes.OfferteLijn)()
                Dim lijnen As List(Of Dictionary(Of String, Object)) = Nothing
                If Not Uitpakken(inhoud).Lijnen.TryGetValue("estimate_item", lijnen) OrElse lijnen Is Nothing Then Return New List(Of PrivoNix.Offertes.OfferteLijn)()
                ' A Boolean becomes 1 or 0 and a number or numeric string is parsed with invariant
                ' culture; anything else is 0. The flags below are true for any nonzero value.
                Dim dbl = Function(d As Dictionary(Of String, Object), k As String) As Double
                              Dim v As Object = Nothing
                              If d.TryGetValue(k, v) AndAlso v IsNot Nothing Then
                                  If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
                                  Dim dd As Double
                                  Return If(Double.TryParse(Convert.ToString(v, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, dd), dd, 0)
                              End If
                              Return 0
                          End Function
                ' Null or missing gives ""; other values are formatted with invariant culture.
                Dim txt = Function(d As Dictionary(Of String, Object), k As String) As String
                              Dim v As Object = Nothing
                              Return If(d.TryGetValue(k, v) AndAlso v IsNot Nothing, Convert.ToString(v, CultureInfo.InvariantCulture), "")
                          End Function
                ' Sorted numerically on seq_nr; CInt rounds fractional values to whole numbers.
                Return (From d In lijnen Order By dbl(d, "seq_nr") Select New PrivoNix.Offertes.OfferteLijn() With {
                    .SeqNr = CInt(dbl(d, "seq_nr")), .Titel = txt(d, "title"), .Positie = txt(d, "estimate_position"), .ArtType = CInt(dbl(d, "art_type")), .ArtId = CInt(dbl(d, "art_id")),
                    .Code = txt(d, "call_id"), .Omschrijving = txt(d, "descr"), .Aantal = dbl(d, "quantity"), .Eenheid = txt(d, "unit"),
                    .KostMateriaal = dbl(d, "costprice_material"), .KostMaterieel = dbl(d, "costprice_equipment"), .KostOnderaanneming = dbl(d, "costprice_subcontract"),
                    .Norm = dbl(d, "norm"), .Uurkost = dbl(d, "labor_c_price"), .FactorMateriaal = dbl(d, "factor_material"), .FactorArbeid = dbl(d, "factor_labor"),
                    .FactorMaterieel = dbl(d, "factor_equipment"), .FactorOnderaanneming = dbl(d, "factor_subcontract"), .ExtraKost = dbl(d, "extra_cost"),
                    .Eenheidsprijs = dbl(d, "unit_price"), .Totaal = dbl(d, "total_price"), .TotaalKost = dbl(d, "total_costprice"),
                    .TotaalKostMateriaal = dbl(d, "total_costprice_material"), .TotaalKostArbeid = dbl(d, "total_costprice_labor"), .TotaalKostMaterieel = dbl(d, "total_costprice_equipment"),
                    .TotaalKostOnderaanneming = dbl(d, "total_costprice_subcontract"), .TotaalUren = dbl(d, "total_hours"),
                    .Goedgekeurd = (dbl(d, "fl_approved") <> 0), .IsVariant = (dbl(d, "fl_variant") <> 0), .Vergrendeld = (dbl(d, "fl_locked") <> 0),
                    .Prijstype = CInt(dbl(d, "salesprice_type")), .CompositionId = CInt(dbl(d, "composition_id")), .GroepId = CInt(dbl(d, "group_id"))}).ToList()
            End Using
        End Function

        ''' <summary>Of terugzetten kan: lege tekst = ja, anders de reden.</summary>
        Public Async Function KanTerugzettenAsync(soort As String, nummer As String) As Task(Of String) Implements PrivoNix.Documenten.IVersies.KanTerugzettenAsync
            ' No version table is needed here, because only document tables are read.
            Using conn = Await _db.OpenAsync()
                Return Await WaaromNietAsync(conn, Nothing, soort.ToLowerInvariant, nummer)
            End Using
        End Function

        ''' <summary>Wat terugzetten belet: doorboekingen, verzending via Peppol
        ''' en een offerte die bij iemand anders open staat.</summary>
        Private Async Function WaaromNietAsync(conn As SqlConnection, tx As SqlTransaction,
                               soort As String, nummer As String) As Task(Of String)
            ' Returns the first blocking reason found, or "" when nothing blocks or the soort is
            ' not handled.
            Select Case soort
                Case "factuur", "creditnota"
                    ' The tuple holds the booked flag, the sent flag and the count of transferred
                    ' lines. A missing invoice gives (False, False, 0) and so no reason.
                    Dim factuur = Await Dapper.SqlMapper.QueryFirstOrDefaultAsync(Of (Boolean, Boolean, Integer))(conn, "SELECT CAST(ISNULL(fl_booked_in_cubic, 0) AS bit), CAST(ISNULL(fl_sent_to_peppol, 0) AS bit),
                                (SELECT COUNT(*) FROM TALTENIX.invoice_line AS l WHERE l.invoice_id = f.id AND l.type = f.type AND ISNULL(l.transfer_type, 0) <> 0)
                         FROM TALTENIX.invoice AS f WHERE f.id = @nummer AND f.type = @type", New With {.nummer = nummer, .type = If(soort = "creditnota", 2, 1)}, tx)
                    If factuur.Item1 Then Return "De factuur is doorgeboekt naar de boekhouding."
                    If factuur.Item2 Then Return "De factuur is via Peppol verstuurd."
                    If factuur.Item3 > 0 Then Return "Er zijn lijnen doorgeboekt; verwijder eerst die doorboeking."

                Case "verkoopofferte"
                    Dim lijnen = Await Dapper.SqlMapper.ExecuteScalarAsync(Of Integer)(conn, "SELECT COUNT(*) FROM TALTENIX.sales_estimate_line WHERE invoice_id = @nummer AND ISNULL(transfer_type, 0) <> 0", New With {.nummer = nummer}, tx)
                    If lijnen > 0 Then Return "Er zijn lijnen omgezet naar een ander document; verwijder eerst die doorboeking."

                Case "offerte"
                    ' The transferred items are checked before the open-by check; a missing quote
                    ' gives an empty user_open.
                    Dim offerte = Await Dapper.SqlMapper.QueryFirstOrDefaultAsync(Of (String, Integer))(conn, "SELECT ISNULL(user_open, N''), (SELECT COUNT(*) FROM TALTENIX.estimate_item AS i WHERE i.estimate_id = e.id AND ISNULL(i.transfer_type, 0) <> 0) FROM TALTENIX.estimate AS e WHERE e.id = @nummer", New With {.nummer = nummer}, tx)
                    If offerte.Item1 Is Nothing Then offerte.Item1 = ""
                    If offerte.Item2 > 0 Then Return "Er zijn posten doorgeboekt; verwijder eerst die doorboeking."
                    ' open op deze computer of bij de eigen gebruiker belet niet
                    Dim eigen = offerte.Item1.Trim().EndsWith("@" & Environment.MachineName, StringComparison.OrdinalIgnoreCase) OrElse
                        String.Equals(offerte.Item1.Trim(), If(_db.Gebruiker, "").Trim(), StringComparison.OrdinalIgnoreCase)
                    If offerte.Item1.Trim() <> "" AndAlso Not eigen Then Return $"De offerte staat open bij {offerte.Item1.Trim()}."
            End Select

            Return ""
        End Function

        ''' <summary>Zet een document terug naar een versie: de huidige toestand
        ''' wordt eerst vastgelegd, daarna worden kop, teksten en lijnen in één
        ''' transactie overschreven. Lege tekst = gelukt, anders de reden.</summary>
        Public Async Function TerugzettenAsync(soort As String, nummer As String, versieId As Long) As Task(Of String) Implements PrivoNix.Documenten.IVersies.TerugzettenAsync
            ' Lowercased for the lookup in Info and in the version table.
            soort = soort.ToLowerInvariant
            Dim details = Info(soort)
            If details Is Nothing Then Return "Deze soort heeft geen versies."
            Dim gebruiker = _db.Gebruiker
            If gebruiker Is Nothing Then gebruiker = ""
            ' The first 15 characters of the user, used for user_modif and for saving texts.
            Dim wie = Left(gebruiker, 15)
            Using conn = Await _db.OpenAsync()
                Await KlaarAsync(conn)
                Dim inhoud = Await Dapper.SqlMapper.ExecuteScalarAsync(Of Byte())(conn,
                    $"SELECT inhoud FROM {_db.SchemaPrefix}erp_versie WHERE id = @versieId AND db = @db AND nummer = @nummer",
                    New With {.versieId = versieId, .db = Databank, .nummer = nummer})
                ' The query does not filter on soort; the version is found by id, database and
                ' number.
                If inhoud Is Nothing Then Return "Die versie bestaat niet."
                Dim v = Uitpakken(inhoud)
                Using tx = conn.BeginTransaction()
                    ' ---- De kop vergrendelen ----
                    Await Dapper.SqlMapper.ExecuteAsync(conn, $"SELECT id FROM TALTENIX.{details.Kop} WITH (UPDLOCK) WHERE {details.Waar}",
                        New With {.nummer = nummer, .type = details.Type}, tx)
                    Dim reden = Await WaaromNietAsync(conn, tx, soort, nummer)
                    ' Returning inside the Using disposes the transaction without a commit, which
                    ' rolls it back and releases the lock.
                    If reden <> "" Then Return "Terugzetten kan niet: " & reden

                    ' de huidige toestand eerst bewaren, zodat het terugzetten zelf terug te draaien is
                    Await VastleggenInAsync(conn, tx, soort, nummer, "Voor terugzetten")
                    ' ---- De kop: bestaand record updaten (id, type en technische kolommen blijven) ----
                    Dim kolommen = Await KolommenAsync(conn, tx, details.Kop)
                    ' These columns are never overwritten from the version; ts_modif and
                    ' user_modif are set fresh below.
                    Dim kol As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"id", "type", "ts_crea", "user_crea", "ts_modif", "user_modif", "user_open"}
                    Dim sets As New List(Of String)()
                    Dim p As New Dapper.DynamicParameters()
                    p.Add("nummer", nummer)
                    p.Add("type", details.Type)
                    p.Add("wie", wie)
                    Dim i = 0
                    For Each g In v.Kop
                        ' Sets only columns that still exist and are not identity, computed or
                        ' binary; current columns absent from the snapshot keep their value.
                        If kol.Contains(g.Key) OrElse Not kolommen.ContainsKey(g.Key) Then Continue For
                        ' Column names are bracketed; the numbered parameters k0, k1 and so on
                        ' cannot clash with nummer, type or wie.
                        sets.Add($"[{g.Key}] = @k{i}")
                        p.Add($"k{i}", SqlWaarde(g.Value, kolommen(g.Key)))
                        i += 1
                    Next
                    sets.Add("ts_modif = GETDATE()")
                    sets.Add("user_modif = @wie")
                    Dim bijgewerkt = Await Dapper.SqlMapper.ExecuteAsync(conn,
                        $"UPDATE TALTENIX.{details.Kop} SET {String.Join(", ", sets)} WHERE {details.Waar}", p, tx)
                    ' No updated row means the header is gone; returning here rolls back the
                    ' capture made just before.
                    If bijgewerkt = 0 Then Return "Terugzetten kan niet: het document bestaat niet meer."

                    ' ---- De teksten (ruimtetekst) ----
                    For Each px In v.Teksten
                        Dim tid As Object = Nothing
                        ' Uses the text id from the restored header, so the text goes back under
                        ' the id that version pointed to.
                        If Not v.Kop.TryGetValue(px.Key, tid) OrElse tid Is Nothing Then Continue For
                        Await Teksten.BewaarAsync(conn, tx, CInt(Convert.ToInt64(tid, Be)), px.Value, wie)
                    Next

                    ' ---- De lijnen: alles wissen en uit de versie opnieuw invoegen ----
                    For Each deel In details.Lijnen
                        ' Column types are fetched once per line table, for SqlWaarde and for
                        ' filtering.
                        Dim kolommenDeel = Await KolommenAsync(conn, tx, deel.Tabel)
                        Dim lijnen As List(Of Dictionary(Of String, Object)) = Nothing
                        ' All current lines are deleted first, even when the snapshot has no entry
                        ' for this table, so such a table ends up empty.
                        Await Dapper.SqlMapper.ExecuteAsync(conn, $"DELETE FROM TALTENIX.{deel.Tabel} WHERE {deel.Waar}",
                            New With {.nummer = nummer, .type = details.Type}, tx)
                        If Not v.Lijnen.TryGetValue(deel.Tabel, lijnen) Then Continue For
                        For Each r In lijnen
                            ' enkel kolommen die de tabel nu nog heeft; verdwenen kolommen worden overgeslagen
                            Dim gewenst = r.Keys.Where(Function(k) kolommenDeel.ContainsKey(k)).ToList()
                            ' A row with no remaining columns is skipped instead of sent as an
                            ' empty INSERT.
                            If gewenst.Count = 0 Then Continue For
                            Dim rp As New Dapper.DynamicParameters()
                            For n = 0 To gewenst.Count - 1
                                rp.Add($"v{n}", SqlWaarde(r(gewenst(n)), kolommenDeel(gewenst(n))))
                            Next
                            ' Rows go back in snapshot order, which is the ORDER BY of their sort
                            ' fields.
                            Await Dapper.SqlMapper.ExecuteAsync(conn,
                                $"INSERT INTO TALTENIX.{deel.Tabel} ({String.Join(", ", gewenst.Select(Function(n) $"[{n}]"))}) VALUES ({String.Join(", ", gewenst.Select(Function(n, j) $"@v{j}"))})", rp, tx)
                        Next
                    Next

                    ' ---- de teruggezette toestand als nieuwe versie ----
                    Await VastleggenInAsync(conn, tx, soort, nummer, "ERP")
                    ' The commit makes the pre-restore version, all overwrites and the
                    ' post-restore version permanent together.
                    tx.Commit()
                    ' An empty string means the restore succeeded.
                    Return ""
                End Using

            End Using
        End Function

        ''' <summary>Kolomnaam→type van een tabel (om de meegaande waarden goed
        ''' naar hun type te vormen).</summary>
        Private Shared Async Function KolommenAsync(conn As SqlConnection, tx As SqlTransaction,
                                             tabel As String) As Task(Of Dictionary(Of String, String))
            ' Looks up the columns of the schema-qualified table in sys.columns, leaving out
            ' identity, computed, timestamp and binary columns. An unknown table gives an empty
            ' dictionary.
            Return (Await Dapper.SqlMapper.QueryAsync(Of (String, String))(conn, "
SELECT c.name, TYPE_NAME(c.system_type_id) FROM sys.columns AS c
WHERE c.object_id = OBJECT_ID(@t) AND c.is_identity = 0 AND c.is_computed = 0 AND TYPE_NAME(c.system_type_id) NOT IN (N'timestamp', N'image', N'varbinary', N'binary')",
                New With {.t = "TALTENIX." & tabel}, tx)).ToDictionary(Function(x) x.Item1, Function(x) x.Item2, StringComparer.OrdinalIgnoreCase)
        End Function

#End Region

        ''' <summary>Maakt de versietabel aan als die nog niet bestaat (eenmaal per instantie).</summary>
        Private Async Function KlaarAsync(conn As SqlConnection) As Task
            ' Runs at most one successful creation per instance.
            If _klaar Then Return
            ' Runs MaakTabel through sp_executesql inside the database named by SysteemDatabase.
            ' Any "]" in that name is doubled so the bracketed identifier stays intact.
            Await Dapper.SqlMapper.ExecuteAsync(conn, $"EXEC [{_db.SysteemDatabase.Replace("]", "]]")}].sys.sp_executesql @sql", New With {.sql = MaakTabel})
            _klaar = True
        End Function
    End Class

End Namespace
