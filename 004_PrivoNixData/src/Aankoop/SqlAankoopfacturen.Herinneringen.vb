' Builds the approval reminders for purchase invoices, checks whether a reminder is due, and
' records when one was sent. HerinneringenAsync runs one SQL batch: it filters open, unapproved
' invoices within the configured number of days, then pairs each invoice with its approvers. It
' then groups those pairs per approver into one mail each. All three methods read the approval
' settings or the stored send time through the shared `_db` connection factory.
Imports System.Data.Common
Imports System.Globalization
Imports PrivoNix.Aankoop
Imports PrivoNix.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Aankoop

    Partial Public Class SqlAankoopfacturen
        Implements IAankoopfacturen, IWeergavebron

        Public Async Function HerinneringenAsync() As Task(Of List(Of Herinnering)) Implements IAankoopfacturen.HerinneringenAsync
            Dim instellingen = Await GoedkeurInstellingenAsync()
            ' 1 for each active approver
            Dim goedkeurders = Await GoedkeurdersAsync()
            ' Approver names from SQL are matched regardless of case. ToDictionary throws if two
            ' approvers' names differ only in case.
            Dim lookup = goedkeurders.ToDictionary(Function(g) g.Naam, StringComparer.OrdinalIgnoreCase)

            Dim pending As List(Of (Naam As String, Id As Integer))
            Dim facturen As Dictionary(Of Integer, AankoopfactuurKort)

            Using conn = Await _db.OpenAsync()
                ' factuur belongs to approver
                ' - groups 1-3
                ' - not yet approved
                ' - not yet payed
                ' - not older than past x days
                Dim script = $"
SELECT f.* INTO #f FROM ({Basis(True)}) AS f
WHERE f.Betaald = 0 AND f.GoedgekeurdBetaling = 0 AND f.Wachtend <> N'' AND f.Datum >= DATEADD(day, -@dagen, CAST(GETDATE() AS date));
SELECT x.Naam, f.Id FROM #f AS f CROSS APPLY (VALUES (f.N1, f.W1), (f.N2, f.W2), (f.N3, f.W3)) AS x(Naam, W) WHERE x.W = 1;
SELECT * FROM #f;
DROP TABLE #f;"
                ' The temp table is filtered once, and two result sets are read from it. The reads
                ' below must follow the order of the SELECTs, and DROP returns no set. The timeout
                ' is 120 seconds.
                Using multi = Await conn.QueryMultipleAsync(New CommandDefinition(script, New With {.dagen = instellingen.MaxDagen}, commandTimeout:=120))
                    pending = (Await multi.ReadAsync(Of (Naam As String, Id As Integer))()).Select(Function(x) (x.Item1, x.Item2)).ToList
                    ' The factuur
                    facturen = (Await multi.ReadAsync(Of AankoopfactuurKort)()).ToDictionary(Function(f) f.Id)
                End Using
            End Using

            Dim herinneringen As New List(Of Herinnering)
            ' An invoice shows up in every approver slot whose W flag is 1. For example, invoice 7
            ' with W1=1 and W3=1 yields the pairs (N1,7) and (N3,7), so it lands in two mails.
            For Each gr In pending.GroupBy(Function(r) r.Naam, StringComparer.OrdinalIgnoreCase).OrderBy(Function(g) g.Key)
                Dim g As Goedkeurder = Nothing
                ' An approver who is not in the active list gets a mail with an empty Email.
                lookup.TryGetValue(gr.Key, g)
                Dim mail As New Herinnering With {.Naam = gr.Key, .Email = If(g?.Email, "")}
                ' Every Id comes from #f, so each lookup finds its invoice.
                mail.Facturen = (From id In gr Select facturen(id.Id)).OrderBy(Function(f) f.Datum).ToList
                MaakMail(mail)
                herinneringen.Add(mail)
            Next
            Return herinneringen
        End Function

        Public Async Function HerinneringNodigAsync(nu As Date) As Task(Of Boolean) Implements IAankoopfacturen.HerinneringNodigAsync
            Dim instel = Await GoedkeurInstellingenAsync()

            Return GoedkeurRegels.Nodig(instel, nu)
        End Function

        Public Async Function HerinneringVerstuurdAsync(nu As Date) As Task Implements IAankoopfacturen.HerinneringVerstuurdAsync
            Using conn = Await _db.OpenAsync()
                Dim trans As SqlTransaction = Nothing
                Try
                    trans = conn.BeginTransaction
                    ' The time is stored in invariant form to the minute, so seconds are dropped.
                    ' If ZetAsync throws, the transaction is disposed without Commit.
                    Await ZetAsync(conn, trans, "LaatstVerstuurd", nu.ToString("yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture))
                    trans.Commit()
                Finally
                    trans?.Dispose()
                End Try
            End Using
        End Function

    End Class

End Namespace
