' Lists, previews and bills maintenance contracts against the shared database connection factory
' _db. WeergaveAsync pages contracts for a list view, TeFacturerenAsync previews open invoice
' lines with the amount each would bill or the reason it is withheld, and FacturerenAsync bills a
' chosen set of lines one by one. The preview leans on Bedrag, EchteDatum and SWaardenAsync for
' amounts; billing leans on FactuurAsync.
Imports System.Data.Common
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Onderhoud

Namespace Onderhoud
Partial Public Class SqlOnderhoud
    Implements PrivoNix.Lijsten.IWeergavebron, IOnderhoud

    ''' <summary>
    ''' Haal een pagina onderhoudscontracten op, nieuwste eerst.
    ''' </summary>
    Public Async Function WeergaveAsync(kolommen As IList(Of String), vanaf As Date?, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of PrivoNix.Lijsten.WeergaveData) Implements PrivoNix.Lijsten.IWeergavebron.WeergaveAsync
        ' The connection is opened per call and disposed once the page is loaded.
        Using bron = Await _db.OpenAsync(annuleer)
            ' Contract type and route labels come from the code table under codes 48 and 78. The
            ' LEFT JOINs keep contracts that have no matching label. Rows are dated by the
            ' contract date, or by the creation time when that is null.
            Return Await Lijsten.SqlWeergave.LaadAsync(
                bron,
                WeergaveCatalogus(),
                kolommen,
                "m.id",
                $"FROM TALTENIX.maintenance AS m LEFT JOIN {_db.Sys}code AS t ON t.code = 48 AND t.value = m.contract_type LEFT JOIN {_db.Sys}code AS rc ON rc.code = 78 AND rc.value = m.route",
                "",
                "COALESCE(m.[date], m.ts_crea)",
                "m.ts_crea DESC, m.id DESC",
                vanaf, maximum, annuleer
            )
        End Using
    End Function

    Public Async Function TeFacturerenAsync(totEnMet As Date) As Task(Of List(Of OnderhoudFactuur)) Implements IOnderhoud.TeFacturerenAsync
        Using bron = Await _db.OpenAsync()
            ' Verzamel de niet overgedragen factuurregels van actieve contracten
            ' tot en met de gegeven datum.
            Dim rijen = (Await bron.QueryAsync(Of (contractId As String, datum As Date, bedrag As Double,
                                                  klant As String, omschrijving As String, indexeren As Boolean,
                                                  startdatum As Date?, geblokkeerd As Boolean, opgezegd As Date?)) _
                    ($"
SELECT i.contract_id, i.[date], ISNULL(i.total_price_vat_excl, 0), ISNULL(m.rel_name, N''), ISNULL(m.invoice_descr, N''), CAST(ISNULL(m.fl_index, 0) AS bit),
       m.[date], CAST(ISNULL(m.fl_blocked, 0) AS bit), {OpgezegdSql}
FROM TALTENIX.maintenance_invoices AS i JOIN TALTENIX.maintenance AS m ON m.id = i.contract_id
WHERE ISNULL(i.fl_transfered, 0) = 0 AND i.[date] <= @tot AND ISNULL(m.fl_active, 0) = 1
ORDER BY i.[date], m.rel_name",
                     New With {.tot = totEnMet.Date})).ToList()
            ' With no index row, QueryFirstOrDefaultAsync yields (0, 0).
            Dim indexen = Await bron.QueryFirstOrDefaultAsync(Of (Double, Double)) _
                    ("SELECT TOP 1 ISNULL(a, 0), ISNULL(b, 0) FROM TALTENIX.maintenance_indexes")
            ' The S-value table is only read when at least one row is indexed.
            Dim sWaarden = If(rijen.Any(Function(r) r.indexeren), Await SWaardenAsync(bron, Nothing), New Dictionary(Of Date, Double)())
            Dim lijst = New List(Of OnderhoudFactuur)
            For Each r In rijen
                Dim f = New OnderhoudFactuur With {
                    .ContractId = r.contractId,
                    .Datum = r.datum,
                    .Bedrag = r.bedrag,
                    .Klant = r.klant,
                    .Omschrijving = r.omschrijving,
                    .Indexeren = r.indexeren}
                ' Blocked and cancelled lines keep the default TeFactureren and only get a remark.
                If r.geblokkeerd Then
                    f.Opmerking = "contract geblokkeerd"
                ElseIf r.opgezegd.HasValue AndAlso r.datum >= r.opgezegd.Value.Date Then
                    f.Opmerking = $"contract opgezegd op {r.opgezegd.Value:dd/MM/yyyy}"
                Else
                    Dim b = Bedrag(r.bedrag, r.indexeren, EchteDatum(r.startdatum), r.datum, indexen, sWaarden)
                    f.TeFactureren = b.Item1
                    f.Opmerking = b.Item2
                End If
                lijst.Add(f)
            Next
            Return lijst
        End Using
    End Function

    Public Async Function FacturerenAsync(
            rijen As IEnumerable(Of (Contract As String, Datum As Date))) As Task(Of OnderhoudFacturatie) Implements IOnderhoud.FacturerenAsync
        Dim result As New OnderhoudFacturatie()
        For Each r In rijen
            Try
                ' The time of day is dropped before billing. A non-empty third item is treated as
                ' the reason to skip the line.
                Dim f = Await FactuurAsync(r.Contract, r.datum.Date)
                If f.Item3 <> "" Then
                    result.Overgeslagen.Add((r.Contract, r.datum, f.Item3))
                Else
                    result.Facturen.Add((r.Contract, r.datum, f.Item1, f.Item2))
                End If
            Catch ex As Exception
                ' Each failure is caught per line, so it is recorded as skipped and the remaining
                ' lines are still billed.
                result.Overgeslagen.Add((r.Contract, r.datum, ex.Message))
            End Try
        Next
        Return result
    End Function

End Class
End Namespace
