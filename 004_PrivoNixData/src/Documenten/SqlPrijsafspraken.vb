' Stores and reads price agreements as sales_estimate documents, and links customers in the
' relation table to them through fl_has_pricing and pricing_salesestimate_id. HaalAsync loads the
' header, article lines and customers in one batch, then VergelijkAsync fills in each line's price
' without the agreement. Saving runs BewaarAsync's retry loop around BewaarInTransactieAsync. That
' method saves or checks the header, then saves the lines, totals and the main customer's link in
' one transaction. The SQL fragments OptieAanSql and GekoppeldSql are spliced into several
' queries, and GekoppeldSql expects the relation table under alias r.
Option Explicit On
Option Strict On
Option Infer On

Imports System.Linq
Imports System.Threading.Tasks
Imports Microsoft.Data.SqlClient
Imports Dapper
Imports PrivoNix
Imports PrivoNix.Documenten

Namespace Documenten
    Public Class SqlPrijsafspraken : Implements IPrijsafspraken
        ''' <summary>
        ''' Database wrapper from the constructor; every public method opens its own connection from
        ''' it, and _db.Gebruiker is the name this class writes into user_modif.
        ''' </summary>
        Private ReadOnly _db As TaltenixDatabase
        ''' <summary>
        ''' Only handed on to the SqlVerkoopoffertes instance that BewaarAsync creates; the
        ''' statements in this class write _db.Gebruiker instead.
        ''' </summary>
        Property GebruikerNaam As String = ""

        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub

        ' Is de optie "prijsafspraken bepalen verkoopprijs van offerte" aangevinkt?
        Friend Const OptieAanSql As String = "ISNULL((SELECT TOP (1) LTRIM(RTRIM(setting_value)) FROM TALTENIX.settings WHERE setting_key = N'UsePricingForSalesPrice'), N'0') = N'1'"
        ' Is de klant aan een *bestaande* (niet-weggegooide) prijsafspraak gekoppeld?
        Private Const GekoppeldSql As String = "ISNULL(r.fl_has_pricing, 0) <> 0 AND EXISTS (SELECT 1 FROM TALTENIX.sales_estimate AS se WHERE se.id = r.pricing_salesestimate_id)"

        ' Wat krijgt deze klant aan verkoopprijzen, volgens prijstype/kortingsgroep.
        Private Shared Function KlantPrijzen(prijstype As Integer, groep As Integer) As String
            ' Zero or negative for both means no sales prices; e.g. prijstype 0 and groep 0
            ' returns the fixed text, while prijstype 0 and groep 3 falls through to the
            ' Prijsbepaling description.
            If prijstype <= 0 AndAlso groep <= 0 Then Return "adviesprijs (geen verkoopprijzen)"
            ' Describes the customer's own price type and discount group through
            ' Prijsbepaling.Omschrijving, lower-cased with the invariant culture.
            Return New Prijsbepaling With {.Wijze = PrijsWijze.VanKlant, .Prijstype = prijstype, .Kortingsgroep = groep}.Omschrijving.ToLowerInvariant
        End Function

        ''' <summary>
        ''' Null becomes "", surrounding whitespace is trimmed and the rest is cut to at most n
        ''' characters; e.g. "  abcdef " with n 3 gives "abc". Used to fit ref_cust into 50 and unit
        ''' into 10 characters.
        ''' </summary>
        Private Shared Function Kort(s As String, n As Integer) As String
            s = (If(s, "")).Trim
            Return If(s.Length <= n, s, s.Substring(0, n))
        End Function

        ''' <summary>
        ''' Shape of a relation row as read by HaalAsync and NieuwAsync. Afspraak is only filled by
        ''' HaalAsync's query, where it holds the trimmed linked agreement number, or "" when
        ''' fl_has_pricing is off.
        ''' </summary>
        Private Class KlantRij
            Property RelatieId As Integer
            Property Naam As String = ""
            Property Klantnummer As String = ""
            Property Gemeente As String = ""
            Property Prijstype As Integer
            Property Groep As Integer
            Property Afspraak As String = ""
        End Class

        ''' <summary>
        ''' Row of PrijzenBijwerkenAsync's flat query, which can span several agreements, so each
        ''' line also carries its document number and customer name.
        ''' </summary>
        Private Class BijwerkRij : Inherits PrijsafspraakLijn
            Property Nummer As String = ""
            Property Klant As String = ""
        End Class

        ' Alle prijsafspraken (gekoppeld of los), met zoekveld; "Niet aangevinkt" bij prijsafspraken
        ' die als geheel uitgezet staan (sales_estimate.fl_pricing = 0) – die tellen niet mee in de
        ' verkoopprijsbepaling.
        Public Async Function LijstAsync(tekst As String) As Task(Of List(Of PrijsafspraakKort)) Implements IPrijsafspraken.LijstAsync

            ' The CTE unites agreements with fl_pricing set and agreements some customer is
            ' validly linked to, so a switched-off agreement stays listed while a customer points
            ' at it; UNION drops duplicates. Empty search text matches every row; otherwise the
            ' number and customer reference match as a prefix, and names and ref_cust match
            ' anywhere. OokVoor joins the other linked customers' names and leaves out the main
            ' customer.
            Dim sql As String = $"
WITH afspraak AS (
    SELECT s.id FROM TALTENIX.sales_estimate AS s WHERE ISNULL(s.fl_pricing, 0) <> 0
    UNION
    SELECT r.pricing_salesestimate_id FROM TALTENIX.relation AS r WHERE {GekoppeldSql})
