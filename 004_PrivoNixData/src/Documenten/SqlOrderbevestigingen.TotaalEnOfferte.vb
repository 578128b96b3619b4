' Works out and stores the excluding- and including-VAT totals of a customer order confirmation,
' and reads a quote's header and lines so they can be turned into a confirmation. It also finds a
' work preparation that may already have been made from that quote. Every method works on the
' connection and optional transaction the caller passes in, so the reads and the total update
' happen inside the caller's unit of work.
Imports System.Text.RegularExpressions
Imports System.Threading.Tasks
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten
    Partial Public Class SqlOrderbevestigingen
        Implements IOrderbevestigingen
        Implements IWeergavebron

        ''' <summary>
        ''' One query works out both totals and the following UPDATE writes them back. Lines are
        ''' grouped per VAT code. The customer discount reduces only price times quantity, not the
        ''' per-unit levies. The VAT rate is the one valid on the order date, where the own country
        ''' is preferred over the customer's country and a missing rate counts as 0. Example: 10%
        ''' discount, quantity 2 at 50 and a 0.5 levy gives netto 90 and taks 1. At 21% VAT that
        ''' makes excl 91 and incl 91 + 19.11 = 110.11. With no lines, both totals become 0.
        ''' </summary>
        Friend Async Function TotaalAsync(ByVal conn As SqlConnection, ByVal tx As SqlTransaction, ByVal nummer As String) As Task
            Dim excl As Double
            Dim incl As Double
            Dim sel As (Double, Double) = Await conn.QuerySingleAsync(Of (Double, Double))($"
DECLARE @datum date, @korting float, @land int, @eigen int;
SELECT @datum = CAST(ISNULL([date], GETDATE()) AS date), @korting = 1 - ISNULL(customer_discount, 0) / 100, @land = ISNULL(NULLIF(country, 0), 1) FROM TALTENIX.order_customer WHERE id = @nummer;
SELECT @eigen = ISNULL(NULLIF(country, 0), 1) FROM {_db.Sys}[system];
WITH lijnen AS (
    SELECT ISNULL(vat_code, 0) AS code, ROUND(@korting * SUM(ISNULL(quantity, 0) * ISNULL(unit_price, 0)), 2) AS netto,
           ROUND(SUM(ISNULL(quantity, 0) * (ISNULL(auvibel, 0) + ISNULL(recupel_excl, 0) + ISNULL(bebat, 0))), 2) AS taks
    FROM TALTENIX.order_line_customer WHERE invoice_id = @nummer GROUP BY ISNULL(vat_code, 0)),
pct AS (
    SELECT l.code, l.netto, l.taks,
           ISNULL((SELECT TOP (1) v.percentage FROM {_db.Sys}vat_code AS v WHERE v.id = l.code AND (v.country = @eigen OR v.country = @land)
                   AND ISNULL(v.date_valid_from, '19000101') <= @datum AND ISNULL(v.date_valid_until, '99991231') >= @datum ORDER BY CASE WHEN v.country = @eigen THEN 0 ELSE 1 END), 0) AS p
    FROM lijnen AS l)
SELECT ISNULL(SUM(netto + taks), 0), ISNULL(SUM(netto + taks + ROUND((netto + taks) * p / 100, 2)), 0) FROM pct;", New With {nummer}, tx)
            excl = sel.Item1
            incl = sel.Item2

            ' The amounts are rounded again before saving. The UPDATE runs in the same transaction
            ' as the query, so the caller sees the new totals before it commits.
            Await conn.ExecuteAsync("UPDATE TALTENIX.order_customer SET total_price_vat_excl = @excl, total_price = @incl WHERE id = @nummer",
                                    New With {nummer, .excl = Math.Round(excl, 2), .incl = Math.Round(incl, 2)}, tx)
        End Function

        '--- offerte lezen voor omzetten naar bevestiging ---

        Private Shared Async Function LeesOfferteAsync(ByVal conn As SqlConnection, ByVal tx As SqlTransaction, ByVal offerteId As String) As Task(Of (OfferteKop, List(Of OfferteItem)))
            Dim kop As OfferteKop

            Dim sqlKop As String

            ' UPDLOCK is added only when there is a transaction. It then holds the quote row until
            ' commit, so two conversions of the same quote run one after the other. ISNULL
            ' defaults keep the mapped properties from getting NULL, and the project and dossier
            ' ids are trimmed.
            sqlKop = "
SELECT id AS Id, ISNULL(descr, N'') AS Omschrijving, ISNULL(relation_id, 0) AS RelatieId, ISNULL(name, N'') AS Naam, LTRIM(RTRIM(ISNULL(project_id, N''))) AS ProjectId,
       LTRIM(RTRIM(ISNULL(dossier_id, N''))) AS DossierId, ISNULL(ref_cust, N'') AS ReferentieKlant, ISNULL(contact_name, N'') AS Contact, ISNULL(contact_email, N'') AS ContactEmail,
       ISNULL(project_address, 0) AS Werfadres, ISNULL(project_address_seq_nr, 0) AS WerfadresVolgnr, ISNULL(customer_discount, 0) AS Klantkorting, ISNULL(user_open, N'') AS Bezet
FROM TALTENIX.estimate " & If(tx Is Nothing, "", "WITH (UPDLOCK) ") & "WHERE id = @offerteId"

            kop = Await conn.QuerySingleOrDefaultAsync(Of OfferteKop)(sqlKop, New With {offerteId}, tx)

            ' An unknown quote gives (Nothing, Nothing), so callers must check the header before
            ' they use the item list.
            If kop Is Nothing Then
                Return (Nothing, Nothing)
            Else
                Dim items As List(Of OfferteItem)

                ' offerteregels
                Dim sqlItems As String
                ' Lines come back in seq_nr order. The flag columns are cast to bit so they map to
                ' booleans, and transfer_type is cast to int so it can be compared with numbers.
                sqlItems = "
SELECT seq_nr AS SeqNr, ISNULL(title, N'') AS Titel, ISNULL(estimate_position, N'') AS Positie, ISNULL(art_type, 0) AS ArtType, ISNULL(art_id, 0) AS ArtId,
       ISNULL(call_id, N'') AS Code, ISNULL(CAST(descr AS nvarchar(max)), N'') AS Omschrijving, ISNULL(quantity, 0) AS Aantal, ISNULL(unit, N'') AS Eenheid,
       ISNULL(unit_price, 0) AS Eenheidsprijs, ISNULL(total_price, 0) AS Totaal, ISNULL(total_costprice, 0) AS Kost, ISNULL(vat_code, 0) AS BtwCode,
       CAST(ISNULL(fl_approved, 0) AS bit) AS Goedgekeurd, CAST(ISNULL(fl_variant, 0) AS bit) AS IsVariant,
       CAST(ISNULL(transfer_type, 0) AS int) AS Doorgeboekt, ISNULL(transfer_id, N'') AS DoorgeboektNaar,
       ISNULL(composition_id, 0) AS CompositionId, ISNULL(salesprice_type, 0) AS Prijstype, CAST(ISNULL(fl_fixed_quantity, 0) AS bit) AS VasteHoeveelheid
FROM TALTENIX.estimate_item WHERE estimate_id = @offerteId ORDER BY seq_nr"

                items = (Await conn.QueryAsync(Of OfferteItem)(sqlItems, New With {offerteId}, tx)).ToList

                Return (kop, items)
            End If
        End Function

        ''' <summary>
        ''' Geeft het nummer van een bestaande werkvoorbereiding (via transfer-id op offerteregels of via referentie) of ""
        ''' als deze offerte nog niet naar een werkvoorbereiding is omgezet.
        ''' </summary>
        Private Shared Async Function BestaandeWerkvoorbereidingAsync(ByVal conn As SqlConnection, ByVal tx As SqlTransaction, ByVal offerteId As String, ByVal items As List(Of OfferteItem)) As Task(Of String)
            Dim werkvoorbereiding As String
            Dim doorgeboekte As OfferteItem

            werkvoorbereiding = ""
            ' The first line marked with transfer type 11 and a non-empty target decides the
            ' result. The reference search below is then skipped.
            doorgeboekte = items.FirstOrDefault(Function(i) i.Doorgeboekt = 11 AndAlso i.DoorgeboektNaar <> "")
            If doorgeboekte IsNot Nothing Then
                werkvoorbereiding = doorgeboekte.DoorgeboektNaar
            Else
                Dim gevonden As String
                Dim sql As String

                ' The fallback looks for a job-preparation order whose reference starts with
                ' "Offerte <id> -", taking the lowest id. For id 123 it matches "Offerte 123 - …".
                sql = "SELECT TOP (1) id FROM TALTENIX.order_customer WHERE ISNULL(fl_jobpreparation, 0) <> 0 AND ref LIKE @p ORDER BY id"
                gevonden = Await conn.ExecuteScalarAsync(Of String)(sql, New With {.p = $"Offerte {offerteId} -%"}, tx)
                ' ExecuteScalar gives Nothing when no row matches, and that becomes "".
                werkvoorbereiding = If(gevonden, "")
            End If

            Return werkvoorbereiding
        End Function

    End Class
End Namespace
