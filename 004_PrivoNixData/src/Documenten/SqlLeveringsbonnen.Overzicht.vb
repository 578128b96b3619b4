' Builds a summary of delivery notes and loads the choice lists used when editing them.
' OverzichtAsync sends one SQL batch that first copies the open notes into the temporary table
' #open and then returns four result sets. It reads those sets in the order the SELECTs appear.
' KeuzelijstenAsync works the same way with three simple lists.
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Documenten
Imports PrivoNix.Facturen
Imports PrivoNix.Mail.Exchange
Imports PrivoNix.Mail
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Relaties
Imports Dapper

Namespace Documenten
Partial Public Class SqlLeveringsbonnen
    Implements ILeveringsbonnen, Global.PrivoNix.Lijsten.IWeergavebron

    Public Async Function OverzichtAsync(oudNaDagen As Integer) As Task(Of LeveringsbonOverzicht) Implements ILeveringsbonnen.OverzichtAsync
        ' #open belongs to this connection's session, so every statement that uses it must stay in
        ' this one batch.
        Using cn = Await _db.OpenAsync
            ' A note counts as open when it is neither transferred nor cancelled. It counts as old
            ' when its date is before today minus oud days. Open dates more than three years back
            ' are left out of OudsteOpen and counted as VreemdeDatumAantal instead. The weekday
            ' expression gives the days since Monday whatever @@DATEFIRST is set to. For example,
            ' with DATEFIRST 7 a Wednesday has weekday 4, so (4+7-2)%7=2 days back.
            ' VorigeMaandWaarde covers the first of last month up to the same day of last month.
            ' On 15 March that is 1 to 15 February.
            Using meerdere = Await cn.QueryMultipleAsync(
                "
DECLARE @vandaag date = CAST(GETDATE() AS date);
DECLARE @grens date = DATEADD(day, -@oud, @vandaag);
DECLARE @maand date = DATEFROMPARTS(YEAR(@vandaag), MONTH(@vandaag), 1);
DECLARE @vorige date = DATEADD(month, -1, @maand);
-- maandag van de week, 11 weken terug
DECLARE @vanaf date = DATEADD(week, -11, DATEADD(day, -((DATEPART(weekday, @vandaag) + @@DATEFIRST - 2) % 7), @vandaag));

SELECT * INTO #open FROM (
    SELECT d.id, CAST(d.[date] AS date) AS Datum, ISNULL(d.relation_id, 0) AS RelatieId, ISNULL(d.name, N'') AS Klant,
           ISNULL(d.total_price_vat_excl, 0) AS Waarde,
           COALESCE(NULLIF(d.ref_cust, N''), NULLIF(d.project_name, N''), N'') AS Referentie
    FROM TALTENIX.delivery AS d
    WHERE ISNULL(d.fl_transfered, 0) = 0 AND ISNULL(d.fl_cancelled, 0) = 0) AS x;

SELECT COUNT(*) AS OpenAantal, ISNULL(SUM(Waarde), 0) AS OpenWaarde,
       SUM(CASE WHEN Datum < @grens THEN 1 ELSE 0 END) AS OudAantal,
       ISNULL(SUM(CASE WHEN Datum < @grens THEN Waarde END), 0) AS OudWaarde,
       MIN(CASE WHEN Datum >= DATEADD(year, -3, @vandaag) THEN Datum END) AS OudsteOpen,
       SUM(CASE WHEN Datum < DATEADD(year, -3, @vandaag) THEN 1 ELSE 0 END) AS VreemdeDatumAantal,
       (SELECT COUNT(*) FROM TALTENIX.delivery WHERE [date] >= @maand AND [date] <= GETDATE() AND ISNULL(fl_cancelled, 0) = 0) AS DezeMaandAantal,
       (SELECT ISNULL(SUM(total_price_vat_excl), 0) FROM TALTENIX.delivery WHERE [date] >= @maand AND [date] <= GETDATE() AND ISNULL(fl_cancelled, 0) = 0) AS DezeMaandWaarde,
       (SELECT ISNULL(SUM(total_price_vat_excl), 0) FROM TALTENIX.delivery WHERE [date] >= @vorige
            AND [date] < DATEADD(day, 1, DATEADD(month, -1, @vandaag)) AND ISNULL(fl_cancelled, 0) = 0) AS VorigeMaandWaarde
