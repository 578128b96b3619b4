' Loads the choice lists and settings for entering purchase invoices, and reads one supplier row.
' IngaveKeuzesAsync sends eleven SELECT statements as one batch through Dapper's
' QueryMultipleAsync and reads the result sets back, in the same order, into a single IngaveKeuzes
' object. LeverancierAsync runs inside a connection and transaction that the caller supplies, so
' it shares the caller's unit of work.
Imports PrivoNix.Aankoop
Imports PrivoNix.Bedrijf
Imports PrivoNix.Boekhouding
Imports PrivoNix.Financieel
Imports PrivoNix.Klanten
Imports PrivoNix.Relaties
Imports PrivoNix.Verkoop
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports Microsoft.VisualBasic.FileIO
Imports UglyToad.PdfPig

Namespace Aankoop
Partial Public Class SqlAankoopfacturen


#Region "Informatie"

    Public Async Function IngaveKeuzesAsync(leverancierLand As Integer) As Task(Of IngaveKeuzes) Implements IAankoopfacturen.IngaveKeuzesAsync

        Dim antwoord As New IngaveKeuzes


        ' The VAT-rate query returns the current codes of the company's own country (@eigen, which
        ' falls back to 1 when the system country is 0 or NULL). It adds the supplier country's
        ' codes only when that country differs and the percentage is not already used at home.
        ' Example: home rates 21 and 6, supplier rates 21 and 19, so the result is the home 6 and
        ' 21 plus the supplier's 19, sorted by percentage and then id.
        Dim commandText As String = $"
SELECT LTRIM(RTRIM(descr_l1)) FROM {_db.Sys}code WHERE code = 90 AND LTRIM(RTRIM(ISNULL(descr_l1, N''))) <> N'' ORDER BY value;
SELECT id AS Waarde, LTRIM(RTRIM(ISNULL(descr_l1, N''))) AS Tekst FROM {_db.Sys}vat_type ORDER BY id;
DECLARE @eigen int = (SELECT TOP (1) ISNULL(NULLIF(country, 0), 1) FROM {_db.Sys}[system]);
DECLARE @nu date = CAST(GETDATE() AS date);
SELECT id AS Id, ISNULL(percentage, 0) AS Percentage, ISNULL(country, 0) AS Land FROM {_db.Sys}vat_code
WHERE date_valid_from <= @nu AND date_valid_until >= @nu AND country = @eigen
UNION
SELECT id, ISNULL(percentage, 0), ISNULL(country, 0) FROM {_db.Sys}vat_code
WHERE date_valid_from <= @nu AND date_valid_until >= @nu AND country = @land AND @land <> @eigen
  AND percentage NOT IN (SELECT percentage FROM {_db.Sys}vat_code WHERE date_valid_from <= @nu AND date_valid_until >= @nu AND country = @eigen)
ORDER BY 2, 1;
SELECT DISTINCT LTRIM(RTRIM(descr_l1)) FROM {_db.Sys}code WHERE code = 66 AND LTRIM(RTRIM(ISNULL(descr_l1, N''))) <> N'' ORDER BY 1;
SELECT value AS Waarde, LTRIM(RTRIM(ISNULL(descr_l1, N''))) AS Tekst FROM {_db.Sys}code WHERE code = 29 ORDER BY value;
SELECT value AS Waarde, LTRIM(RTRIM(ISNULL(descr_l1, N''))) AS Tekst FROM {_db.Sys}code WHERE code = 3 ORDER BY value;
SELECT value AS Waarde, LTRIM(RTRIM(ISNULL(descr_l1, N''))) AS Tekst FROM {_db.Sys}code WHERE code = 67 ORDER BY value;
SELECT value AS Waarde, LTRIM(RTRIM(ISNULL(descr_l1, N''))) AS Tekst FROM {_db.Sys}code WHERE code = 74 ORDER BY descr_l1;
SELECT DISTINCT LTRIM(RTRIM(descr_l1)) FROM {_db.Sys}code WHERE code = 69 AND LTRIM(RTRIM(ISNULL(descr_l1, N''))) <> N'' ORDER BY 1;
SELECT DISTINCT LTRIM(RTRIM(name)) FROM {_db.Sys}[user] WHERE ISNULL(fl_active, 0) <> 0 AND ISNULL([group], 0) = 0 AND LTRIM(RTRIM(ISNULL(name, N''))) <> N'' ORDER BY 1;
SELECT TOP (1) CAST(ISNULL(fl_purchase_checktotalaccountlines, 0) AS bit), CAST(ISNULL(fl_purchase_suprefrequired, 0) AS bit),
       CAST(ISNULL(fl_purchase_shortinput, 0) AS bit) FROM TALTENIX.[system];"

        ' @land is used only by the VAT-rate query.
        Dim param As New With {
            .land = leverancierLand
        }

        Using conn = Await _db.OpenAsync()
            ' Result sets must be read in exactly the order of the SELECT statements. Adding,
            ' removing or reordering a statement means changing the reads below to match.
            Using query = Await conn.QueryMultipleAsync(commandText, param)

                ' The SQL does not apply DISTINCT here, so names that differ only in letter case
                ' are merged in memory. The first one in value order is kept.
                antwoord.Dagboeken = (Await query.ReadAsync(Of String)).Distinct(StringComparer.OrdinalIgnoreCase).ToList
                antwoord.BtwTypes = (Await query.ReadAsync(Of Global.PrivoNix.Relaties.Keuze)).ToList
                antwoord.BtwTarieven = (Await query.ReadAsync(Of BtwTarief)).ToList
                antwoord.Rekeningen = (Await query.ReadAsync(Of String)).ToList
                antwoord.Fasen = (Await query.ReadAsync(Of Global.PrivoNix.Relaties.Keuze)).ToList
                antwoord.Kostsoorten = (Await query.ReadAsync(Of Global.PrivoNix.Relaties.Keuze)).ToList
                antwoord.Statussen = (Await query.ReadAsync(Of Global.PrivoNix.Relaties.Keuze)).ToList
                antwoord.Ventilatiecodes = (Await query.ReadAsync(Of Global.PrivoNix.Relaties.Keuze)).ToList
                antwoord.Btwvakken = (Await query.ReadAsync(Of String)).ToList
                antwoord.Medewerkers = (Await query.ReadAsync(Of String)).ToList

                ' The three bit columns are unnamed and map to the tuple by position. If the
                ' system table is empty, the default tuple is returned and all three options are
                ' False.
                Dim opties = Await query.ReadFirstOrDefaultAsync(Of (ControleTotaal As Boolean, LeveranciersnummerVerplicht As Boolean, KorteIngave As Boolean))()
                antwoord.ControleTotaal = opties.ControleTotaal
                antwoord.LeveranciersnummerVerplicht = opties.LeveranciersnummerVerplicht
                antwoord.KorteIngave = opties.KorteIngave

            End Using
        End Using

        Return antwoord

    End Function

#End Region


#Region "Leverancier"

    ''' <summary>
    ''' Returns Nothing when no relation has this id. The country-code lookup treats a country of 0
    ''' or NULL as 1, while the Land column still reports 0.
    ''' </summary>
    Private Async Function LeverancierAsync(conn As SqlConnection, tx As SqlTransaction,
                                              id As Integer) As Task(Of LeverancierRij)
        Dim commandText As String = $"
SELECT r.id AS Id, ISNULL(r.name, N'') AS Naam, ISNULL(r.ref_supp, N'') AS Nummer, ISNULL(r.vat, N'') AS Btw, ISNULL(r.title, N'') AS Titel,
       ISNULL(r.street, N'') AS Straat, ISNULL(r.zipcode, N'') AS Postcode, ISNULL(r.zipcode_extension, N'') AS PostcodeExtra, ISNULL(r.city, N'') AS Gemeente,
       ISNULL(r.country, 0) AS Land, ISNULL(lc.descr_l1, N'') AS Landcode, ISNULL(r.payment_term_supplier, 0) AS Termijn, ISNULL(r.vat_type, 0) AS BtwType,
       ISNULL(r.vat_code_supplier, 0) AS BtwCode, ISNULL(r.account_supplier_6, N'') AS Rekening, ISNULL(r.ventcode, 0) AS Ventilatie,
       ISNULL(r.cash_discount, 0) AS Korting, CAST(ISNULL(r.tp_subcontract, 0) AS bit) AS Onderaannemer
FROM TALTENIX.relation AS r LEFT JOIN {_db.Sys}code AS lc ON lc.code = 9 AND lc.value = ISNULL(NULLIF(r.country, 0), 1)
WHERE r.id = @id"

        Dim param As New With {
            .id = id
        }

        ' Passing tx runs the query inside the caller's transaction. SqlClient rejects commands on
        ' a connection with a pending transaction unless that transaction is attached.
        Return Await conn.QueryFirstOrDefaultAsync(Of LeverancierRij)(commandText, param, tx)

    End Function

#End Region

End Class
End Namespace
