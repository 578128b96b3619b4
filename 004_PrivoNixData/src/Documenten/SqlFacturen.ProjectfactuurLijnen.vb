' Writes the lines of a project invoice, closes the invoice by optionally rounding unit prices and
' storing new totals, and reads a project's invoicing plan, all through Dapper on the TALTENIX
' schema. The two private methods run on the caller's connection and transaction, so inserts and
' updates commit or roll back together. Closing rounds the stored lines before TotalenAsync is
' asked for that invoice's totals. FacturenplanAsync opens its own connection and uses no
' transaction.
Imports System.Threading
Imports PrivoNix.Documenten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten
    Partial Public Class SqlFacturen

        ''' <summary>
        ''' Inserts the given lines with sequence numbers 1, 2, 3… and returns those numbers. An
        ''' empty list inserts nothing and returns an empty list, but the defaults are still read.
        ''' </summary>
        Private Async Function ProjectfactuurLijnenAsync(conn As SqlConnection, tx As SqlTransaction, f As Projectfactuur, projectId As String, regels As List(Of Factuurregel)) As Task(Of List(Of Integer))

            ' With no defaults row for the project, this yields the default tuple: Rekening
            ' Nothing, Factureren False and zero for the integers. A line with no own account then
            ' gets NULL. So does an empty default account, through NULLIF.
            Dim standaardwaarden = Await conn.QuerySingleOrDefaultAsync(Of (Rekening As String, Factureren As Boolean, Prijstype As Integer, Fase As Integer, Validatie As Integer))(
                "SELECT TOP (1) ISNULL(account, N''), CAST(ISNULL(invoice, 0) AS bit), ISNULL(pricetype, 0), ISNULL(project_stage, 0), ISNULL(validationtype, 0)" & vbLf &
                "                 FROM TALTENIX.followup_cost_standardvalues WHERE project_id = @projectId", New With {.projectId = projectId}, tx)

            Dim nieuw As New List(Of Integer)

            Dim volgNr As Integer = 1

            For Each regel In regels

                ' Code, description and unit are cut to 50, 4000 and 10 characters. VAT comes from
                ' the invoice header. The invoice flag always comes from the project defaults,
                ' while account, price type, stage and validation take the line's value when it is
                ' set.
                Await conn.ExecuteAsync(
                    "
INSERT INTO TALTENIX.invoice_line (invoice_id, type, seq_nr, art_id, art_type, call_id, descr, quantity, unit, unit_price, costprice, catalog_price, discount,
    vat_code, vat_type, account, invoice, price_type, project_stage, validation_type, transfer_id, transfer_type, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@nummer, @soort, @seq, @ArtikelId, @ArtikelType, LEFT(@Code, 50), LEFT(@Omschrijving, 4000), @Aantal, LEFT(@Eenheid, 10), @Prijs, @Kostprijs, 0, 0,
    @BtwCode, @BtwType, NULLIF(@rekening, N''), @factureren, @prijstype, @fase, @validatie, N'', 0, GETDATE(), @wie, GETDATE(), @wie)",
                    New With {.Nummer = f.Nummer, .Soort = f.Soort, .seq = volgNr, .ArtikelId = regel.ArtikelId, .ArtikelType = regel.ArtikelType, .Code = regel.Code, .Omschrijving = regel.Omschrijving, .Aantal = regel.Aantal,
                      .Eenheid = regel.Eenheid, .Prijs = regel.Prijs, .Kostprijs = regel.Kostprijs, .BtwCode = f.Kop.BtwCode, .BtwType = f.Kop.BtwType,
                      .rekening = If(regel.Rekening, standaardwaarden.Rekening), .factureren = standaardwaarden.Factureren, .prijstype = If(regel.Prijstype, standaardwaarden.Prijstype),
                      .fase = If(regel.Fase, standaardwaarden.Fase), .validatie = If(regel.Validatie, standaardwaarden.Validatie), .wie = _db.Gebruiker}, tx)

                nieuw.Add(volgNr)

                volgNr += 1

            Next

            Return nieuw

        End Function

        Private Async Function ProjectfactuurAfsluitenAsync(conn As SqlConnection, tx As SqlTransaction, f As Projectfactuur) As Task

            ' QuerySingleAsync throws when the system table has no row, so closing needs that row.
            Dim systeem = Await conn.QuerySingleAsync(Of (FlRoundTo2Decimals As Boolean, DtInvoiceRoundTo2Decimals As DateTime?))(
                "SELECT TOP (1) CAST(ISNULL(fl_invoice_roundTo2Decimals, 0) AS bit), dt_invoice_roundTo2Decimals FROM TALTENIX.[system]",
                transaction:=tx)

            ' Rounding applies when the flag is on and there is either no start date or the
            ' invoice date is on or after it. Only the start's date part is compared, so a start
            ' later on the same day still counts.
            Dim afronden As Boolean = systeem.FlRoundTo2Decimals AndAlso
                (Not systeem.DtInvoiceRoundTo2Decimals.HasValue OrElse f.Datum >= systeem.DtInvoiceRoundTo2Decimals.Value.Date)

            If afronden Then
                Await conn.ExecuteAsync(
                    "UPDATE TALTENIX.invoice_line SET unit_price = ROUND(unit_price, 2) WHERE invoice_id = @Nummer AND type = @Soort",
                    New With {.Nummer = f.Nummer, .Soort = f.Soort}, tx)
            End If

            ' The rounding choice is passed on, and Item1 and Item2 are stored as the
            ' VAT-exclusive and VAT-inclusive totals.
            Dim totalen = Await TotalenAsync(conn, tx, f.Nummer, f.Soort, afronden)

            Await conn.ExecuteAsync(
                "UPDATE TALTENIX.invoice SET total_price_vat_excl = @Excl, total_price = @Incl WHERE id = @Nummer AND type = @Soort",
                New With {.Excl = totalen.Item1, .Incl = totalen.Item2, .Nummer = f.Nummer, .Soort = f.Soort}, tx)

        End Function

        Public Async Function FacturenplanAsync(projectId As String) As Task(Of Facturenplan) Implements IFacturen.FacturenplanAsync

            Using conn = Await _db.OpenAsync(CancellationToken.None)

                ' VoorschotFactuur stays empty unless the advance is marked transferred.
                ' OffertesTotaal is 0 when no estimates are linked.
                Dim plan = Await conn.QuerySingleOrDefaultAsync(Of Facturenplan)(
                    "
SELECT p.id AS ProjectId, ISNULL(p.descr, N'') AS ProjectNaam, ISNULL(r.name, N'') AS Klant, ISNULL(p.contract_price, 0) AS BedragBestelling,
       CAST(ISNULL(p.fl_advance, 0) AS bit) AS MetVoorschot, ISNULL(p.advance, 0) AS Voorschot,
       CASE WHEN ISNULL(p.fl_advance_transfered, 0) <> 0 THEN LTRIM(ISNULL(p.advance_transfer_id, N'')) ELSE N'' END AS VoorschotFactuur,
       CAST(ISNULL(p.fl_advance_deducted, 0) AS bit) AS VoorschotVerrekend, CAST(ISNULL(p.fl_subinvoice, 0) AS bit) AS Deelfacturen,
       (SELECT ISNULL(SUM(ISNULL(e.total_price, 0)), 0) FROM TALTENIX.project_estimates AS pe JOIN TALTENIX.estimate AS e ON e.id = pe.estimate_id
        WHERE pe.project_id = p.id) AS OffertesTotaal
FROM TALTENIX.project AS p LEFT JOIN TALTENIX.relation AS r ON r.id = p.relation_id WHERE p.id = @projectId", New With {.projectId = projectId})

                ' An unknown project returns Nothing without reading plan lines.
                If plan Is Nothing Then Return Nothing

                ' Lines come back in seq_nr order, and the list is empty when the project has
                ' none.
                plan.Lijnen = Enumerable.ToList(Await conn.QueryAsync(Of Planlijn)(
                    "
SELECT seq_nr AS Volgnr, ISNULL(name, N'') AS Omschrijving, date_invoice AS Datum, ISNULL(percentage, 0) AS Percentage, ISNULL(amount, 0) AS Bedrag,
       CAST(ISNULL(fl_transfered, 0) AS bit) AS Gefactureerd, LTRIM(ISNULL(transfer_id, N'')) AS Factuur
FROM TALTENIX.project_subinvoices WHERE project_id = @projectId ORDER BY seq_nr", New With {.projectId = projectId}))

                Return plan

            End Using

        End Function

    End Class

End Namespace