SELECT s.id AS Nummer, ISNULL(s.relation_id, 0) AS RelatieId, COALESCE(hr.name, s.name, N'') AS Klant,
       COALESCE(NULLIF(hr.ref, N''), s.relation_ref, N'') AS Klantnummer, ISNULL(s.ref_cust, N'') AS Referentie,
       (SELECT COUNT(*) FROM TALTENIX.sales_estimate_line AS l WHERE l.invoice_id = s.id AND l.art_type = 1 AND ISNULL(l.art_id, 0) <> 0) AS Artikels,
       ISNULL((SELECT STRING_AGG(ISNULL(r.name, N''), N', ') WITHIN GROUP (ORDER BY r.name) FROM TALTENIX.relation AS r
               WHERE ISNULL(r.fl_has_pricing, 0) <> 0 AND r.pricing_salesestimate_id = s.id AND r.id <> ISNULL(s.relation_id, 0)), N'') AS OokVoor,
       s.ts_modif AS GewijzigdOp, ISNULL(s.user_modif, N'') AS GewijzigdDoor,
       CAST(CASE WHEN ISNULL(s.fl_pricing, 0) = 0 THEN 1 ELSE 0 END AS bit) AS IsNietAangevinkt
FROM afspraak AS a
INNER JOIN TALTENIX.sales_estimate AS s ON s.id = a.id
LEFT JOIN TALTENIX.relation AS hr ON hr.id = s.relation_id
WHERE @tekst = N'' OR s.id LIKE @tekst + N'%' OR COALESCE(hr.name, s.name) LIKE N'%' + @tekst + N'%' OR s.ref_cust LIKE N'%' + @tekst + N'%'
   OR hr.ref LIKE @tekst + N'%'
   OR EXISTS (SELECT 1 FROM TALTENIX.relation AS r WHERE r.pricing_salesestimate_id = s.id AND ISNULL(r.fl_has_pricing, 0) <> 0 AND r.name LIKE N'%' + @tekst + N'%')
