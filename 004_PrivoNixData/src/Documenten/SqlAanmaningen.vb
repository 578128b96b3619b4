' Reads and writes dunning data for overdue invoices in the TALTENIX database through Dapper.
' Global terms, penalties and documents live in one row of invoice_overdue_docs, the automatic-run
' settings live as key/value rows in settings, and each invoice keeps its reminder level and a
' follow-up log. LijstAsync first loads the global settings through InstellingenAsync, then
' queries overdue invoices and groups them per customer, deriving the next level and the remaining
' waiting days from the terms. VerstuurdAsync writes the level and date that LijstAsync later
' reads back as Niveau and LaatsteAanmaning. Each write uses its own connection and transaction,
' and a failure before Commit leaves no partial changes because the transaction is disposed
' uncommitted.
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports System.Globalization
Imports PrivoNix.Documenten

Namespace Documenten

    Public Class SqlAanmaningen
        Implements IAanmaningen

        ''' <summary>
        ''' Supplies the connections and the user name (Gebruiker) written into the audit columns.
        ''' </summary>
        Private ReadOnly _db As TaltenixDatabase

        ' Sleutelprefix van de settings voor de automatische aanmaning.
        Private Const AutoSleutel As String = "PrivoNix\Aanmaningen\Auto\"

        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub

        ' Doc-kolom per taal/niveau.
        Private Shared Function DocKolom(taal As Integer, niveau As Integer) As String
            ' Maps a language index from 0 to 3 onto a column infix, so DocKolom(0, 2) gives
            ' doc_overdue_2 and DocKolom(2, 2) gives doc_overdue_d_2; a taal outside 0 to 3 throws
            ' IndexOutOfRangeException.
            Return "doc_overdue_" & {"", "fr_", "d_", "en_"}(taal) & niveau.ToString()
        End Function

        ' Per-factuur rij uit de vervallen-facturenquery, voor groeperen per klant; plat
        ' gemaakt zodat Dapper de kolomaliassen rechtstreeks kan binden.
        Private Class Rij
            Public Property RelatieId As Integer
            Public Property Klant As String = ""
            Public Property Email As String = ""
            Public Property Contactpersoon As String = ""
            Public Property Taal As Integer
            Public Property Nummer As String = ""
            Public Property Soort As Integer
            ''' <summary>
            ''' Nullable so that NULL dates from the CAST expressions bind without error.
            ''' </summary>
            Public Property Datum As Date?
            Public Property Vervaldag As Date?
            Public Property Referentie As String = ""
            ''' <summary>
            ''' Signed amount: the query negates it for invoice type 2, so those rows reduce a
            ''' customer's total.
            ''' </summary>
            Public Property Open As Double
            Public Property Niveau As Integer
            Public Property LaatsteAanmaning As Date?
        End Class

        ' Schrijft de automatische-aanmaning-instellingen naar TALTENIX.settings (één rij per veld,
        ' de sleutel is AutoSleutel gevolgd door de veldnaam). LaatstUitgevoerd wordt hier niet
        ' meegezet en dus niet overschreven.
        Public Async Function BewaarAutomatischAsync(i As AanmaningAutomatisch) As Task Implements IAanmaningen.BewaarAutomatischAsync
            Using conn = Await _db.OpenAsync()
                Using tx = conn.BeginTransaction()
                    ' All values are stored as text. Booleans become "1" or "0", and MinBedrag
                    ' uses the invariant culture so AutomatischAsync can parse it back the same
                    ' way. Uitgesloten is sorted and comma-joined, so {7, 3} is stored as "3,7"
                    ' and an empty set as an empty string.
                    Dim waarden = {
                        ("Aan", If(i.Aan, "1", "0")),
                        ("Frequentie", i.Frequentie.ToString()),
                        ("Weekdag", i.Weekdag.ToString()),
                        ("MaxNiveau", i.MaxNiveau.ToString()),
                        ("MinBedrag", i.MinBedrag.ToString(CultureInfo.InvariantCulture)),
                        ("Bijlagen", If(i.Bijlagen, "1", "0")),
                        ("MaxPerRun", i.MaxPerRun.ToString()),
                        ("Uitgesloten", String.Join(",", i.Uitgesloten.OrderBy(Function(x) x))),
                        ("Rapport", i.Rapport.Trim()),
                        ("TestAdres", i.TestAdres.Trim())}
                    For Each w In waarden
                        ' Awaited one at a time, because all statements share one connection and
                        ' transaction.
                        Await ZetAsync(conn, tx, w.Item1, w.Item2)
                    Next
                    ' Commits only after all ten keys are written, so a reader never sees a
                    ' half-saved set.
                    tx.Commit()
                End Using
            End Using
        End Function

        Private Async Function ZetAsync(conn As SqlConnection, tx As SqlTransaction, naam As String, waarde As String) As Task
            ' Upsert keyed on prefix plus field name. The UPDLOCK/HOLDLOCK on the existence check
            ' keeps the key locked until commit, so two concurrent saves cannot both take the
            ' INSERT branch. ts_crea and user_crea are only set when the row is created.
            Await conn.ExecuteAsync("
IF EXISTS (SELECT 1 FROM TALTENIX.settings WITH (UPDLOCK, HOLDLOCK) WHERE setting_key = @sleutel)
    UPDATE TALTENIX.settings SET setting_value = @waarde, ts_modif = GETDATE(), user_modif = @wie WHERE setting_key = @sleutel
ELSE
    INSERT INTO TALTENIX.settings (setting_key, setting_value, ts_crea, user_crea, ts_modif, user_modif) VALUES (@sleutel, @waarde, GETDATE(), @wie, GETDATE(), @wie)",
                New With {.sleutel = AutoSleutel & naam, waarde, .wie = _db.Gebruiker}, tx)
        End Function

        ' Markeert de automatische aanmaning als uitgevoerd: update setting LaatstUitgevoerd.
        Public Async Function AutomatischUitgevoerdAsync(nu As Date) As Task Implements IAanmaningen.AutomatischUitgevoerdAsync
            Using conn = Await _db.OpenAsync()
                Using tx = conn.BeginTransaction()
                    ' Minute precision in this exact format, which is the only one
                    ' AutomatischAsync's TryParseExact accepts.
                    Await ZetAsync(conn, tx, "LaatstUitgevoerd", nu.ToString("yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture))
                    tx.Commit()
                End Using
            End Using
        End Function

        ' Registreert een verstuurde aanmaning voor elke factuur, in één transactie voor alle facturen.
        ' Per factuur: afdrukdatum en aantal verstuurde aanmaningen bijwerken en een opvolgingsregel
        ' "AANMANING <niveau> verstuurd." toevoegen.
        Public Async Function VerstuurdAsync(facturen As IEnumerable(Of (Nummer As String, Soort As FactuurSoort)), niveau As Integer) As Task Implements IAanmaningen.VerstuurdAsync
            Using conn = Await _db.OpenAsync()
                Using tx = conn.BeginTransaction()
                    ' An empty sequence runs no statements and commits an empty transaction.
                    For Each f In facturen
                        ' count_reminders_sent is set to niveau, not incremented, and print_date
                        ' becomes today, which LijstAsync reads as the last reminder date. seq_nr
                        ' is the current maximum plus 1 under a held lock, so the first follow-up
                        ' gets 1 and concurrent senders cannot share a number. The remark is cut
                        ' to 50 characters.
                        Await conn.ExecuteAsync("
UPDATE TALTENIX.invoice SET print_date = CAST(GETDATE() AS date), count_reminders_sent = @niveau, ts_modif = GETDATE(), user_modif = @gebruiker
WHERE id = @nummer AND type = @soort;
INSERT INTO TALTENIX.invoice_followup (document, invoice_id, type, seq_nr, [date], remark, ts_crea, user_crea, ts_modif, user_modif)
SELECT 0, @nummer, @soort, ISNULL(MAX(seq_nr), 0) + 1, CAST(GETDATE() AS date), LEFT(@tekst, 50), GETDATE(), @gebruiker, GETDATE(), @gebruiker
FROM TALTENIX.invoice_followup WITH (UPDLOCK, HOLDLOCK) WHERE document = 0 AND invoice_id = @nummer AND type = @soort;",
                            New With {.nummer = f.Nummer, .soort = CInt(f.Soort), .niveau = niveau, .tekst = $"AANMANING {niveau} verstuurd.", .gebruiker = _db.Gebruiker}, tx)
                    Next
                    tx.Commit()
                End Using
            End Using
        End Function

        ' Leest de globale aanmaning-instellingen uit TALTENIX.invoice_overdue_docs: één rij met termijnen
        ' (term_overdue_n), intresten (penalty_n) en, per taal/niveau, de documenten.
        ' Geen rij: leeg maar geldig exemplaar.
        Public Async Function InstellingenAsync() As Task(Of AanmaningInstellingen) Implements IAanmaningen.InstellingenAsync
            Using conn = Await _db.OpenAsync()
                ' An untyped Dapper query returns rows that implement IDictionary(Of String,
                ' Object), so columns can be looked up by name below.
                Dim rij = CType(Await conn.QueryFirstOrDefaultAsync("SELECT TOP (1) * FROM TALTENIX.invoice_overdue_docs", Nothing), IDictionary(Of String, Object))
                Dim i As New AanmaningInstellingen
                If rij Is Nothing Then Return i
                i.Bestaat = True
                ' Levels 1 to 5 map to array index 0 to 4; a missing or NULL column leaves the
                ' value the new instance already holds.
                For n = 1 To 5
                    Dim v1 As Object = Nothing
                    Dim v2 As Object = Nothing
                    If rij.TryGetValue("term_overdue_" & n.ToString(), v1) AndAlso v1 IsNot Nothing AndAlso Not IsDBNull(v1) Then
                        i.Termijnen(n - 1) = Convert.ToInt32(v1)
                    End If
                    If rij.TryGetValue("penalty_" & n.ToString(), v2) AndAlso v2 IsNot Nothing AndAlso Not IsDBNull(v2) Then
                        i.Intresten(n - 1) = Convert.ToDouble(v2)
                    End If
                    ' Language indexes 0 to 3, matching DocKolom.
                    For t = 0 To 3
                        Dim v As Object = Nothing
                        If rij.TryGetValue(DocKolom(t, n), v) AndAlso v IsNot Nothing AndAlso Not IsDBNull(v) Then
                            i.Documenten(t)(n - 1) = Convert.ToString(v)
                        End If
                    Next
                Next
                Return i
            End Using
        End Function

        ' Bewaart alle termijnen, intresten en documenten in TALTENIX.invoice_overdue_docs (één rij).
        ' De kolommen worden in SQL opgebouwd over de niveaus × talen, de waarden gaan als parameters mee.
        Public Async Function BewaarInstellingenAsync(i As AanmaningInstellingen) As Task Implements IAanmaningen.BewaarInstellingenAsync
            Dim par As New DynamicParameters
            Dim kolommen As New List(Of String)
            Dim namen As New List(Of String)
            For n = 1 To 5
                ' Negative values are clamped to zero and penalties are rounded to two decimals,
                ' so a term of -3 is saved as 0 and a penalty of 2.456 as 2.46.
                par.Add("t" & n.ToString(), Math.Max(0, i.Termijnen(n - 1)))
                par.Add("p" & n.ToString(), Math.Round(Math.Max(0.0, i.Intresten(n - 1)), 2))
                kolommen.Add("term_overdue_" & n.ToString())
                namen.Add("@t" & n.ToString())
                kolommen.Add("penalty_" & n.ToString())
                namen.Add("@p" & n.ToString())
                For t = 0 To 3
                    ' Strip spaties (leidend én volgend) en cap op 255.
                    Dim w = If(i.Documenten(t)(n - 1), "").Trim()
                    ' A Nothing document is saved as an empty string rather than NULL.
                    par.Add("d" & t.ToString() & n.ToString(), If(w.Length > 255, w.Substring(0, 255), w))
                    kolommen.Add(DocKolom(t, n))
                    namen.Add("@d" & t.ToString() & n.ToString())
                Next
            Next
            ' The user name is limited to 30 characters here; the other writes pass Gebruiker
            ' unchanged.
            Dim wie = If(_db.Gebruiker, "")
            par.Add("wie", If(wie.Length > 30, wie.Substring(0, 30), wie))
            ' Both lists are filled in step, so index x pairs each column with its parameter,
            ' giving "term_overdue_1 = @t1, penalty_1 = @p1, doc_overdue_1 = @d01, …".
            Dim velden = String.Join(", ", kolommen.Select(Function(k, x) $"{k} = {namen(x)}"))
            Using conn = Await _db.OpenAsync()
                Using tx = conn.BeginTransaction()
                    ' The UPDATE has no WHERE clause and touches every row in the table. It
                    ' returns 0 only when the table is empty, and only then is a row inserted.
                    Dim aantal = Await conn.ExecuteAsync("UPDATE TALTENIX.invoice_overdue_docs WITH (UPDLOCK, HOLDLOCK) SET " & velden & ", ts_modif = GETDATE(), user_modif = @wie", par, tx)
                    If aantal = 0 Then
                        Await conn.ExecuteAsync("
INSERT INTO TALTENIX.invoice_overdue_docs (" & String.Join(", ", kolommen) & ", ts_crea, user_crea, ts_modif, user_modif)
VALUES (" & String.Join(", ", namen) & ", GETDATE(), @wie, GETDATE(), @wie)", par, tx)
                    End If
                    tx.Commit()
                End Using
            End Using
        End Function

        ' — Lijst ————————————————————————————————————————————
        ' Vervallen, onbetaalde, af te drukken facturen met een openstaand bedrag; gegroepeerd per klant.
        ' WachtNog: het aantal dagen dat de termijn van het laatste niveau sinds de laatste
        ' aanmaning nog loopt.
        Public Async Function LijstAsync() As Task(Of List(Of AanmaningKlant)) Implements IAanmaningen.LijstAsync
            ' Settings are loaded on their own connection before the list query, because WachtNog
            ' needs the terms.
            Dim i = Await InstellingenAsync()
            Using conn = Await _db.OpenAsync()
                ' Email falls back in order: the contact linked to document 11, then the one
                ' linked to document 1, then the relation's own address, then an empty string.
                ' Only rows past due, unpaid, marked for overdue printing and with at least 0.01
                ' open are included. Ordering by Klant then expiry makes g.First() the
                ' earliest-due invoice of each customer.
                Dim rijen = Await conn.QueryAsync(Of Rij)("
SELECT ISNULL(f.relation_id, 0) AS RelatieId, ISNULL(r.name, ISNULL(f.name, N'')) AS Klant,
       -- Aan: de contactpersoon voor aanmaningen (contact_link document 11), anders de klant (MMail/FInvoiceOverdueList).
       COALESCE((SELECT TOP (1) NULLIF(c.email, N'') FROM TALTENIX.contact_link AS k INNER JOIN TALTENIX.relation_contact AS c ON c.relation_id = k.relation_id AND c.seq_nr = k.seq_nr
                 WHERE k.relation_id = f.relation_id AND k.document_id = 11),
                (SELECT TOP (1) NULLIF(c.email, N'') FROM TALTENIX.contact_link AS k INNER JOIN TALTENIX.relation_contact AS c ON c.relation_id = k.relation_id AND c.seq_nr = k.seq_nr
                 WHERE k.relation_id = f.relation_id AND k.document_id = 1),
                NULLIF(r.email, N''), N'') AS Email,
       ISNULL((SELECT TOP (1) c.name FROM TALTENIX.contact_link AS k INNER JOIN TALTENIX.relation_contact AS c ON c.relation_id = k.relation_id AND c.seq_nr = k.seq_nr
               WHERE k.relation_id = f.relation_id AND k.document_id = 11), N'') AS Contactpersoon,
       ISNULL(NULLIF(f.language, 0), 1) AS Taal,
       f.id AS Nummer, f.type AS Soort, CAST(f.[date] AS date) AS Datum, CAST(f.date_expiration AS date) AS Vervaldag, ISNULL(f.ref_cust, N'') AS Referentie,
       CASE WHEN f.type = 2 THEN -1 ELSE 1 END * (ISNULL(f.total_price, 0) - ISNULL(f.total_paid, 0)) AS [Open],
       ISNULL(f.count_reminders_sent, 0) AS Niveau, CAST(f.print_date AS date) AS LaatsteAanmaning
FROM TALTENIX.invoice AS f
LEFT JOIN TALTENIX.relation AS r ON r.id = f.relation_id
WHERE f.date_expiration < CAST(GETDATE() AS date) AND ISNULL(f.fl_paid, 0) = 0 AND ISNULL(f.fl_printoverdue, 0) <> 0
  AND ABS(ISNULL(f.total_price, 0) - ISNULL(f.total_paid, 0)) >= 0.01
ORDER BY Klant, f.date_expiration")
                Dim facturen = rijen.ToList()

                ' Klanten: groepeer op relatie, of bij niet-gekoppeld op naam (facturen zonder
                ' relatie worden per factuurnaam als eigen klant behandeld).
                Dim klanten As New List(Of AanmaningKlant)
                ' The "r" and "n" prefixes keep relation 12 apart from an unlinked customer whose
                ' name is "12".
                For Each g In facturen.GroupBy(Function(x) If(x.RelatieId <> 0, "r" & x.RelatieId, "n" & x.Klant))
                    Dim eerste = g.First()
                    ' Customer fields come from the first row; for linked customers the subqueries
                    ' give the same values on every row.
                    Dim k As New AanmaningKlant With {.RelatieId = eerste.RelatieId, .Klant = eerste.Klant, .Email = eerste.Email, .Contactpersoon = eerste.Contactpersoon, .Taal = eerste.Taal}
                    k.Facturen = g.Select(Function(x) New AanmaningFactuur With {.Nummer = x.Nummer, .Soort = CType(x.Soort, FactuurSoort), .Datum = x.Datum, .Vervaldag = x.Vervaldag, .Referentie = x.Referentie, .Open = x.Open, .Niveau = x.Niveau, .LaatsteAanmaning = x.LaatsteAanmaning}).ToList()
                    ' Customers whose Totaal is below 0.01 are dropped, for example when credit
                    ' notes cancel out the open invoices.
                    If k.Totaal < 0.01 Then Continue For
                    ' Only invoices of type Factuur count toward the level; a customer with none
                    ' gets level 0.
                    Dim laatste = (From f In k.Facturen Where f.Soort = FactuurSoort.Factuur Select f.Niveau).DefaultIfEmpty(0).Max()
                    ' Capped at 5: a last level of 2 gives 3, and a last level of 5 stays 5.
                    k.VolgendNiveau = Math.Min(5, laatste + 1)
                    ' The index is clamped to 0 to 4: a last level of 0 or 1 uses index 0, a level
                    ' of 3 uses index 2, and a level of 7 uses index 4.
                    Dim wacht = i.Termijnen(Math.Max(0, Math.Min(4, laatste - 1))) ' termijn voor laatste niveau (nr. laatste_niveau - 1)
                    If laatste = 0 Then
                        k.WachtNog = Math.Max(0, i.Termijnen(0) - k.MeestTeLaat) ' nog geen aanmaning: wacht tot Termijnen(0) na vervaldag
                    Else
                        ' For example, a term of 14 days with the last reminder 10 days ago gives
                        ' 4. A missing reminder date gives 0, meaning no wait.
                        k.WachtNog = If(k.LaatsteAanmaning Is Nothing, 0, Math.Max(0, wacht - (Date.Today - k.LaatsteAanmaning.Value).Days))
                    End If
                    klanten.Add(k)
                Next
                ' Descending on a Boolean puts customers with IsKlaar True first; within each
                ' group, higher totals come first.
                Return klanten.OrderByDescending(Function(k) k.IsKlaar).ThenByDescending(Function(k) k.Totaal).ToList()
            End Using
        End Function

        ' — Automatische aanmaning ———————————————————————————
        ' Leest de automatische-aanmaning-instellingen uit TALTENIX.settings (setting_key LIKE
        ' AutoSleutel & '%', één rij per veld).
        Public Async Function AutomatischAsync() As Task(Of AanmaningAutomatisch) Implements IAanmaningen.AutomatischAsync
            Using conn = Await _db.OpenAsync()
                ' The ISNULL makes Waarde non-null for every row returned.
                Dim rijen = Await conn.QueryAsync(Of (Sleutel As String, Waarde As String))("SELECT setting_key, ISNULL(setting_value, N'') FROM TALTENIX.settings WHERE setting_key LIKE @s",
                    New With {.s = AutoSleutel & "%"})
                ' Keys are stored without the prefix and looked up case-insensitively.
                Dim waarden = rijen.ToDictionary(Function(x) x.Sleutel.Substring(AutoSleutel.Length), Function(x) x.Waarde, StringComparer.OrdinalIgnoreCase)
                ' Returns Nothing for a missing key, so every field below keeps its default when
                ' absent.
                Dim v = Function(naam As String) As String
                            Dim w As String = Nothing
                            Return If(waarden.TryGetValue(naam, w), w, Nothing)
                        End Function
                Dim a As New AanmaningAutomatisch
                ' Only the exact value "1" switches the run on; a missing or other value means
                ' off.
                a.Aan = v("Aan") = "1"
                Dim n As Integer
                ' Unparsable numbers leave the default of the new instance untouched.
                If Integer.TryParse(v("Frequentie"), n) Then a.Frequentie = n
                If Integer.TryParse(v("Weekdag"), n) Then a.Weekdag = n
                If Integer.TryParse(v("MaxNiveau"), n) Then a.MaxNiveau = n
                Dim b As Double
                If Double.TryParse(v("MinBedrag"), NumberStyles.Float, CultureInfo.InvariantCulture, b) Then a.MinBedrag = b
                If Integer.TryParse(v("MaxPerRun"), n) Then a.MaxPerRun = n
                ' Unlike Aan, any present value other than "0" enables attachments, and a missing
                ' key keeps the default.
                If v("Bijlagen") IsNot Nothing Then a.Bijlagen = v("Bijlagen") <> "0"
                ' Commas and semicolons both separate entries and non-numeric ones are skipped, so
                ' "3; 7,x" yields 3 and 7.
                For Each g In If(v("Uitgesloten"), "").Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                    If Integer.TryParse(g.Trim(), n) Then a.Uitgesloten.Add(n)
                Next
                a.Rapport = If(v("Rapport"), "")
                a.TestAdres = If(v("TestAdres"), "")
                Dim d As Date
                ' A missing value or one in any other format leaves LaatstUitgevoerd at its
                ' default.
                If Date.TryParseExact(v("LaatstUitgevoerd"), "yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then a.LaatstUitgevoerd = d
                Return a
            End Using
        End Function

    End Class

End Namespace
