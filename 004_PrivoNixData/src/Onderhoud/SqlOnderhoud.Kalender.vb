' Maintains a maintenance contract's calendar of planned invoices or service visits, and builds a
' contract's address text. KalenderAanvullenAsync reads the contract header in one transaction and
' checks that it can be used. It then steps past the schedule dates up to the latest existing row
' and inserts one row per later date before the end of the duration, taking every date from
' OnderhoudIndexatie.Datum(basis, perjaar, n). VerwijderGeplandAsync deletes rows from a given day
' on that are not transferred or not linked to a work document, so a later fill resumes after the
' latest remaining row.
Imports PrivoNix.Lijsten
Imports PrivoNix.Onderhoud
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Onderhoud
Partial Public Class SqlOnderhoud : Implements IWeergavebron, IOnderhoud

    ''' <summary>Naam, straat, postcode+" "+gemeente en eventueel extra van het leveringsadres van het
    ''' onderhoudcontract, anders van de relatie. Lege regels vallen weg; de regels staan onder elkaar.</summary>
    Private Shared Async Function AdresAsync(conn As SqlConnection, tx As SqlTransaction,
                                              c As Onderhoudscontract) As Task(Of String)
        ' Standaard het adres van de relatie; een gekozen leveringsadres krijgt daar voorrang op.
        Dim naam = c.Naam, straat = c.Straat, postcode = c.Postcode, gemeente = c.Gemeente, extra = ""
        ' A sequence number of 0 means no delivery address is chosen, so the query runs only for a
        ' real choice.
        If c.LeveringsadresVolgnr <> 0 Then
            Dim d = Await conn.QuerySingleOrDefaultAsync(Of (String, String, String, String, String)) _
                        ("SELECT ISNULL(name, N''), ISNULL(street, N''), ISNULL(zipcode, N''), ISNULL(city, N''), ISNULL(extra, N'')
                     FROM TALTENIX.relation_delivery WHERE relation_id = @RelatieId AND seq_nr = @LeveringsadresVolgnr",
                        New With {c.RelatieId, c.LeveringsadresVolgnr}, tx)
            ' When no row matches, QuerySingleOrDefaultAsync returns a default tuple whose items
            ' are Nothing, and the relation's address stays in use; ISNULL makes every found
            ' column non-null.
            If d.Item1 IsNot Nothing Then
                naam = d.Item1
                straat = d.Item2
                postcode = d.Item3
                gemeente = d.Item4
                extra = d.Item5
            End If
        End If
        ' Een postcode die met twee letters begint (bv. "BE2300") verliest die twee letters,
        ' zodat bv. "2300 Turnhout" overblijft.
        If postcode.Length > 2 AndAlso Char.IsLetter(postcode(0)) AndAlso Char.IsLetter(postcode(1)) Then
            postcode = postcode.Substring(2)
        End If
        ' Trim drops the lone space when postcode or municipality is empty, and empty parts
        ' disappear; with no extra line the result is three lines.
        Return String.Join(vbCrLf, {naam, straat, (postcode & " " & gemeente).Trim(), extra}.
            Where(Function(x) x <> ""))
    End Function

    ''' <summary>Vult de kalender met facturen (<paramref name="facturen"/>) of servicebeurten aan tot het
    ''' einde van de duurtijd. Geeft (aantal toegevoegd, eventuele foutmelding).</summary>
    Public Async Function KalenderAanvullenAsync(ByVal id As String, ByVal facturen As Boolean) As Task(Of (Geplaatst As Integer, Fout As String)) Implements IOnderhoud.KalenderAanvullenAsync
        Using conn = Await _db.OpenAsync()
            Using tx = conn.BeginTransaction()
                ' Every early return leaves the transaction uncommitted, and nothing has been
                ' written by then.
                Dim kop = Await conn.QuerySingleOrDefaultAsync(Of KopRij)(KopSelect, New With {.id = id}, tx)
                If kop Is Nothing Then Return (0, "Het contract bestaat niet.")
                If Not kop.fl_active Then Return (0, "Het contract is passief.")
                If kop.fl_blocked Then Return (0, "Het contract is geblokkeerd.")
                ' A cancellation date blocks the contract only together with a reason or an
                ' inactive flag.
                If EchteDatum(kop.date_canceled).HasValue AndAlso (kop.cancel_reason <> "" OrElse Not kop.fl_active) Then Return (0, "Het contract is opgezegd.")
                Dim perjaar = If(facturen, kop.invoices, kop.times_a_year)
                If perjaar <= 0 Then Return (0, If(facturen, "Vul eerst het aantal facturen per jaar in.", "Vul eerst het aantal beurten per jaar in."))
                If kop.duration <= 0 Then Return (0, "Vul eerst de duurtijd (jaren) in.")
                ' Invoices count from the invoice date and services from the start date; when
                ' EchteDatum gives no value, today is used.
                Dim basis = If(EchteDatum(If(facturen, kop.date_invoice, kop.date_start)), Date.Today).Date
                Dim tabel = If(facturen, "maintenance_invoices", "maintenance_services")
                ' The table name comes from the two literals above, never from input.
                Dim laatste = Await conn.ExecuteScalarAsync(Of Date?)(
                    $"SELECT MAX([date]) FROM TALTENIX.{tabel} WHERE contract_id = @id", New With {.id = id}, tx)
                ' The end is exclusive: a base date of 1/1/2024 with a duration of 3 gives
                ' 1/1/2027, and only earlier dates are added.
                Dim eind = basis.AddYears(kop.duration)
                Dim k = 0, n = 0, vorigeDatum = basis
                If laatste.HasValue Then
                    ' Advances n to the first schedule date after the latest existing row; the cap
                    ' of 5000 steps bounds this loop.
                    While vorigeDatum <= laatste.Value.Date AndAlso n < 5000
                        n += 1 : vorigeDatum = OnderhoudIndexatie.Datum(basis, perjaar, n)
                    End While
                End If
                ' With no existing rows, n is 0 and the base date itself is the first date
                ' inserted; at most 2000 dates are handled per call.
                While vorigeDatum < eind AndAlso k < 2000
                    If facturen Then
                        ' The IF NOT EXISTS guard keeps a single row per contract and date; the
                        ' amount is rounded to 2 decimals.
                        Await conn.ExecuteAsync("
IF NOT EXISTS (SELECT 1 FROM TALTENIX.maintenance_invoices WHERE contract_id = @id AND [date] = @d)
INSERT INTO TALTENIX.maintenance_invoices (contract_id, [date], total_price_vat_excl, fl_transfered, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@id, @d, @bedrag, 0, GETDATE(), @wie, GETDATE(), @wie)",
                            New With {.id = id, .d = vorigeDatum, .bedrag = Math.Round(kop.invoice_amount, 2), .wie = Wie}, tx)
                    Else
                        Await conn.ExecuteAsync("
IF NOT EXISTS (SELECT 1 FROM TALTENIX.maintenance_services WHERE contract_id = @id AND [date] = @d)
INSERT INTO TALTENIX.maintenance_services (contract_id, [date], ts_crea, user_crea, ts_modif, user_modif) VALUES (@id, @d, GETDATE(), @wie, GETDATE(), @wie)",
                            New With {.id = id, .d = vorigeDatum, .wie = Wie}, tx)
                    End If
                    ' k counts every date handled, including those the guard skipped.
                    k += 1 : n += 1 : vorigeDatum = OnderhoudIndexatie.Datum(basis, perjaar, n)
                End While
                ' All inserts become visible together, or none if an exception occurs before this
                ' point.
                tx.Commit()
                ' A count of 0 means the calendar already reached the end, so the message explains
                ' why nothing was added.
                Return (k, If(k = 0, $"De kalender loopt al tot het einde van de duurtijd ({eind:dd/MM/yyyy}).", ""))
            End Using
        End Using
    End Function

    ''' <summary>Verwijdert de geplande facturen (nog niet overgedragen) of beurten (zonder werkbon) van het
    ''' contract vanaf (en inclusief) <paramref name="vanaf"/>. Geeft het aantal verwijderde rijen.</summary>
    Public Async Function VerwijderGeplandAsync(ByVal id As String, ByVal facturen As Boolean, ByVal vanaf As Date) As Task(Of Integer) Implements IOnderhoud.VerwijderGeplandAsync
        Using conn = Await _db.OpenAsync()
            If facturen Then
                ' Using vanaf.Date includes the whole starting day; a NULL transfer flag counts as
                ' not transferred.
                Return Await conn.ExecuteAsync(
                    "DELETE FROM TALTENIX.maintenance_invoices WHERE contract_id = @id AND [date] >= @vanaf AND ISNULL(fl_transfered, 0) = 0",
                    New With {.id = id, .vanaf = vanaf.Date})
            Else
                ' A service visit whose work document is NULL or empty counts as unlinked and is
                ' deleted.
                Return Await conn.ExecuteAsync(
                    "DELETE FROM TALTENIX.maintenance_services WHERE contract_id = @id AND [date] >= @vanaf AND ISNULL(workdoc_id, N'') = N''",
                    New With {.id = id, .vanaf = vanaf.Date})
            End If
        End Using
    End Function

End Class
End Namespace
