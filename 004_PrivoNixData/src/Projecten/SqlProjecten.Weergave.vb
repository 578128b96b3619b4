Imports System.Threading
Imports PrivoNix.Data.Lijsten
Imports PrivoNix.Lijsten
Imports PrivoNix.Projecten
Imports Dapper

Namespace Projecten
Partial Public Class SqlProjecten : Implements IProjecten, IWeergavebron

    ''' <summary>
    ''' Failure is reported through the returned text rather than an exception, so callers must
    ''' check for an empty string. The WHERE clause uses the same test as the Handmatig flag that
    ''' KostenAsync computes, so a line shown there as manual is one this method can remove.
    ''' </summary>
    Public Async Function KostVerwijderenAsync(id As String, kostId As Integer) As Task(Of String) Implements IProjecten.KostVerwijderenAsync
        Using conn As Microsoft.Data.SqlClient.SqlConnection = Await _db.OpenAsync()

            ' Only removes a hand-entered line (source 1, NULL counts as 0) of this project that
            ' has no transfer invoice and is not booked to stock; any other line matches no row.
            Dim rijen = Await conn.ExecuteAsync("
DELETE FROM TALTENIX.followup_cost
WHERE id = @kostId AND project_id = @id AND ISNULL(source, 0) = @bron AND ISNULL(transfer_invoice_id, N'') = N'' AND ISNULL(stock_booked, 0) = 0",
  New With {.kostId = kostId, .id = id, .bron = Global.PrivoNix.Voorraad.VoorraadBron.Handmatig})

            ' An empty string means success; zero rows returns the message instead.
            If rijen = 1 Then
                Return ""
            Else
                ' Zero matched rows lead here whether the line does not exist, belongs to another
                ' project or is not manual. The message does not say which.
                Return "Enkel een kostlijn die met de hand ingegeven werd en nog niet gefactureerd is, kan hier weg."
            End If
        End Using
    End Function

    ''' <summary>
    ''' Each text expression is wrapped in ISNULL, so it never returns NULL, and each flag is cast
    ''' to bit for the JaNee kind. The first six entries pass True as the fifth argument and the
    ''' rest pass False. Budget is the only entry that sets the eighth argument. It adds the four
    ''' budget columns with missing parts as 0, so material 100, equipment NULL, subcontract 50 and
    ''' extra 0 give 150.
    ''' </summary>
    Private Function WeergaveCatalogus() As List(Of WeergaveSql)
        ' The expressions may refer to p. (project), r. (customer) and cs. (status code 50), as in WeergaveAsync.
        Return SqlWeergave.Zichtbaar(New List(Of WeergaveSql) From {
            New WeergaveSql("Nummer", "Nummer", WeergaveSoort.Tekst, "p.id", True, 110, "", False, False),
            New WeergaveSql("Omschrijving", "Omschrijving", WeergaveSoort.Tekst, "ISNULL(p.descr, N'')", True, 220, "", False, False),
            New WeergaveSql("Klant", "Klant", WeergaveSoort.Tekst, "ISNULL(COALESCE(r.name, p.name), N'')", True, 200, "", False, False),
            New WeergaveSql("Status", "Status", WeergaveSoort.Tekst, "ISNULL(cs.descr_l1, N'')", True, 130, "", False, False),
            New WeergaveSql("Datum", "Datum", WeergaveSoort.Datum, "CAST(p.[date] AS date)", True, 100, "", False, False),
            New WeergaveSql("Actief", "Actief", WeergaveSoort.JaNee, "CAST(ISNULL(p.fl_active, 0) AS bit)", True, 80, "", False, False),
            New WeergaveSql("Klantnummer", "Klantnummer", WeergaveSoort.Tekst, "ISNULL(r.ref, N'')", False, 120, "", False, False),
            New WeergaveSql("Gemeente", "Gemeente klant", WeergaveSoort.Tekst, "ISNULL(r.city, N'')", False, 130, "", False, False),
            New WeergaveSql("Dossier", "Dossier", WeergaveSoort.Tekst, "ISNULL(p.dossier, N'')", False, 100, "", False, False),
            New WeergaveSql("RefKlant", "Referentie klant", WeergaveSoort.Tekst, "ISNULL(p.ref_cust, N'')", False, 150, "", False, False),
            New WeergaveSql("Ref", "Referentie", WeergaveSoort.Tekst, "ISNULL(p.ref, N'')", False, 120, "", False, False),
            New WeergaveSql("Start", "Start", WeergaveSoort.Datum, "CAST(p.date_start AS date)", False, 100, "", False, False),
            New WeergaveSql("Einde", "Einde", WeergaveSoort.Datum, "CAST(p.date_end AS date)", False, 100, "", False, False),
            New WeergaveSql("Vergrendeld", "Vergrendeld", WeergaveSoort.JaNee, "CAST(ISNULL(p.fl_locked, 0) AS bit)", False, 100, "", False, False),
            New WeergaveSql("Budget", "Budget", WeergaveSoort.Bedrag, "ISNULL(p.budget_material, 0) + ISNULL(p.budget_equipment, 0) + ISNULL(p.budget_subcontract, 0) + ISNULL(p.budget_extra_cost, 0)", False, 120, "", True, False),
            New WeergaveSql("GemaaktOp", "Gemaakt op", WeergaveSoort.DatumTijd, "p.ts_crea", False, 140, "", False, False),
            New WeergaveSql("GewijzigdOp", "Gewijzigd op", WeergaveSoort.DatumTijd, "p.ts_modif", False, 140, "", False, False)
        }, _db)
    End Function

    ''' <summary>
    ''' The catalogue is rebuilt on every call, and kolommen picks from it by key. The LEFT JOINs
    ''' keep projects that have no customer or status, and those columns then come back empty
    ''' through ISNULL. The date expression passed here is the same fallback used in the ordering.
    ''' The key column is p.id and the filter argument is empty.
    ''' </summary>
    Public Async Function WeergaveAsync(kolommen As IList(Of String), vanaf As Date?, maximum As Integer, Optional annuleer As CancellationToken = Nothing) As Task(Of WeergaveData) Implements IWeergavebron.WeergaveAsync
        ' LaadAsync is awaited inside the Using block, so the connection stays open until the data
        ' has been read and is disposed afterwards.
        Using conn As Microsoft.Data.SqlClient.SqlConnection = Await _db.OpenAsync(annuleer)
            ' Projects without a date fall back to their creation time; newest come first, with
            ' p.id breaking ties.
            Return Await SqlWeergave.LaadAsync(
                conn,
                WeergaveCatalogus(),
                kolommen,
                "p.id",
                $"FROM TALTENIX.project AS p LEFT JOIN TALTENIX.relation AS r ON r.id = p.relation_id LEFT JOIN {_db.Sys}code AS cs ON cs.code = 50 AND cs.value = p.state",
                "",
                "COALESCE(p.[date], p.ts_crea)",
                "COALESCE(p.[date], p.ts_crea) DESC, p.id DESC",
                vanaf,
                maximum,
                annuleer)
        End Using
    End Function

    ''' <summary>
    ''' _laatste is the same list instance that AllesAsync returned, so callers of both methods
    ''' share one list.
    ''' </summary>
    Public Async Function RecentAsync(Optional maxMinuten As Integer = 10) As Task(Of List(Of ProjectKort)) Implements IProjecten.RecentAsync
        ' The cached list is reused only while it is at most maxMinutes old; otherwise everything
        ' is reloaded.
        If _laatste IsNot Nothing AndAlso (DateTime.Now - _laatsteOp).TotalMinutes <= maxMinuten Then
            ' With the default of 10, a load made 9.5 minutes ago is returned as is, and one made
            ' 10.5 minutes ago triggers a reload. With 0, any time that has passed at all forces a
            ' reload.
            Return _laatste
        End If
        ' This runs both passes again and refreshes _koppeling, _laatste and _laatsteOp. No
        ' cancellation token is passed through.
        Return Await AllesAsync()
    End Function

End Class
End Namespace
