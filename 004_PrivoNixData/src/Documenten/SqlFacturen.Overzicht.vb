' Builds the invoice dashboard and converts quotes into other documents against the TALTENIX
' invoice tables. OverzichtAsync sends one SQL batch that returns five result sets and reads them
' in that order into one FactuurOverzicht. OfferteOmzettenAsync runs the conversion in its own
' transaction and retries on a key conflict in a new connection and transaction. Only the retry
' loop and commit/rollback live here; the conversion itself is in OmzettenInTransactieAsync.
Imports PrivoNix.Documenten
Imports PrivoNix.Klanten
Imports PrivoNix.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten
Partial Public Class SqlFacturen
    Implements IFacturen, IWeergavebron

    ''' <summary>
    ''' Credit notes (type 2) count negative everywhere. For example, an invoice of 100 with 40 paid
    ''' adds 60, and a credit note with 30 open adds −30, so the open total is 30. Rows within 0.005
    ''' of fully paid count as settled. DezeMaand covers the month so far, while VorigeMaand covers
    ''' the same span of the previous month. On the 15th, that means the 1st–15th of each month,
    ''' because the upper bound is exclusive at the next day.
    ''' </summary>
    Public Async Function OverzichtAsync() As Task(Of FactuurOverzicht) Implements IFacturen.OverzichtAsync
        Using db = Await _db.OpenAsync
            ' All date bounds use @vandaag, the server's date cast to a day, so every result set
            ' shares one cut-off. Overdue means a due date strictly before today.
            Using r = Await db.QueryMultipleAsync(
                    "
DECLARE @vandaag date = CAST(GETDATE() AS date);
DECLARE @maand date = DATEFROMPARTS(YEAR(@vandaag), MONTH(@vandaag), 1);
WITH o AS (
    SELECT f.id, f.type, f.name, CAST(f.date_expiration AS date) AS verval,
           CASE WHEN f.type = 2 THEN -1 ELSE 1 END * (ISNULL(f.total_price, 0) - ISNULL(f.total_paid, 0)) AS bedrag
    FROM TALTENIX.invoice AS f WHERE ISNULL(f.fl_paid, 0) = 0 AND ABS(ISNULL(f.total_price, 0) - ISNULL(f.total_paid, 0)) > 0.005)
SELECT ISNULL(SUM(bedrag), 0) AS OpenBedrag, SUM(CASE WHEN type = 1 THEN 1 ELSE 0 END) AS OpenAantal,
       ISNULL(SUM(CASE WHEN verval < @vandaag THEN bedrag ELSE 0 END), 0) AS VervallenBedrag,
       SUM(CASE WHEN verval < @vandaag THEN 1 ELSE 0 END) AS VervallenAantal,
       (SELECT ISNULL(SUM(CASE WHEN type = 2 THEN -1 ELSE 1 END * ISNULL(total_price_vat_excl, 0)), 0) FROM TALTENIX.invoice
        WHERE [date] >= @maand AND [date] < DATEADD(day, 1, @vandaag)) AS DezeMaand,
       (SELECT ISNULL(SUM(CASE WHEN type = 2 THEN -1 ELSE 1 END * ISNULL(total_price_vat_excl, 0)), 0) FROM TALTENIX.invoice
        WHERE [date] >= DATEADD(month, -1, @maand) AND [date] < DATEADD(day, 1, DATEADD(month, -1, @vandaag))) AS VorigeMaand,
       (SELECT AVG(CAST(DATEDIFF(day, f.[date], p.laatste) AS float)) FROM TALTENIX.invoice AS f
        JOIN (SELECT invoice_id, type, MAX([date]) AS laatste FROM TALTENIX.invoice_payment
              WHERE document = 0 AND type = 1 AND [date] >= DATEADD(month, -12, @vandaag) GROUP BY invoice_id, type) AS p ON p.invoice_id = f.id AND p.type = f.type
        WHERE f.type = 1 AND ISNULL(f.fl_paid, 0) <> 0 AND p.laatste >= f.[date]) AS DagenTotBetaling
FROM o;

-- Per maand (12 maanden): wat van de facturen van die maand betaald is en wat nog open staat.
SELECT DATEFROMPARTS(YEAR([date]), MONTH([date]), 1) AS Maand,
       SUM(CASE WHEN type = 2 THEN -1 ELSE 1 END * CASE WHEN ISNULL(fl_paid, 0) <> 0 THEN ISNULL(total_price, 0) ELSE ISNULL(total_paid, 0) END) AS Betaald,
       SUM(CASE WHEN type = 2 THEN -1 ELSE 1 END * CASE WHEN ISNULL(fl_paid, 0) <> 0 THEN 0 ELSE ISNULL(total_price, 0) - ISNULL(total_paid, 0) END) AS [Open]
FROM TALTENIX.invoice
WHERE [date] >= DATEADD(month, -11, @maand) AND [date] < DATEADD(day, 1, @vandaag)
GROUP BY DATEFROMPARTS(YEAR([date]), MONTH([date]), 1);

-- Ouderdom van wat open staat (dagen na de vervaldag).
WITH o AS (
    SELECT DATEDIFF(day, CAST(date_expiration AS date), @vandaag) AS dagen,
           CASE WHEN type = 2 THEN -1 ELSE 1 END * (ISNULL(total_price, 0) - ISNULL(total_paid, 0)) AS bedrag
    FROM TALTENIX.invoice WHERE ISNULL(fl_paid, 0) = 0 AND ABS(ISNULL(total_price, 0) - ISNULL(total_paid, 0)) > 0.005)
SELECT ISNULL(SUM(CASE WHEN dagen <= 0 OR dagen IS NULL THEN bedrag END), 0), ISNULL(SUM(CASE WHEN dagen BETWEEN 1 AND 30 THEN bedrag END), 0),
       ISNULL(SUM(CASE WHEN dagen BETWEEN 31 AND 60 THEN bedrag END), 0), ISNULL(SUM(CASE WHEN dagen BETWEEN 61 AND 90 THEN bedrag END), 0),
       ISNULL(SUM(CASE WHEN dagen > 90 THEN bedrag END), 0)
FROM o;

-- Wie heeft het meeste open staan.
SELECT TOP (10) ISNULL(name, N'') AS Klant, SUM(CASE WHEN type = 1 THEN 1 ELSE 0 END) AS Aantal,
       SUM(CASE WHEN type = 2 THEN -1 ELSE 1 END * (ISNULL(total_price, 0) - ISNULL(total_paid, 0))) AS Bedrag,
       MIN(CASE WHEN type = 1 THEN CAST(date_expiration AS date) END) AS OudsteVervaldag
FROM TALTENIX.invoice WHERE ISNULL(fl_paid, 0) = 0 AND ABS(ISNULL(total_price, 0) - ISNULL(total_paid, 0)) > 0.005
GROUP BY ISNULL(name, N'') HAVING SUM(CASE WHEN type = 2 THEN -1 ELSE 1 END * (ISNULL(total_price, 0) - ISNULL(total_paid, 0))) > 0
ORDER BY Bedrag DESC;

-- De grootste vervallen facturen.
SELECT TOP (10) f.id AS Nummer, f.type AS Soort, CAST(f.[date] AS date) AS Datum, CAST(f.date_expiration AS date) AS Vervaldag,
       ISNULL(f.name, N'') AS Klant, ISNULL(f.ref_cust, N'') AS Referentie, ISNULL(f.total_price_vat_excl, 0) AS TotaalExcl,
       ISNULL(f.total_price, 0) AS TotaalIncl, ISNULL(f.total_paid, 0) AS Betaald, CAST(0 AS bit) AS IsBetaald, CAST(ISNULL(f.fl_booked_in_cubic, 0) AS bit) AS IsGeboekt
FROM TALTENIX.invoice AS f
WHERE f.type = 1 AND ISNULL(f.fl_paid, 0) = 0 AND f.date_expiration < @vandaag AND ISNULL(f.total_price, 0) - ISNULL(f.total_paid, 0) > 0.005
ORDER BY ISNULL(f.total_price, 0) - ISNULL(f.total_paid, 0) DESC;")
                ' The reads must follow the SELECT order in the batch. The first and third selects
                ' aggregate without GROUP BY, so each returns exactly one row, which
                ' ReadSingleAsync requires.
                Dim o = Await r.ReadSingleAsync(Of FactuurOverzicht)()
                ' Only months that have invoices produce a row. The list can have gaps and is not
                ' sorted, because the query has no ORDER BY.
                o.Maanden = (Await r.ReadAsync(Of FactuurMaand)()).ToList
                ' The ageing columns have no names, so they map to the tuple by position. The
                ' buckets are: not yet due or no due date, 1–30, 31–60, 61–90, and over 90 days
                ' past due.
                Dim ouderdom = Await r.ReadSingleAsync(Of (Double, Double, Double, Double, Double))()
                o.Ouderdom = New List(Of Double) From {ouderdom.Item1, ouderdom.Item2, ouderdom.Item3, ouderdom.Item4, ouderdom.Item5}
                ' This holds up to ten customers grouped by name, limited to those with a positive
                ' net balance and ordered by that balance.
                o.Klanten = (Await r.ReadAsync(Of OpenstaandeKlant)()).ToList
                ' This holds up to ten overdue regular invoices, ordered by the unpaid amount.
                ' IsBetaald is always false in this set.
                o.Grootste = (Await r.ReadAsync(Of FactuurKort)()).ToList
                Return o
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The quote is rolled back when the result carries a Fout and committed otherwise.
    ''' </summary>
    Friend Async Function OfferteOmzettenAsync(offerte As String, naar As OfferteDoel, facturatiebedrijf As Integer) As Task(Of DocumentResultaat)
        ' A work order target is refused before any connection is opened.
        If naar = OfferteDoel.Werkbon Then
            Return New DocumentResultaat With {.Fout = "een werkbon maak je via de werkbonnen"}
        End If
        ' Een sleutelconflict (race op nummer) herstellen we met een retry in een nieuwe transactie.
        Dim poging = 1
        ' Each attempt opens a fresh connection and transaction, so a rolled-back attempt leaves
        ' nothing behind for the next one.
        Do
            Using db = Await _db.OpenAsync
                Using tx = db.BeginTransaction
                    Try
                        Dim res = Await OmzettenInTransactieAsync(db, tx, offerte, naar, facturatiebedrijf)
                        ' An empty Fout means success. Any other value discards all writes of this
                        ' attempt.
                        If res.Fout <> "" Then
                            tx.Rollback()
                        Else
                            tx.Commit()
                        End If
                        Return res
                    Catch ex As Exception When Nummering.IsSleutelconflict(ex) AndAlso poging < 5
                        tx.Rollback()
                    End Try
                End Using
            End Using
            ' The counter is only reached after a caught conflict, because every other path
            ' returns or throws.
            poging += 1
        Loop While poging <= 5
        Return New DocumentResultaat With {.Fout = "geen vrij nummer gevonden; probeer opnieuw"}
    End Function
End Class
End Namespace
