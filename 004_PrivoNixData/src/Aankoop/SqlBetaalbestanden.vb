' Builds SEPA-style payment files for approved, unpaid purchase invoices, stores them in two
' tables it creates on demand, and moves the invoices through their TALTENIX status as each file
' is created, paid or withdrawn. TeBetalenAsync lists candidate invoices and RekeningenAsync lists
' the paying accounts; MaakAsync combines both, hands the grouping and XML to Betaalbestand, and
' records one header row plus one line per invoice. AlsBetaaldAsync and IntrekkenAsync later close
' a file, either booking every unpaid invoice as paid or restoring each invoice's saved status.
' Only MaakAsync creates the tables, so BestandenAsync and TeBetalenAsync first check that they
' exist, while InhoudAsync, AlsBetaaldAsync and IntrekkenAsync query them directly.
Imports PrivoNix.Aankoop
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Aankoop
Public Class SqlBetaalbestanden
    Implements IBetaalbestanden

    ''' <summary>
    ''' Supplies every connection and the current user name; each public method opens its own
    ''' connection from it.
    ''' </summary>
    Private ReadOnly _db As TaltenixDatabase

    ''' <summary>
    ''' Purchase status values: 3 is written when a file is created, 2 when it is paid, and invoices
    ''' with status 2 are never offered for payment.
    ''' </summary>
    Private Const StatusBetaald As Integer = 2, StatusBijDeBank As Integer = 3

    Public Sub New(db As TaltenixDatabase)
        _db = db
    End Sub

    ''' <summary>
    ''' Returns True only when the line table exists; callers use this to skip queries that would
    ''' otherwise fail before MaakAsync has created the tables.
    ''' </summary>
    Private Shared Async Function BestaatAsync(conn As SqlConnection) As Task(Of Boolean)
        Return Await conn.ExecuteScalarAsync(Of Integer)("SELECT CASE WHEN OBJECT_ID(N'TALTENIX.erp_betaalbestand_lijn', N'U') IS NULL THEN 0 ELSE 1 END") = 1
    End Function

    Private ReadOnly Property Wie As String
        Get
            ' Cut to 15 characters to fit the nvarchar(15) door and betaald_door columns; a
            ' missing user gives an empty string.
            Return Left(If(_db.Gebruiker, ""), 15)
        End Get
    End Property

    ''' <summary>
    ''' Genereert een betaalbestand voor de gekozen openstaande facturen, bewaart
    ''' het bestand en zet de facturen op <b>In betaling</b>.
    ''' </summary>
    Public Async Function MaakAsync(ids As IEnumerable(Of Integer), opties As BetaalbestandOpties) As Task(Of BetaalbestandResultaat) _
            Implements IBetaalbestanden.MaakAsync
        Dim resultaat As New BetaalbestandResultaat

        ' The account must be present and carry a valid IBAN before any database work starts.
        If opties?.Rekening Is Nothing OrElse Not Betaalbestand.IbanGeldig(opties.Rekening.Iban) Then
            resultaat.Fout = "Kies de rekening waarmee je betaalt."
            Return resultaat
        End If

        ' Duplicate ids collapse into one, so an invoice chosen twice is paid once; an empty
        ' selection stops here.
        Dim gekozen = ids.Distinct.ToHashSet
        If gekozen.Count = 0 Then
            resultaat.Fout = "Kies de facturen die je wil betalen."
            Return resultaat
        End If

        ' Invoices already in an open file are loaded too, so they can be reported as skipped
        ' instead of silently disappearing from the selection.
        Dim te_betalen = Await TeBetalenAsync(True)
        Dim overschrijvingen = te_betalen.Where(Function(t) gekozen.Contains(t.Id)).ToList()

        ' The filtered list is copied with ToList, so removing from overschrijvingen inside the
        ' loop is allowed.
        For Each factuur In overschrijvingen.Where(Function(x) x.InBestand <> "").ToList
            resultaat.Overgeslagen.Add($"{factuur.Leverancier} {factuur.Journaal}: staat al in betaalbestand {factuur.InBestand}")
            overschrijvingen.Remove(factuur)
        Next

        ' Betaalbestand turns the remaining invoices into transfers and may add more reasons to
        ' the same Overgeslagen list; each transfer carries the ids of the invoices it pays.
        resultaat.Overschrijvingen = Betaalbestand.Overschrijvingen(overschrijvingen,
                                                                    opties.Verrekenen,
                                                                    resultaat.Overgeslagen)
        ' Returning here happens before any database write, so an empty run creates neither tables
        ' nor rows.
        If resultaat.Overschrijvingen.Count = 0 Then
            resultaat.Fout = "Er is niets om te betalen."
            Return resultaat
        End If
        ' The file total is the sum of the transfer amounts, not of the individual invoice
        ' amounts.
        resultaat.Totaal = resultaat.Overschrijvingen.Sum(Function(o) o.Bedrag)

        ' The tables are created, if missing, before the transaction begins.
        Using conn = Await _db.OpenAsync()
            Await conn.ExecuteAsync(MaakTabellen)

            ' Nothing comes back when no company has this id, for example the account with Bedrijf
            ' 0 taken from [system]; the XML then uses the account's own BedrijfNaam.
            Dim bedrijfsnaam As String = Await conn.ExecuteScalarAsync(Of String) _
                    ("SELECT LTRIM(RTRIM(ISNULL(name, N''))) FROM TALTENIX.invoice_companies WHERE id = @b",
                     New With {.b = opties.Rekening.Bedrijf})

            ' The busy check, both inserts and the status change run in one transaction, so
            ' another user either sees all of them or none.
            Using tx = conn.BeginTransaction()
                ' Verweer tegen parallel openen: staat een van deze facturen intussen
                ' in een lopend betaalbestand, dan wordt er geen betaalbestand gemaakt.
                Dim mee = resultaat.Overschrijvingen.SelectMany(Function(o) o.AankoopIds).ToList

                ' UPDLOCK with HOLDLOCK keeps the matched rows and key ranges locked until commit,
                ' so a second MaakAsync for the same invoices waits here and then finds them busy.
                Dim bezet = Await conn.ExecuteScalarAsync(Of Integer) _
                        ("
SELECT COUNT(*) FROM TALTENIX.erp_betaalbestand_lijn AS l WITH (UPDLOCK, HOLDLOCK)
INNER JOIN TALTENIX.erp_betaalbestand AS b WITH (UPDLOCK, HOLDLOCK) ON b.id = l.bestand_id
WHERE l.aankoop_id IN @mee AND b.betaald IS NULL AND b.ingetrokken IS NULL",
                         New With {.mee = mee}, tx)
                ' Rolling back releases the locks before returning, and no file id is used up.
                If bezet > 0 Then
                    tx.Rollback()
                    resultaat.Fout = "Intussen staat een van deze facturen al in een ander betaalbestand. Ververs de lijst en probeer opnieuw."
                    Return resultaat
                End If

                ' One timestamp feeds gemaakt, the file id and the file name, so all three show
                ' the same day.
                Dim nu = Date.Now
                ' bestandsnaam and inhoud start empty because both columns are NOT NULL and their
                ' values need the new id; SCOPE_IDENTITY returns that id within this batch.
                resultaat.Id = Await conn.ExecuteScalarAsync(Of Integer) _
                        ("
INSERT INTO TALTENIX.erp_betaalbestand (gemaakt, door, bedrijf, rekening, uitvoeringsdatum, versie, aantal, totaal, bestandsnaam, inhoud)
VALUES (@nu, @wie, @bedrijf, @rekening, @datum, @versie, @aantal, @totaal, N'', 0x);
SELECT CAST(SCOPE_IDENTITY() AS int);",
                         New With {.nu = nu,
                                   .wie = Wie,
                                   .bedrijf = opties.Rekening.Bedrijf,
                                   .rekening = Betaalbestand.NormaalIban(opties.Rekening.Iban),
                                   .datum = opties.Uitvoeringsdatum.Date,
                                   .versie = opties.Versie,
                                   .aantal = resultaat.Overschrijvingen.Count,
                                   .totaal = resultaat.Totaal}, tx)

                ' For id 57 the XML file id is "PRIVONIX" followed by yyyyMMdd and "-57". The file
                ' name is betaling-57-yyyyMMdd.xml, using the same timestamp.
                Dim bestandsId = $"PRIVONIX{nu:yyyyMMdd}-{resultaat.Id}"
                ' The XML is generated only after the id exists, because the file id embedded in
                ' it contains the id.
                resultaat.Inhoud = Betaalbestand.Xml(resultaat.Overschrijvingen, opties, If(bedrijfsnaam, opties.Rekening.BedrijfNaam), bestandsId, nu)
                ' With id 57 this gives betaling-57- followed by the eight-digit date and .xml.
                resultaat.Bestandsnaam = $"betaling-{resultaat.Id}-{nu:yyyyMMdd}.xml"

                ' The header row now gets the real name and content, still inside the same
                ' transaction.
                Await conn.ExecuteAsync("UPDATE TALTENIX.erp_betaalbestand SET bestandsnaam = @n, inhoud = @i WHERE id = @id",
                                        New With {.n = resultaat.Bestandsnaam,
                                                  .i = resultaat.Inhoud,
                                                  .id = resultaat.Id}, tx)

                ' One line per invoice: invoices grouped into one transfer share its end-to-end
                ' id, and each line stores its own rounded Teken amount looked up in the filtered
                ' invoice list.
                Dim lijnen = resultaat.Overschrijvingen.SelectMany(Function(o) o.AankoopIds.Select(Function(a) New With {.b = resultaat.Id,
                                                                                                                     .a = a,
                                                                                                                     .bedrag = Betaalbestand.Rond(overschrijvingen.First(Function(p) p.Id = a).Teken),
                                                                                                                     .e = o.EindeTotEinde})).ToList()
                ' `vorige_status` legt vast in welke TALTENIX-status de factuur stond, zodat
                ' die later kan worden teruggedraaid als het bestand wordt ingetrokken.
                Await conn.ExecuteAsync("INSERT INTO TALTENIX.erp_betaalbestand_lijn (bestand_id, aankoop_id, bedrag, end_to_end, vorige_status) SELECT @b, @a, @bedrag, @e, status FROM TALTENIX.purchase WHERE id = @a",
                                        lijnen, tx)

                ' StatusBijDeBank is a constant, so interpolating it adds no user input; this
                ' status also makes TeBetalenAsync flag the invoices even without an open file
                ' line.
                Await conn.ExecuteAsync($"UPDATE TALTENIX.purchase SET status = {StatusBijDeBank}, ts_modif = GETDATE(), user_modif = @wie WHERE id IN @mee",
                                        New With {.mee = mee, .wie = Wie}, tx)
                ' If anything above throws, the transaction is disposed without commit and nothing
                ' is stored.
                tx.Commit()
            End Using
        End Using

        Return resultaat
    End Function

    ''' <summary>
    ''' Geeft de reeds gegenereerde betaalbestanden (zonder inhoud).
    ''' </summary>
    Public Async Function BestandenAsync() As Task(Of List(Of BetaalbestandKort)) _
            Implements IBetaalbestanden.BestandenAsync
        ' Before the first file is made the tables may not exist; an empty list is returned
        ' instead of an error.
        Using conn = Await _db.OpenAsync()
            If Not Await BestaatAsync(conn) Then Return New List(Of BetaalbestandKort)

            ' Withdrawn files are left out, newest first; Betaald is derived from whether the paid
            ' timestamp is set.
            Return (Await conn.QueryAsync(Of BetaalbestandKort)("
SELECT id AS Id, gemaakt AS Gemaakt, ISNULL(door, N'') AS Door, rekening AS Rekening, uitvoeringsdatum AS Uitvoeringsdatum, aantal AS Aantal,
       CAST(totaal AS float) AS Totaal, bestandsnaam AS Bestandsnaam, CAST(CASE WHEN betaald IS NULL THEN 0 ELSE 1 END AS bit) AS Betaald
FROM TALTENIX.erp_betaalbestand WHERE ingetrokken IS NULL ORDER BY id DESC")).ToList
        End Using
    End Function

    ''' <summary>
    ''' Geeft de inhoud (XML) van een gegenereerd betaalbestand.
    ''' </summary>
    Public Async Function InhoudAsync(id As Integer) As Task(Of (String, Byte())) _
            Implements IBetaalbestanden.InhoudAsync
        ' QuerySingleAsync throws when no row has this id, so callers must pass an existing file
        ' id.
        Using conn = Await _db.OpenAsync()
            Return Await conn.QuerySingleAsync(Of (Bestandsnaam As String, Inhoud As Byte()))(
                "SELECT bestandsnaam, inhoud FROM TALTENIX.erp_betaalbestand WHERE id = @id", New With {.id = id})
        End Using
    End Function

    ''' <summary>
    ''' Markeert een betaalbestand als uitgevoerd door de bank: de facturen worden
    ''' volledig betaald.
    ''' </summary>
    Public Async Function AlsBetaaldAsync(id As Integer) As Task(Of Integer) _
            Implements IBetaalbestanden.AlsBetaaldAsync
        Using conn = Await _db.OpenAsync()
            ' The header read takes UPDLOCK, so concurrent AlsBetaaldAsync or IntrekkenAsync calls
            ' on the same file run one after the other.
            Using tx = conn.BeginTransaction()
                ' An unknown id yields a default tuple: Ingetrokken is Nothing and the invoice
                ' query finds no rows, so the call returns 0.
                Dim bestand = Await conn.QueryFirstOrDefaultAsync(Of (Datum As Date, Aangemaakt As Date, Ingetrokken As Date?)) _
                        ("SELECT CAST(uitvoeringsdatum AS datetime), gemaakt, ingetrokken FROM TALTENIX.erp_betaalbestand WITH (UPDLOCK) WHERE id = @id",
                         New With {.id = id}, tx)
                ' A withdrawn file is never booked as paid.
                If bestand.Ingetrokken IsNot Nothing Then
                    tx.Rollback()
                    Return 0
                End If

                ' Alle nog niet betaalde facturen die in dit bestand staan.
                Dim facturen = (Await conn.QueryAsync(Of Integer)("
SELECT p.id FROM TALTENIX.purchase AS p WITH (UPDLOCK) INNER JOIN TALTENIX.erp_betaalbestand_lijn AS l ON l.aankoop_id = p.id
WHERE l.bestand_id = @id AND ISNULL(p.fl_paid, 0) = 0 ORDER BY p.id",
                    New With {.id = id}, tx)).ToList
                ' Payments are dated on the file's execution date, not on the day it is marked
                ' paid; only the default tuple of an unknown id falls back to today.
                Dim betaaldatum As DateTime = If(bestand.Datum = Nothing, Date.Today, bestand.Datum.Date)
                For Each factuur In facturen
                    ' The connection and transaction are passed along, so every payment booking
                    ' commits or rolls back together with the file.
                    Await Aankoopbetalingen.VolledigBetaaldAsync(conn, tx, factuur, betaaldatum,
                                                                 $"Betaalbestand nr. {id}",
                                                                 Wie, Wie)
                Next

                ' With no open invoices left, the status update is skipped.
                If facturen.Count > 0 Then
                    ' Only the invoices found unpaid above are moved to StatusBetaald; invoices
                    ' paid in another way keep their status.
                    Await conn.ExecuteAsync($"UPDATE TALTENIX.purchase SET status = {StatusBetaald}, ts_modif = GETDATE(), user_modif = @wie WHERE id IN @open",
                                            New With {.open = facturen, .wie = Wie}, tx)
                End If

                ' The betaald IS NULL condition keeps the first paid timestamp and user when a
                ' file is marked paid a second time.
                Await conn.ExecuteAsync("UPDATE TALTENIX.erp_betaalbestand SET betaald = GETDATE(), betaald_door = @wie WHERE id = @id AND betaald IS NULL",
                                        New With {.id = id, .wie = Wie}, tx)
                tx.Commit()
                ' The count tells the caller how many invoices were booked; 0 for a withdrawn
                ' file, an unknown id or a file with nothing left to pay.
                Return facturen.Count
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Trekt een betaalbestand vóór de uitvoering in: facturen terug naar
    ''' hun vorige status.
    ''' </summary>
    Public Async Function IntrekkenAsync(id As Integer) As Task _
            Implements IBetaalbestanden.IntrekkenAsync
        ' The status restore must run before ingetrokken is set, because its join only matches
        ' files not yet withdrawn; reversing the order would leave every invoice at
        ' StatusBijDeBank.
        Using conn = Await _db.OpenAsync()
            Using tx = conn.BeginTransaction()
                ' Terug naar de status waarin de factuur stond toen zij in dit bestand
                ' werd opgenomen (de "vorige_status"); enkel wie nog steeds bij de bank
                ' staat en niet reeds betaald is wordt teruggedraaid, zodat een
                ' intussen gewijzigde factuur ongemoeid blijft.
                Await conn.ExecuteAsync($"
UPDATE p SET status = l.vorige_status, ts_modif = GETDATE(), user_modif = @wie
FROM TALTENIX.purchase AS p INNER JOIN TALTENIX.erp_betaalbestand_lijn AS l ON l.aankoop_id = p.id
INNER JOIN TALTENIX.erp_betaalbestand AS b ON b.id = l.bestand_id
WHERE l.bestand_id = @id AND b.betaald IS NULL AND b.ingetrokken IS NULL AND ISNULL(p.status, 0) = {StatusBijDeBank} AND ISNULL(p.fl_paid, 0) = 0",
                                        New With {.id = id, .wie = Wie}, tx)

                ' A file that is already paid is never marked withdrawn; an already withdrawn file
                ' only gets a new timestamp, since the restore above no longer matches it.
                Await conn.ExecuteAsync("UPDATE TALTENIX.erp_betaalbestand SET ingetrokken = GETDATE() WHERE id = @id AND betaald IS NULL",
                                        New With {.id = id}, tx)
                tx.Commit()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' De bankrekeningen waarmee betaald kan worden: de rekeningnummers die als
    ''' bankrelation bij de bedrijven van de groep staan geregistreerd (zonder facturatiebedrijven: bij het bedrijf zelf, [system]). Bij ieder
    ''' rekeningnummer wordt de gekende BIC uit de instellingen meegenomen.
    ''' </summary>
    Public Async Function RekeningenAsync() As Task(Of List(Of Bankrekening)) _
            Implements IBetaalbestanden.RekeningenAsync
        Using conn = Await _db.OpenAsync()
            ' The [system] row with id 0 is used only when there are no invoice companies at all;
            ' ORDER BY 1 sorts by company id.
            Dim bedrijven = Await conn.QueryAsync(Of (Id As Integer, Naam As String, Iban1 As String, Iban2 As String)) _
                    ("SELECT id, LTRIM(RTRIM(ISNULL(name, N''))), ISNULL(bankrelation1, N''), ISNULL(bankrelation2, N'') FROM TALTENIX.invoice_companies " &
                     "UNION ALL SELECT 0, LTRIM(RTRIM(ISNULL(name, N''))), ISNULL(bankrelation1, N''), ISNULL(bankrelation2, N'') FROM TALTENIX.[system] " &
                     "WHERE NOT EXISTS (SELECT 1 FROM TALTENIX.invoice_companies) ORDER BY 1")

            Dim rekeningen As New List(Of Bankrekening)
            For Each bedrijf In bedrijven
                ' Each company can contribute up to two accounts, one from each bankrelation
                ' column.
                For Each iban In {bedrijf.Iban1, bedrijf.Iban2}
                    Dim korte = Betaalbestand.NormaalIban(iban)
                    ' Invalid numbers are skipped, and an IBAN that occurs twice is kept once
                    ' under the lowest company id, because rows arrive sorted by id.
                    If Not Betaalbestand.IbanGeldig(korte) OrElse rekeningen.Any(Function(x) x.Iban = korte) Then Continue For

                    ' A company with an empty name is shown as, for example, Bedrijf 3.
                    rekeningen.Add(New Bankrekening With {.Bedrijf = bedrijf.Id,
                                                          .BedrijfNaam = If(bedrijf.Naam = "", $"Bedrijf {bedrijf.Id}", bedrijf.Naam),
                                                          .Iban = korte})
                Next
            Next

            ' De gekende BIC bij ieder rekeningnummer uit de instellingen.
            Dim bics = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ' Keys are trimmed and compared case-insensitively; when two keys match, the later row
            ' wins.
            For Each rij In Await conn.QueryAsync(Of (Sleutel As String, Bic As String)) _
                    ("SELECT setting_key, ISNULL(setting_value, N'') FROM TALTENIX.settings WHERE setting_key LIKE N'PrivoNix\Bic\%'")
                bics(rij.Sleutel.Trim()) = Betaalbestand.NormaalIban(rij.Bic)
            Next
            For Each rekening In rekeningen
                Dim bic As String = Nothing
                ' The BIC is set only when the setting is present, non-empty and valid; otherwise
                ' Bic stays unset.
                If bics.TryGetValue(Betaalbestand.BicSleutel(rekening.Iban), bic) AndAlso
                   bic <> "" AndAlso Betaalbestand.BicGeldig(bic) Then
                    rekening.Bic = bic
                End If
            Next

            Return rekeningen
        End Using
    End Function

    ''' <summary>
    ''' De facturen die in aanmerking komen voor betaling: goedgekeurd om te
    ''' betalen, maar nog niet betaald. Facturen die al in een lopend
    ''' betaalbestand staan komen enkel mee als <paramref name="ookInBestand"/>
    ''' waar is.
    ''' </summary>
    Public Async Function TeBetalenAsync(Optional ookInBestand As Boolean = False) As Task(Of List(Of TeBetalen)) _
            Implements IBetaalbestanden.TeBetalenAsync
        ' Without the tables the subquery is replaced by the literal NULL, so the query still runs
        ' before the first file exists.
        Using conn = Await _db.OpenAsync()
            Dim metBestand = Await BestaatAsync(conn)

            ' Picks the newest open, not withdrawn file holding the invoice and renders it as, for
            ' example, nr. 57 van followed by its dd/MM/yyyy date.
            Dim bijBetaalbestand = If(metBestand,
                "
       (SELECT TOP (1) CONCAT(N'nr. ', b.id, N' van ', FORMAT(b.gemaakt, 'dd/MM/yyyy')) FROM TALTENIX.erp_betaalbestand_lijn AS l
        INNER JOIN TALTENIX.erp_betaalbestand AS b ON b.id = l.bestand_id
        WHERE l.aankoop_id = p.id AND b.betaald IS NULL AND b.ingetrokken IS NULL ORDER BY b.id DESC)",
                "NULL")

            ' Candidates are approved, unpaid and not at StatusBetaald; the amount is taken as an
            ' absolute value, and invoices without a real due date are sorted by invoice date.
            Dim enkelOpenstaand =
            (Await conn.QueryAsync(Of TeBetalen)(
                $"
SELECT p.id AS Id, ISNULL(p.type, 1) AS Soort, ISNULL(p.acc_journal, N'') AS Journaal, LTRIM(RTRIM(ISNULL(p.invoice_id, N''))) AS Factuurnummer,
       CAST(p.invoice_date AS date) AS Datum, CASE WHEN p.date_expiration > '19000101' THEN CAST(p.date_expiration AS date) END AS Vervaldatum,
       ISNULL(p.supplier_id, 0) AS LeverancierId, LTRIM(RTRIM(ISNULL(COALESCE(r.name, p.supplier_name), N''))) AS Leverancier,
       ISNULL(r.iban1, N'') AS Iban, ISNULL(r.bic1, N'') AS Bic, ABS(ISNULL(p.total_price_incl, 0)) AS Bedrag, ISNULL(p.ogm, N'') AS Ogm,
       ISNULL({bijBetaalbestand}, N'') AS InBestand,
       N'' AS Probleem, ISNULL(p.status, 0) AS Status
FROM TALTENIX.purchase AS p
LEFT JOIN TALTENIX.relation AS r ON r.id = p.supplier_id
WHERE ISNULL(p.fl_approve_payment, 0) <> 0 AND ISNULL(p.fl_paid, 0) = 0 AND ISNULL(p.status, 0) <> {StatusBetaald}
ORDER BY CASE WHEN p.date_expiration > '19000101' THEN p.date_expiration ELSE p.invoice_date END, p.id")).ToList

            For Each factuur In enkelOpenstaand
                ' An invoice at the bank status without an open file line still counts as taken,
                ' so it is hidden by default and skipped by MaakAsync.
                If factuur.InBestand = "" AndAlso factuur.Status = StatusBijDeBank Then
                    factuur.InBestand = "(status in TALTENIX: doorgegeven aan de bank)"
                End If
                ' Only the first problem found is recorded: a missing or invalid IBAN is checked
                ' before a zero amount.
                If factuur.Probleem = "" AndAlso Not Betaalbestand.IbanGeldig(factuur.Iban) Then
                    factuur.Probleem = If(factuur.Iban.Trim() = "", "Geen IBAN", "IBAN ongeldig")
                End If
                If factuur.Probleem = "" AndAlso factuur.Bedrag <= 0 Then
                    factuur.Probleem = "Geen bedrag"
                End If
            Next

            ' By default only invoices that are in no open file and not at the bank are returned.
            Return If(ookInBestand,
                      enkelOpenstaand,
                      enkelOpenstaand.Where(Function(t) t.InBestand = "").ToList)
        End Using
    End Function

    ''' <summary>
    ''' Every statement checks first, so the script can run on each MaakAsync; vorige_status is
    ''' added with ALTER so older line tables also get the column. The line primary key keeps an
    ''' invoice from appearing twice in one file, and the aankoop_id index serves the busy check and
    ''' the open-file lookup.
    ''' </summary>
    Private Const MaakTabellen As String = "
IF OBJECT_ID(N'TALTENIX.erp_betaalbestand', N'U') IS NULL
CREATE TABLE TALTENIX.erp_betaalbestand (
    id int IDENTITY(1, 1) NOT NULL CONSTRAINT PK_erp_betaalbestand PRIMARY KEY,
    gemaakt datetime NOT NULL, door nvarchar(15) NULL, bedrijf int NOT NULL, rekening nvarchar(34) NOT NULL,
    uitvoeringsdatum date NOT NULL, versie nvarchar(20) NOT NULL, aantal int NOT NULL, totaal decimal(18, 2) NOT NULL,
    bestandsnaam nvarchar(100) NOT NULL, inhoud varbinary(max) NOT NULL,
    betaald datetime NULL, betaald_door nvarchar(15) NULL, ingetrokken datetime NULL);
IF OBJECT_ID(N'TALTENIX.erp_betaalbestand_lijn', N'U') IS NULL
CREATE TABLE TALTENIX.erp_betaalbestand_lijn (
    bestand_id int NOT NULL, aankoop_id int NOT NULL, bedrag decimal(18, 2) NOT NULL, end_to_end nvarchar(35) NOT NULL,
    CONSTRAINT PK_erp_betaalbestand_lijn PRIMARY KEY (bestand_id, aankoop_id));
IF NOT EXISTS (SELECT 1 FROM sys.indexes WHERE name = N'IX_erp_betaalbestand_lijn_aankoop')
    CREATE INDEX IX_erp_betaalbestand_lijn_aankoop ON TALTENIX.erp_betaalbestand_lijn (aankoop_id);
IF COL_LENGTH(N'TALTENIX.erp_betaalbestand_lijn', N'vorige_status') IS NULL
    ALTER TABLE TALTENIX.erp_betaalbestand_lijn ADD vorige_status int NULL;"

End Class
End Namespace