FROM #open;

SELECT DATEADD(day, -((DATEPART(weekday, d.[date]) + @@DATEFIRST - 2) % 7), CAST(d.[date] AS date)) AS Maandag,
       ISNULL(SUM(CASE WHEN ISNULL(d.fl_transfered, 0) <> 0 THEN d.total_price_vat_excl END), 0) AS Gefactureerd,
       ISNULL(SUM(CASE WHEN ISNULL(d.fl_transfered, 0) = 0 THEN d.total_price_vat_excl END), 0) AS [Open],
       COUNT(*) AS Aantal
FROM TALTENIX.delivery AS d
WHERE d.[date] >= @vanaf AND d.[date] <= GETDATE() AND ISNULL(d.fl_cancelled, 0) = 0
GROUP BY DATEADD(day, -((DATEPART(weekday, d.[date]) + @@DATEFIRST - 2) % 7), CAST(d.[date] AS date))
ORDER BY Maandag;

SELECT TOP (10) MAX(RelatieId) AS RelatieId, Klant, COUNT(*) AS Aantal, SUM(Waarde) AS Waarde, MIN(Datum) AS Oudste
FROM #open GROUP BY Klant ORDER BY SUM(Waarde) DESC;

SELECT TOP (10) id AS Nummer, Datum, Klant, Referentie, Waarde AS Totaal
FROM #open ORDER BY Datum, id;",
                New With {.oud = oudNaDagen})

                ' ReadSingleAsync fits here because an aggregate without GROUP BY returns exactly
                ' one row, even when #open is empty.
                Dim o = Await meerdere.ReadSingleAsync(Of LeveringsbonOverzicht)
                ' Weeks with no non-cancelled notes produce no row, so the list can have gaps and
                ' hold fewer than twelve weeks.
                o.Weken = (Await meerdere.ReadAsync(Of BonWeek)).ToList
                ' These are the top ten customers by open value, grouped on name. If several
                ' relations share a name, MAX picks one RelatieId for them.
                o.Klanten = (Await meerdere.ReadAsync(Of OpenKlant)).ToList
                ' These are the ten earliest open notes, with ties on date broken by id.
                o.Oudste = (Await meerdere.ReadAsync(Of LeveringsbonKort)).ToList
                Return o
            End Using
        End Using
    End Function

    Public Async Function KeuzelijstenAsync() As Task(Of LeveringsbonKeuzelijsten) Implements ILeveringsbonnen.KeuzelijstenAsync
        ' Both placeholders take the _db.Sys prefix, but the carriers query always reads the
        ' TALTENIX schema.
        Dim sql = String.Format("
SELECT value AS Waarde, descr_l1 AS Tekst FROM {0}code WHERE code = 55 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value;
SELECT id AS Code, ISNULL(percentage, 0) AS Percentage FROM {1}vat_code ORDER BY id;
SELECT id AS Waarde, ISNULL(name, N'') AS Tekst FROM TALTENIX.relation WHERE ISNULL(tp_carrier, 0) <> 0 ORDER BY name;",
                _db.Sys, _db.Sys)
        Using cn = Await _db.OpenAsync
            ' The reads below must follow the statement order: statuses, VAT codes, then carriers.
            Using meerdere = Await cn.QueryMultipleAsync(sql)
                Dim k As New LeveringsbonKeuzelijsten
                ' Statuses come from code group 55 and skip rows with an empty description. They
                ' map onto Keuze through the Waarde and Tekst aliases.
                k.Statussen = (Await meerdere.ReadAsync(Of Global.PrivoNix.Relaties.Keuze)).ToList
                k.BtwCodes = (Await meerdere.ReadAsync(Of BtwCode)).ToList
                ' Carriers are relations flagged tp_carrier, sorted by name, and use the same
                ' Keuze shape as the statuses.
                k.Transporteurs = (Await meerdere.ReadAsync(Of Global.PrivoNix.Relaties.Keuze)).ToList
                Return k
            End Using
        End Using
    End Function


End Class
End Namespace
