' Reads invoices and their payments from SQL Server for lists, search and filter facets. Each
' method builds one SQL text, opens its own connection through _db and lets Dapper map the columns
' by alias onto Betaling, FactuurKort or FilterKeuze. ZoekAsync and FilterKeuzesAsync share the
' same parameter set from Parameters plus the WaarSql and LijstfilterSql.Waar condition, so a
' search and its facet counts see the same rows. Cancellation is passed to both the connection
' opening and the query.
Imports System.Threading
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports PrivoNix.Data.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten
''' <summary>Leest en schrijft facturen in SQL Server.</summary>
Partial Public Class SqlFacturen : Implements IFacturen, IWeergavebron

    ''' <summary>Lijst van betalingen van factuur</summary>
    Public Async Function BetalingenAsync(nummer As String, soort As FactuurSoort) As Task(Of List(Of Betaling)) Implements IFacturen.BetalingenAsync
        ' LEFT JOIN keeps payments whose type has no row in the code table; their WijzeNaam then
        ' becomes an empty string. ISNULL defaults keep amount and type from arriving as NULL.
        Dim cmd As String = $"
SELECT p.seq_nr AS Volgnr, CAST(p.[date] AS date) AS Datum, ISNULL(p.amount, 0) AS Bedrag, ISNULL(p.paymenttype, 0) AS Wijze,
       ISNULL(LTRIM(RTRIM(c.descr_l1)), N'') AS WijzeNaam, ISNULL(p.remark, N'') AS Opmerking
FROM TALTENIX.invoice_payment AS p
LEFT JOIN {_db.Sys}code AS c ON c.code = 81 AND c.value = p.paymenttype
WHERE p.invoice_id = @nummer AND p.type = @soort AND p.document = 0
ORDER BY p.seq_nr"

        Using connectie = Await _db.OpenAsync()
            ' The anonymous object's member names must match @nummer and @soort; the enum is cast
            ' to Int so it is sent as a number.
            Dim lijst = Await connectie.QueryAsync(Of Betaling)(cmd, New With {nummer, .soort = CInt(soort)})
            Return lijst.ToList()
        End Using
    End Function

    ''' <summary>Zoekt facturen.</summary>
    ''' <param name="tekst">Zoektekst.</param>
    ''' <param name="filter">Soort en/of toestand-filter.</param>
    ''' <param name="maximum">Maximum aantal resultaten.</param>
    ''' <param name="annuleer">Token waarmee de zoekactie geannuleerd wordt wanneer ze overbodig wordt.</param>
    Public Async Function ZoekAsync(
            tekst As String, filter As FactuurFilter, maximum As Integer, Optional annuleer As CancellationToken = Nothing,
            Optional extra As Lijstfilter = Nothing) As Task(Of List(Of FactuurKort)) Implements IFacturen.ZoekAsync

        Dim argumenten = Parameters(tekst, filter)
        argumenten.Add("maximum", maximum)

        ' Referentie takes the first non-empty value: with ref_cust empty and project_name 'X', it
        ' yields 'X'. Sorting on date, then id, puts the newest first and orders invoices sharing
        ' a date.
        Dim cmd As String = $"
SELECT TOP (@maximum)
    f.id AS Nummer, f.type AS Soort, CAST(f.[date] AS date) AS Datum, CAST(f.date_expiration AS date) AS Vervaldag,
    ISNULL(f.name, N'') AS Klant, COALESCE(NULLIF(f.ref_cust, N''), NULLIF(f.project_name, N''), NULLIF(f.project_id, N''), N'') AS Referentie,
    ISNULL(f.total_price_vat_excl, 0) AS TotaalExcl, ISNULL(f.total_price, 0) AS TotaalIncl, ISNULL(f.total_paid, 0) AS Betaald,
    CAST(ISNULL(f.fl_paid, 0) AS bit) AS IsBetaald, CAST(ISNULL(f.fl_booked_in_cubic, 0) AS bit) AS IsGeboekt,
    CAST(ISNULL(f.fl_sent_to_peppol, 0) AS bit) AS PeppolVerstuurd, ISNULL(f.peppol_invoice_id, N'') AS PeppolId, ISNULL(f.peppol_status, N'') AS PeppolStatus
FROM TALTENIX.invoice AS f{WaarSql}{LijstfilterSql.Waar(extra, FilterVelden, "f.[date]", argumenten, "f", "", "ISNULL(f.total_price, 0)", "f.fl_active", "f.id", "tekst")}
ORDER BY CAST(f.[date] AS date) DESC, f.id DESC"

        Using connectie = Await _db.OpenAsync(annuleer)
            ' A CommandDefinition is used so the token also cancels the running query, not only
            ' the connection opening.
            Dim command As New CommandDefinition(cmd, argumenten, cancellationToken:=annuleer)
            Return (Await connectie.QueryAsync(Of FactuurKort)(command)).ToList
        End Using
    End Function

    ''' <summary>Telt de facturen per soort, toestand en Peppol-status als keuzes voor lijstfilters.</summary>
    Public Async Function FilterKeuzesAsync(
            tekst As String, filter As FactuurFilter, extra As Lijstfilter, Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of FilterKeuze)) Implements IFacturen.FilterKeuzesAsync

        Dim argumenten = Parameters(tekst, filter)
        ' Builds the condition for one facet branch; each branch passes its own field name and
        ' alias prefix, while all three add to the same argumenten.
        Dim waar = Function(veld As String, voorvoegsel As String) As String
                       Return WaarSql & LijstfilterSql.Waar(extra, FilterVelden, "f.[date]", argumenten, voorvoegsel, veld, "ISNULL(f.total_price, 0)", "f.fl_active", "f.id", "tekst")
                   End Function

        ' UNION ALL takes the column names Veld, Waarde and Aantal from the first SELECT only, so
        ' later branches need no aliases.
        Dim sql = $"
SELECT N'Soort' AS Veld, {SoortSql} AS Waarde, COUNT(*) AS Aantal FROM TALTENIX.invoice AS f{waar("Soort", "fs")}
GROUP BY {SoortSql}
UNION ALL
SELECT N'Toestand', {ToestandSql}, COUNT(*) FROM TALTENIX.invoice AS f{waar("Toestand", "ft")}
GROUP BY {ToestandSql}
UNION ALL
SELECT N'Peppol', {PeppolSql}, COUNT(*) FROM TALTENIX.invoice AS f{waar("Peppol", "fp")}
GROUP BY {PeppolSql}"

        Using con = Await _db.OpenAsync(annuleer)
            Dim cmd As New CommandDefinition(sql, argumenten, cancellationToken:=annuleer)
            Dim tellingen = Await con.QueryAsync(Of FilterKeuze)(cmd)

            ' Fields sort alphabetically (Peppol, Soort, Toestand); within a field the largest
            ' count comes first, and equal counts sort by value.
            Return tellingen.OrderBy(Function(k) k.Veld).ThenByDescending(Function(k) k.Aantal).ThenBy(Function(k) k.Waarde).ToList
        End Using
    End Function

End Class
End Namespace