ORDER BY COALESCE(hr.name, s.name), s.id"

            Using conn = Await _db.OpenAsync
                ' A null search text is treated as empty and the text is trimmed, so "  " lists
                ' everything.
                Return (Await conn.QueryAsync(Of PrijsafspraakKort)(sql, New With {.tekst = (If(tekst, "")).Trim})).ToList
            End Using
        End Function

        ' Welke prijsafspraak de gegeven klant krijgt, of "".
        Public Async Function NummerVoorKlantAsync(relatieId As Integer) As Task(Of String) Implements IPrijsafspraken.NummerVoorKlantAsync

            Using conn = Await _db.OpenAsync
                ' Passes no transaction; the shared overload takes one so that
                ' BewaarInTransactieAsync can run the same check inside its own transaction.
                Return Await NummerVoorKlantAsync(conn, Nothing, relatieId)
            End Using
        End Function

        Private Shared Async Function NummerVoorKlantAsync(conn As SqlConnection, tx As SqlTransaction, relatieId As Integer) As Task(Of String)

            ' Only a link that passes GekoppeldSql counts. A customer whose flag is set but whose
            ' agreement was deleted gets "", as does an unknown relatieId.
            Dim nr = Await conn.ExecuteScalarAsync(Of String)(
                $"SELECT TOP (1) LTRIM(RTRIM(r.pricing_salesestimate_id)) FROM TALTENIX.relation AS r WHERE r.id = @relatieId AND {GekoppeldSql}", New With {.relatieId = relatieId}, tx)
            Return (If(nr, "")).Trim
        End Function

        ' Prijsafspraak ophalen, met de klanten en lijnen (en per lijn de prijs zonder de afspraak).
        Public Async Function HaalAsync(nummer As String) As Task(Of Prijsafspraak) Implements IPrijsafspraken.HaalAsync

            ' A null number becomes "", which matches no sales_estimate, so the result is then
            ' Nothing.
            Dim nr = (If(nummer, "")).Trim
            Dim a As Prijsafspraak = Nothing
            Dim klanten As List(Of KlantRij)

            Using conn = Await _db.OpenAsync
                ' Three result sets in one round trip, which must be read in this order: the
                ' header, its article lines in seq_nr order, and every customer either linked to
                ' this number or being the header's own customer. AndereLijnen counts the lines
                ' the second set leaves out.
                Using rij = Await conn.QueryMultipleAsync(
                    "
SELECT s.id AS Nummer, ISNULL(s.relation_id, 0) AS RelatieId, COALESCE(r.name, s.name, N'') AS Klant, COALESCE(NULLIF(r.ref, N''), s.relation_ref, N'') AS Klantnummer,
       ISNULL(s.ref_cust, N'') AS Referentie, CAST(s.[date] AS date) AS Datum, s.ts_modif AS GewijzigdOp, ISNULL(s.user_modif, N'') AS GewijzigdDoor,
       ISNULL(s.user_crea, N'') AS AangemaaktDoor, CAST(CASE WHEN ISNULL(s.fl_pricing, 0) = 0 THEN 1 ELSE 0 END AS bit) AS IsNietAangevinkt,
       (SELECT COUNT(*) FROM TALTENIX.sales_estimate_line AS l WHERE l.invoice_id = s.id AND NOT (l.art_type = 1 AND ISNULL(l.art_id, 0) <> 0)) AS AndereLijnen
FROM TALTENIX.sales_estimate AS s LEFT JOIN TALTENIX.relation AS r ON r.id = s.relation_id WHERE s.id = @nr;
SELECT l.seq_nr AS Volgnr, l.art_id AS ArtikelId, COALESCE(NULLIF(l.call_id, N''), m.call_id, N'') AS Artikelcode,
       ISNULL(CAST(l.descr AS nvarchar(max)), N'') AS Omschrijving, ISNULL(l.unit, N'') AS Eenheid,
       ISNULL(l.price_type, 0) AS Prijstype, ISNULL(l.reduction_group, 0) AS Kortingsgroep, ISNULL(l.reduction, 0) AS Korting,
       ISNULL(l.st_sales_price, 0) AS Standaardprijs, ISNULL(l.unit_price, 0) AS Prijs, ISNULL(l.catalog_price, 0) AS Catalogusprijs,
       ISNULL(l.costprice, 0) AS Kostprijs, ISNULL(l.vat_code, 0) AS BtwCode,
       CAST(CASE WHEN ISNULL(l.transfer_type, 0) <> 0 THEN 1 ELSE 0 END AS bit) AS IsOmgezet
FROM TALTENIX.sales_estimate_line AS l LEFT JOIN TALTENIX.material AS m ON m.id = l.art_id
WHERE l.invoice_id = @nr AND l.art_type = 1 AND ISNULL(l.art_id, 0) <> 0 ORDER BY l.seq_nr;
SELECT r.id AS RelatieId, ISNULL(r.name, N'') AS Naam, ISNULL(r.ref, N'') AS Klantnummer, ISNULL(r.city, N'') AS Gemeente,
       ISNULL(r.price_type, 0) AS Prijstype, ISNULL(r.reduction_group, 0) AS Groep,
       CASE WHEN ISNULL(r.fl_has_pricing, 0) <> 0 THEN LTRIM(RTRIM(ISNULL(r.pricing_salesestimate_id, N''))) ELSE N'' END AS Afspraak
FROM TALTENIX.relation AS r
WHERE (ISNULL(r.fl_has_pricing, 0) <> 0 AND r.pricing_salesestimate_id = @nr) OR r.id = (SELECT relation_id FROM TALTENIX.sales_estimate WHERE id = @nr)
ORDER BY r.name;", New With {.nr = nr})

                    a = (Await rij.ReadAsync(Of Prijsafspraak)()).FirstOrDefault
                    ' An unknown number returns before the other two sets are read; disposing the
                    ' reader discards them.
                    If a Is Nothing Then Return Nothing
                    a.Lijnen = (Await rij.ReadAsync(Of PrijsafspraakLijn)()).ToList
                    klanten = (Await rij.ReadAsync(Of KlantRij)()).ToList
                End Using

                ' Trimmed because the customers' Afspraak values are trimmed in SQL and the filter
                ' below compares them exactly.
                a.Nummer = a.Nummer.Trim
                ' The third set also returns the header's customer when he is not linked or is
                ' linked elsewhere, and filtering on Afspraak keeps only customers actually linked
                ' here; e.g. a main customer linked to another agreement drops out. The main
                ' customer sorts first, the rest by name.
                a.Klanten = klanten.Where(Function(k) k.Afspraak = a.Nummer).
                                    Select(Function(k) New PrijsafspraakKlant With {.RelatieId = k.RelatieId, .Naam = k.Naam,
                                           .Klantnummer = k.Klantnummer, .Gemeente = k.Gemeente, .IsHoofdklant = (k.RelatieId = a.RelatieId),
                                           .KrijgtVerkoopprijzen = (k.Prijstype > 0 OrElse k.Groep > 0), .Prijzen = KlantPrijzen(k.Prijstype, k.Groep)}).
                                    OrderByDescending(Function(k) k.IsHoofdklant).ThenBy(Function(k) k.Naam).ToList
                ' Needs RelatieId and Lijnen both set, so it runs last, still on the same
                ' connection.
                Await VergelijkAsync(conn, a)
            End Using

            Return a
        End Function

        ' Voor elke lijn de prijs zonder deze afspraak zetten (vergelijken).
        Private Shared Async Function VergelijkAsync(conn As SqlConnection, a As Prijsafspraak) As Task

            ' Price determination of the main customer without any agreement; this one object is
            ' then applied to every line.
            a.Prijsbepaling = Await Data.Documenten.SqlArtikelen.ZonderAfspraakAsync(conn, Nothing, a.RelatieId, "")
            ' One batched lookup for the distinct article ids; an article missing from the result
            ' leaves its line's ZonderAfspraak untouched.
            Dim prijzen = Await Data.Documenten.SqlArtikelen.PrijzenAsync(conn, Nothing, a.Lijnen.Select(Function(x) x.ArtikelId).Distinct.ToList, "")
            For Each lijn In a.Lijnen
                Dim e As ArtikelPrijzen = Nothing
                If prijzen.TryGetValue(lijn.ArtikelId, e) Then lijn.ZonderAfspraak = Prijsregels.Bereken(a.Prijsbepaling, e).Prijs
            Next
        End Function

        ' Een nieuwe prijsafspraak voor deze klant: lege lijst, maar wel met zijn klant, zodat de verkoopprijzen ervan gekozen staan.
        Public Async Function NieuwAsync(relatieId As Integer) As Task(Of Prijsafspraak) Implements IPrijsafspraken.NieuwAsync

            Dim a As Prijsafspraak = Nothing

            Using conn = Await _db.OpenAsync
                ' Afspraak is not selected here, so it keeps its default "".
                Dim klant = Await conn.QueryFirstOrDefaultAsync(Of KlantRij)(
                    "
SELECT r.id AS RelatieId, ISNULL(r.name, N'') AS Naam, ISNULL(r.ref, N'') AS Klantnummer, ISNULL(r.city, N'') AS Gemeente,
       ISNULL(r.price_type, 0) AS Prijstype, ISNULL(r.reduction_group, 0) AS Groep
FROM TALTENIX.relation AS r WHERE r.id = @relatieId", New With {.relatieId = relatieId})
                ' An unknown customer gives Nothing rather than an empty agreement.
                If klant Is Nothing Then Return Nothing

                ' Nummer is left unset; in VB a Nothing string also equals "", so BewaarAsync
                ' treats this as a new agreement to be numbered.
                a = New Prijsafspraak With {.RelatieId = klant.RelatieId, .Klant = klant.Naam, .Klantnummer = klant.Klantnummer}
                a.Klanten.Add(New PrijsafspraakKlant With {.RelatieId = klant.RelatieId, .Naam = klant.Naam, .Klantnummer = klant.Klantnummer,
                              .Gemeente = klant.Gemeente, .IsHoofdklant = True, .KrijgtVerkoopprijzen = (klant.Prijstype > 0 OrElse klant.Groep > 0),
                              .Prijzen = KlantPrijzen(klant.Prijstype, klant.Groep)})
                ' Gives a new agreement the same no-agreement price determination that
                ' VergelijkAsync sets for a loaded one.
                a.Prijsbepaling = Await Data.Documenten.SqlArtikelen.ZonderAfspraakAsync(conn, Nothing, relatieId, "")
            End Using

            Return a
        End Function

        Public Async Function BewaarAsync(afspraak As Prijsafspraak) As Task(Of DocumentResultaat) Implements IPrijsafspraken.BewaarAsync

            ' RelatieId 0 is refused before anything touches the database.
            If afspraak Is Nothing OrElse afspraak.RelatieId = 0 Then Return New DocumentResultaat With {.Fout = "Kies eerst een klant."}
            Dim dubbel = afspraak.Lijnen.Where(Function(x) x.Volgnr = 0).GroupBy(Function(x) x.ArtikelId).
                         FirstOrDefault(Function(g) g.Count > 1 OrElse afspraak.Lijnen.Any(Function(y) y.Volgnr <> 0 AndAlso y.ArtikelId = g.Key))
            If dubbel IsNot Nothing Then Return New DocumentResultaat With {.Nummer = afspraak.Nummer, .Fout = $"Artikel {dubbel.First.Artikelcode} staat er twee keer in."}

            ' For a new agreement this object supplies the header and its numbered save; it is
            ' created once and reused by every attempt.
            Dim offertes = New SqlVerkoopoffertes(_db) With {.GebruikerNaam = GebruikerNaam}
            Dim kop As Verkoopofferte = Nothing
            If afspraak.Nummer = "" Then
                ' The header is prepared once, outside any transaction; Nothing from it is
                ' reported as a customer that no longer exists.
                kop = Await offertes.NieuwAsync(afspraak.RelatieId)
                If kop Is Nothing Then Return New DocumentResultaat With {.Fout = "Deze klant bestaat niet meer."}
                kop.ReferentieKlant = If(afspraak.Referentie, "")
                ' The header is saved without lines; BewaarLijnenAsync writes the article lines
                ' afterwards under the new number.
                kop.Lijnen = New List(Of DocumentLijn)
            End If

            ' Each attempt opens a fresh connection and transaction, and only a key conflict is
            ' retried. At the fifth attempt the filter no longer matches, so a fifth key conflict
            ' reaches the caller. New lines get their number back to 0 when an attempt fails.
            Dim nieuweLijnen = afspraak.Lijnen.Where(Function(x) x.Volgnr = 0).ToList
            Dim poging = 1
            Do
                Using conn = Await _db.OpenAsync
                    Using tx = conn.BeginTransaction
                        Try
                            Dim resultaat = Await BewaarInTransactieAsync(conn, tx, afspraak, offertes, kop)
                            ' A business error, such as an existing agreement or a concurrent
                            ' change, comes back in Fout and rolls back everything the attempt
                            ' wrote.
                            If resultaat.Fout <> "" Then tx.Rollback() Else tx.Commit()
                            Return resultaat
                        Catch ex As Exception When Nummering.IsSleutelconflict(ex) AndAlso poging < 5
                            tx.Rollback()
                            For Each lijn In nieuweLijnen
                                lijn.Volgnr = 0
                            Next
                        Catch
                            For Each lijn In nieuweLijnen
                                lijn.Volgnr = 0
                            Next
                            ' Any other exception is rethrown, including the
                            ' InvalidOperationException for a vanished article; the transaction is
                            ' not committed and is rolled back when disposed.
                            Throw
                        End Try
                    End Using
                End Using
                poging += 1
            Loop While poging <= 5
            Return New DocumentResultaat With {.Nummer = afspraak.Nummer, .Fout = "Geen vrij nummer gevonden; probeer opnieuw."}
        End Function

        ' Binnen een transactie: sales_estimate bewaren + lijnen opslaan + totaal + relatie-koppeling.
        Private Async Function BewaarInTransactieAsync(conn As SqlConnection, tx As SqlTransaction, a As Prijsafspraak, offertes As SqlVerkoopoffertes, kop As Verkoopofferte) As Task(Of DocumentResultaat)

            ' For a new agreement, first checks inside the transaction that the customer has no
            ' valid link yet. It then saves the prepared header and sets fl_pricing = 1. An
            ' existing agreement updates ref_cust under an optimistic concurrency check. Both
            ' paths then save the lines, recompute totals and link the header's customer, unless
            ' he is validly linked to another agreement. That statement aliases relation as r
            ' because GekoppeldSql needs it.
            Dim gebruiker = _db.Gebruiker
            Dim nr = (If(a.Nummer, "")).Trim
            If nr = "" Then
                Dim ander = Await NummerVoorKlantAsync(conn, tx, a.RelatieId)
                ' Nothing has been written yet, and BewaarAsync rolls back on a non-empty Fout.
                If ander <> "" Then Return New DocumentResultaat With {.Fout = $"Deze klant heeft al prijsafspraak {ander}. Open die om ze aan te passen."}
                ' Als hoofddocument opslaan: nieuw nummer uit de verkoopofferte-reeks; de klant mee.
                Dim resultaat = Await offertes.BewaarInTransactieAsync(conn, tx, kop)
                If resultaat.Fout <> "" Then Return resultaat
                nr = resultaat.Nummer
                ' Marks the new document as an active agreement, which also puts it in the first
                ' branch of LijstAsync's CTE.
                Await conn.ExecuteAsync("UPDATE TALTENIX.sales_estimate SET fl_pricing = 1 WHERE id = @nummer", New With {.nummer = nr}, tx)
            Else
                ' Optimistische concurrentie op het hoofdrecord.
                Dim bewaard = Await conn.ExecuteAsync(
                    "
UPDATE TALTENIX.sales_estimate SET ref_cust = @ref, ts_modif = GETDATE(), user_modif = @gebruiker
WHERE id = @nummer AND (ts_modif = @vorige OR (ts_modif IS NULL AND @vorige IS NULL))",
                    New With {.nummer = nr, .ref = Kort(a.Referentie, 50), .gebruiker = gebruiker, .vorige = a.GewijzigdOp}, tx)
                ' The UPDATE touches the row only when ts_modif still equals the GewijzigdOp
                ' loaded with the agreement, or both are null. Any other count means the row
                ' changed in between or is gone.
                If bewaard <> 1 Then
                    ' A missing row yields the default tuple with door Nothing. An existing row
                    ' always gives a non-null door through ISNULL, and that is how the two
                    ' messages are told apart.
                    Dim nieuw = Await conn.QueryFirstOrDefaultAsync(Of (door As String, op As Date?))(
                        "SELECT ISNULL(user_modif, N''), ts_modif FROM TALTENIX.sales_estimate WHERE id = @nummer", New With {.nummer = nr}, tx)
                    Return New DocumentResultaat With {.Nummer = nr, .Fout = If(nieuw.door Is Nothing, "Deze prijsafspraak bestaat niet meer.",
                         $"Deze prijsafspraak werd intussen gewijzigd door {nieuw.door} om {nieuw.op:dd/MM/yyyy HH:mm}. Open ze opnieuw.")}
                End If
            End If

            ' Runs after the header step so the number is known and the header's VAT fields can be
            ' read for the lines.
            Await BewaarLijnenAsync(conn, tx, nr, a, gebruiker)

            ' Totalen bijwerken.
            Await SqlVerkoopoffertes.TotaalAsync(conn, tx, nr)
            ' De klant van de prijsafspraak eraan koppelen, tenzij hij al aan een andere prijsafspraak gekoppeld is.
            Await conn.ExecuteAsync($"
UPDATE r SET fl_has_pricing = 1, pricing_salesestimate_id = @nummer FROM TALTENIX.relation AS r
WHERE r.id = (SELECT relation_id FROM TALTENIX.sales_estimate WHERE id = @nummer)
  AND NOT ({GekoppeldSql} AND LTRIM(RTRIM(r.pricing_salesestimate_id)) <> @nummer)",
               New With {.nummer = nr}, tx)
            ' Returns the number, freshly assigned for a new agreement; a.Nummer itself is not
            ' updated here.
            Return New DocumentResultaat With {.Nummer = nr}
        End Function

        ' Lijnen opslaan: schrappen, toevoegen en wijzigen.
        Private Shared Async Function BewaarLijnenAsync(conn As SqlConnection, tx As SqlTransaction, nummer As String, a As Prijsafspraak, gebruiker As String) As Task

            ' Welke volgnummers bestaan al in de database? Zo onderscheiden we toevoegen (INSERT)
            ' van bijwerken (UPDATE).
            Dim bestaande = New HashSet(Of Integer)(Await conn.QueryAsync(Of Integer)(
                "SELECT seq_nr FROM TALTENIX.sales_estimate_line WHERE invoice_id = @nummer AND art_type = 1 AND ISNULL(art_id, 0) <> 0",
                New With {.nummer = nummer}, tx))
            ' Saved line numbers the caller still lists. Anything in bestaande but not here is
            ' deleted below, its params rows first.
            Dim opTeVoeren = New HashSet(Of Integer)(a.Lijnen.Where(Function(x) x.Volgnr <> 0).Select(Function(x) x.Volgnr))

            ' Eerst schrappen wat niet meer in de lijst staat.
            For Each seq In (From s In bestaande Where Not opTeVoeren.Contains(s)).ToList
                Await conn.ExecuteAsync(
                    "DELETE FROM TALTENIX.sales_estimate_line_params WHERE invoice_id = @nummer AND seq_nr = @seq;
DELETE FROM TALTENIX.sales_estimate_line WHERE invoice_id = @nummer AND seq_nr = @seq",
                    New With {.nummer = nummer, .seq = seq}, tx)
            Next

            ' Header VAT defaults: a line without its own BtwCode takes vat_code from here, and
            ' every line takes the header's vat_type.
            Dim voorVat = Await conn.QuerySingleAsync(Of (vat As Integer, vatType As Integer))(
                "SELECT ISNULL(vat_code, 0), ISNULL(vat_type, 0) FROM TALTENIX.sales_estimate WHERE id = @nummer", New With {.nummer = nummer}, tx)
            For Each lijn In a.Lijnen
                ' st falls back to the price; e.g. Standaardprijs 0 with Prijs 12.5 stores 12.5 as
                ' st_sales_price.
                Dim aid = lijn.ArtikelId, descr = If(lijn.Omschrijving, ""), unit = Kort(lijn.Eenheid, 10),
                    naPrijs = lijn.Prijs, st = If(lijn.Standaardprijs <> 0, lijn.Standaardprijs, lijn.Prijs), pt = lijn.Prijstype,
                    rg = lijn.Kortingsgroep, red = lijn.Korting, vat = If(lijn.BtwCode <> 0, lijn.BtwCode, voorVat.vat), vt = voorVat.vatType
                Dim parameters As New DynamicParameters(New With {.nummer = nummer, .art_id = aid, .descr = descr, .unit = unit,
                                                         .prijs = naPrijs, .st = st, .pt = pt, .rg = rg, .red = red,
                                                         .vat_code = vat, .vat_type = vt, .gebruiker = gebruiker})
                ' Three cases. Volgnr 0 is inserted, and a number still in bestaande is updated. A
                ' nonzero number no longer in the database is neither inserted nor updated.
                If lijn.Volgnr = 0 Then
                    ' The number comes from Nummering.MaxPlusEenAsync within the transaction; a
                    ' clash with a concurrent save surfaces as the exception that BewaarAsync's
                    ' retry filter inspects.
                    Dim volgnr = Await Nummering.MaxPlusEenAsync(conn, tx, "TALTENIX.sales_estimate_line", "seq_nr", 1, "invoice_id = @nummer", New With {.nummer = nummer})
                    parameters.Add("seq", volgnr)
                    ' INSERT ... SELECT copies code, sales account, catalog price, discount, cost
                    ' price and further fields from the material row, so no row is inserted when
                    ' the article no longer exists.
                    Dim result = Await conn.ExecuteAsync(
                        "
INSERT INTO TALTENIX.sales_estimate_line (
    invoice_id, seq_nr, art_type, art_id, call_id, descr, quantity, unit, vat_code, vat_type, account,
    catalog_price, discount, discount2, unit_price, st_sales_price, backorder, quantity_delivered, comment, ref_supplier, costprice,
    project_stage, validation_type, reduction_group, price_type, reduction, invoice, invoice_materials, invoice_hours,
    recupel, recupel_excl, auvibel, bebat, transfer_type, transfer_id, ts_crea, user_crea, ts_modif, user_modif)
SELECT
    @nummer, @seq, 1, m.id, ISNULL(m.call_id, N''), @descr, 1, @unit, @vat_code, @vat_type, LEFT(ISNULL(m.account_sales, N''), 50),
    ISNULL(m.catalog_price, 0), ISNULL(m.discount, 0), 0, @prijs, @st, 0, 0, N'', N'', ISNULL(m.costprice, 0),
    ISNULL(m.project_stage, 0), 0, @rg, @pt, @red, 1, 0, 0,
    ISNULL(m.recupel, N''), ISNULL(m.recupel_excl, 0), ISNULL(m.auvibel, 0), ISNULL(m.bebat, 0), 0, N'', GETDATE(), @gebruiker, GETDATE(), @gebruiker
FROM TALTENIX.material AS m WHERE m.id = @art_id", parameters, tx)
                    ' Zero rows means the article is gone; throwing aborts the whole save instead
                    ' of dropping the line.
                    If result <> 1 Then Throw New InvalidOperationException($"Artikel {lijn.Artikelcode} bestaat niet meer.")
                    ' Written back so the caller's line now counts as saved; BewaarAsync resets it
                    ' to 0 if the attempt later fails.
                    lijn.Volgnr = volgnr
                ElseIf bestaande.Contains(lijn.Volgnr) Then
                    parameters.Add("seq", lijn.Volgnr)
                    ' The extra condition skips lines whose five price fields are unchanged, so
                    ' their ts_modif and user_modif stay as they were.
                    Await conn.ExecuteAsync(
                        "
UPDATE TALTENIX.sales_estimate_line SET unit_price = @prijs, st_sales_price = @st, price_type = @pt, reduction_group = @rg, reduction = @red,
       ts_modif = GETDATE(), user_modif = @gebruiker
WHERE invoice_id = @nummer AND seq_nr = @seq
  AND (ISNULL(unit_price, 0) <> @prijs OR ISNULL(st_sales_price, 0) <> @st OR ISNULL(price_type, 0) <> @pt OR ISNULL(reduction_group, 0) <> @rg OR ISNULL(reduction, 0) <> @red)",
                        parameters, tx)
                End If
            Next
        End Function

        ' Prijsafspraak verwijderen; heeft ze omgezette lijnen, dan wordt ze alleen uitgezet.
        Public Async Function VerwijderAsync(nummer As String) As Task(Of String) Implements IPrijsafspraken.VerwijderAsync

            Dim nr = (If(nummer, "")).Trim
            ' Returns "" on success and a message otherwise, starting with an empty number.
            If nr = "" Then Return "Geen prijsafspraak gekozen."

            Using conn = Await _db.OpenAsync
                Using tx = conn.BeginTransaction
                    ' Returning here leaves the transaction uncommitted, but nothing has changed
                    ' yet.
                    If Await conn.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.sales_estimate WHERE id = @nr", New With {.nr = nr}, tx) = 0 Then
                        Return "Deze prijsafspraak bestaat niet meer."
                    End If
                    ' Eerst de koppelingen met klanten weghalen, zodat niets meer naar de prijsafspraak wijst.
                    Await conn.ExecuteAsync("UPDATE TALTENIX.relation SET fl_has_pricing = 0, pricing_salesestimate_id = NULL WHERE pricing_salesestimate_id = @nr", New With {.nr = nr}, tx)
                    ' From here no customer points to the number, whatever its fl_has_pricing was.
                    ' Lines with a nonzero transfer_type keep the document, switched off and
                    ' unlinked; it then also drops out of LijstAsync, whose CTE needs fl_pricing
                    ' or a link.
                    If Await conn.ExecuteScalarAsync(Of Integer)(
                        "SELECT COUNT(*) FROM TALTENIX.sales_estimate_line WHERE invoice_id = @nr AND ISNULL(transfer_type, 0) <> 0", New With {.nr = nr}, tx) > 0 Then
                        ' Er zijn omgezette lijnen: het document blijft bestaan, maar wordt uitgezet
                        ' zodat het de verkoopprijzen niet langer beinvloedt.
                        Await conn.ExecuteAsync("UPDATE TALTENIX.sales_estimate SET fl_pricing = 0, ts_modif = GETDATE(), user_modif = @gebruiker WHERE id = @nr",
                                                New With {.nr = nr, .gebruiker = _db.Gebruiker}, tx)
                    Else
                        ' Anders het document volledig verwijderen.
                        Await conn.ExecuteAsync(
                            "
DELETE FROM TALTENIX.invoice_followup WHERE invoice_id = @nr AND document = 4;
DELETE FROM TALTENIX.invoice_payment WHERE invoice_id = @nr AND document = 4;
DELETE FROM TALTENIX.sales_estimate_line_params WHERE invoice_id = @nr;
DELETE FROM TALTENIX.sales_estimate_line WHERE invoice_id = @nr;
DELETE FROM TALTENIX.sales_estimate WHERE id = @nr;", New With {.nr = nr}, tx)
                    End If
                    ' The unlinking and the switch-off or delete are committed together.
                    tx.Commit()
                End Using
            End Using
            Return ""
        End Function

        ' De prijsafspraak (ook) voor deze klant laten gelden.
        Public Async Function KlantKoppelenAsync(nummer As String, relatieId As Integer) As Task(Of String) Implements IPrijsafspraken.KlantKoppelenAsync

            Dim nr = (If(nummer, "")).Trim
            If nr = "" Then Return "Bewaar de prijsafspraak eerst."

            Using conn = Await _db.OpenAsync
                ' No transaction here: the existence check and the link are separate statements.
                If Await conn.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.sales_estimate WHERE id = @nr", New With {.nr = nr}) = 0 Then Return "Deze prijsafspraak bestaat niet meer."
                ' Overwrites whatever agreement the customer was linked to before; one changed row
                ' means the customer exists.
                Dim resultaat = Await conn.ExecuteAsync("UPDATE TALTENIX.relation SET fl_has_pricing = 1, pricing_salesestimate_id = @nr WHERE id = @relatieId",
                                                       New With {.nr = nr, .relatieId = relatieId})
                Return If(resultaat = 1, "", "Deze klant bestaat niet meer.")
            End Using
        End Function

        ' De prijsafspraak niet langer voor deze klant laten gelden. De klant van de prijsafspraak
        ' zelf kan alleen weg door de prijsafspraak te verwijderen.
        Public Async Function KlantLosmakenAsync(nummer As String, relatieId As Integer) As Task(Of String) Implements IPrijsafspraken.KlantLosmakenAsync

            Dim nr = (If(nummer, "")).Trim
            Using conn = Await _db.OpenAsync
                Dim zelfde As Integer? = Await conn.ExecuteScalarAsync(Of Integer?)("SELECT relation_id FROM TALTENIX.sales_estimate WHERE id = @nr", New With {.nr = nr})
                ' An unknown agreement yields Nothing, read as 0, so then only relatieId 0 is
                ' refused. Any other id reaches the update, which changes nothing, and "" is
                ' returned.
                If zelfde.GetValueOrDefault = relatieId Then Return "Dit is de klant van de prijsafspraak zelf. Verwijder de afspraak als hij ze niet meer krijgt."

                ' The pricing_salesestimate_id condition leaves a link to a different agreement
                ' untouched.
                Await conn.ExecuteAsync("UPDATE TALTENIX.relation SET fl_has_pricing = 0, pricing_salesestimate_id = NULL WHERE id = @relatieId AND pricing_salesestimate_id = @nr",
                                       New With {.nr = nr, .relatieId = relatieId})
            End Using
            Return ""
        End Function

        ' De prijzen van de lijnen van één prijsafspraak (of van alle aangevinkte) opnieuw berekenen
        ' met de huidige artikelprijzen. Bij uitvoeren worden de lijnen die veranderen in één
        ' transactie bewaard.
        Public Async Function PrijzenBijwerkenAsync(nummer As String, uitvoeren As Boolean) As Task(Of List(Of PrijsafspraakWijziging)) Implements IPrijsafspraken.PrijzenBijwerkenAsync

            Dim nr = (If(nummer, "")).Trim
            Using conn = Await _db.OpenAsync

                ' SQL's AND binds before OR. With an empty number, every agreement with fl_pricing
                ' set is taken; with a number, only that agreement, switched on or not. Rows come
                ' sorted by customer, document and seq_nr.
                Dim rijen = (Await conn.QueryAsync(Of BijwerkRij)(
                    "
SELECT s.id AS Nummer, COALESCE(r.name, s.name, N'') AS Klant, l.seq_nr AS Volgnr, l.art_id AS ArtikelId, ISNULL(l.call_id, N'') AS Artikelcode,
       ISNULL(CAST(l.descr AS nvarchar(max)), N'') AS Omschrijving, ISNULL(l.price_type, 0) AS Prijstype, ISNULL(l.reduction_group, 0) AS Kortingsgroep,
       ISNULL(l.reduction, 0) AS Korting, ISNULL(l.st_sales_price, 0) AS Standaardprijs, ISNULL(l.unit_price, 0) AS Prijs
FROM TALTENIX.sales_estimate AS s INNER JOIN TALTENIX.sales_estimate_line AS l ON l.invoice_id = s.id LEFT JOIN TALTENIX.relation AS r ON r.id = s.relation_id
WHERE l.art_type = 1 AND ISNULL(l.art_id, 0) <> 0 AND (@nr = N'' AND ISNULL(s.fl_pricing, 0) <> 0 OR s.id = @nr)
ORDER BY COALESCE(r.name, s.name), s.id, l.seq_nr", New With {.nr = nr})).ToList

                ' De prijzen van alle artikels tegelijk opvragen.
                Dim prijzen = Await Data.Documenten.SqlArtikelen.PrijzenAsync(conn, Nothing, rijen.Select(Function(x) x.ArtikelId).Distinct.ToList, "")
                Dim wijzigingen As New List(Of PrijsafspraakWijziging)
                For Each rij In rijen
                    Dim w As New PrijsafspraakWijziging With {.Nummer = rij.Nummer.Trim, .Klant = rij.Klant, .Volgnr = rij.Volgnr, .ArtikelId = rij.ArtikelId,
                                                       .Artikelcode = rij.Artikelcode, .Omschrijving = rij.Omschrijving, .Basis = rij.Basis}
                    Dim prijs As ArtikelPrijzen = Nothing
                    ' TryGetValue leaves prijs Nothing for an article missing from the lookup, and
                    ' Prijsafspraakregels.Bijwerken then receives Nothing.
                    prijzen.TryGetValue(rij.ArtikelId, prijs)
                    Prijsafspraakregels.Bijwerken(w, rij, prijs)
                    wijzigingen.Add(w)
                Next

                ' With uitvoeren False the method only reports, and the returned list is the same
                ' either way. No transaction is opened when no line changes.
                If uitvoeren AndAlso wijzigingen.Any(Function(x) x.Verandert) Then
                    Using tx = conn.BeginTransaction
                        ' Only lines marked Verandert are written, each with its new standard
                        ' price, discount and price.
                        For Each w In wijzigingen.Where(Function(x) x.Verandert)
                            Await conn.ExecuteAsync(
                                "
UPDATE TALTENIX.sales_estimate_line SET st_sales_price = @st, reduction = @red, unit_price = @prijs, ts_modif = GETDATE(), user_modif = @gebruiker
WHERE invoice_id = @nummer AND seq_nr = @seq",
                                New With {.st = w.NieuweStandaardprijs, .red = w.NieuweKorting, .prijs = w.NieuwePrijs, .gebruiker = _db.Gebruiker,
                                          .nummer = w.Nummer, .seq = w.Volgnr}, tx)
                        Next
                        ' Each touched document gets its ts_modif renewed once and its totals
                        ' recomputed after its lines are written. An editor still holding the old
                        ' ts_modif then hits the concurrency message in BewaarInTransactieAsync.
                        For Each nummer0 In wijzigingen.Where(Function(x) x.Verandert).Select(Function(x) x.Nummer).Distinct
                            Await conn.ExecuteAsync("UPDATE TALTENIX.sales_estimate SET ts_modif = GETDATE(), user_modif = @gebruiker WHERE id = @n",
                                                    New With {.n = nummer0, .gebruiker = _db.Gebruiker}, tx)
                            Await SqlVerkoopoffertes.TotaalAsync(conn, tx, nummer0)
                        Next
                        tx.Commit()
                    End Using
                End If
                Return wijzigingen
            End Using
        End Function

        ''' <summary>
        ''' Returns the agreement for a customer's document. It needs a valid link, the
        ''' UsePricingForSalesPrice setting on, and a number different from zelf; e.g. a customer
        ''' linked to P1 with zelf P1 gives "".
        ''' </summary>
        Friend Shared Async Function AfspraakVoorDocumentAsync(conn As SqlConnection, tx As SqlTransaction, relatieId As Integer, zelf As String) As Task(Of String)
            ' RelatieId 0 returns "" without querying.
            If relatieId = 0 Then Return ""
            Dim nr = Await conn.ExecuteScalarAsync(Of String)(
                $"
SELECT TOP (1) LTRIM(RTRIM(r.pricing_salesestimate_id)) FROM TALTENIX.relation AS r
WHERE r.id = @relatieId AND {GekoppeldSql} AND {OptieAanSql} AND LTRIM(RTRIM(r.pricing_salesestimate_id)) <> @zelf",
                New With {.relatieId = relatieId, .zelf = (If(zelf, "")).Trim}, tx)
            Return If(nr, "").Trim
        End Function

        ' Staat de optie aan dat prijsafspraken de verkoopprijs bepalen?
        Public Async Function AanAsync() As Task(Of Boolean) Implements IPrijsafspraken.AanAsync
            Using conn = Await _db.OpenAsync
                ' T-SQL cannot select a predicate directly, so OptieAanSql is wrapped in CASE. The
                ' setting must trim to exactly "1", and a missing row counts as "0".
                Return Await conn.ExecuteScalarAsync(Of Integer)($"SELECT CASE WHEN {OptieAanSql} THEN 1 ELSE 0 END") = 1
            End Using
        End Function

    End Class
End Namespace
