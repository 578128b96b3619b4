' Looks up, steps through and validates document numbers for each number series against the
' database. Info maps a series to a table, a filter, an "already taken" filter and an expression
' for the highest number. BuurAsync and ControleerAsync paste those fragments into SQL text and
' always pass @type and @bedrijf, so every fragment may use them. ControleerAsync reads the
' highest number under UPDLOCK/HOLDLOCK and derives proposals through VolgendeNa, which hands off
' to DocumentNummer.Volgende.
Imports System.Threading
Imports PrivoNix.Documenten
Imports Dapper
Imports Microsoft.Data.SqlClient
Namespace Documenten

    ''' <summary>Opzoeken van document-nummers, en volgende/vorige nummers</summary>
    Public NotInheritable Class Documentnummers

        ''' <summary>
        ''' The private constructor prevents instances; the class only exposes shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>Hoe en van waar een nummerreeks opgezocht en gewijzigd wordt.</summary>
        Private Class Reeksinfo
            ''' <summary>Tabel van de nummers.</summary>
            Public Tabel As String = ""
            ''' <summary>Filter op de nummerreeks.</summary>
            Public Filter As String = "1 = 1"
            ''' <summary>Filter voor de vraag of een nummer al bezet is.</summary>
            Public Bezet As String = "1 = 1"
            ''' <summary>Expressie die het hoogste nummer op de reeks geeft.</summary>
            Public Hoogste As String = "MAX(id)"
        End Class

        ''' <summary>Hoe en van waar een reeks opgevraagd en nagekeken wordt.</summary>
        Private Shared Function Info(soort As Nummerreeks) As Reeksinfo
            ' The defaults "1 = 1" keep the generated WHERE clauses valid for series that need no
            ' restriction.
            Select Case soort
                ' Invoices and credit notes share one table and are told apart by @type (1 or 2).
                ' When @bedrijf is 0 the company filter is switched off. Bezet ignores the
                ' company, so a number is taken if it exists for any company with the same type.
                Case Nummerreeks.DebiteurenFactuur, Nummerreeks.DebiteurenCreditnota
                    Return New Reeksinfo() With {
                        .Tabel = "TALTENIX.invoice", .Filter = "type = @type AND (@bedrijf = 0 OR invoice_company = @bedrijf)", .Bezet = "type = @type"}
                ' Rows named 'xxx' are left out when stepping. The highest number prefers the
                ' largest id that does not end in a letter and falls back to MAX(id) only when
                ' every id ends in a letter.
                Case Nummerreeks.Dossier
                    Return New Reeksinfo() With {
                        .Tabel = "TALTENIX.workdoc", .Filter = "ISNULL(name, N'') <> N'xxx'",
                        .Hoogste = "COALESCE(MAX(CASE WHEN id NOT LIKE N'%[A-Za-z]' THEN id END), MAX(id))"}
                Case Nummerreeks.Prijsofferte
                    Return New Reeksinfo() With {
                        .Tabel = "TALTENIX.sales_estimate"}
                ' Both series live in order_customer and are split by a flag. ControleerAsync
                ' ignores this filter when reading the highest number, so the two series share one
                ' counter.
                Case Nummerreeks.Orderbevestiging, Nummerreeks.Jobopvolging
                    Return New Reeksinfo() With {
                        .Tabel = "TALTENIX.order_customer", .Filter = If(soort = Nummerreeks.Jobopvolging,
                        "ISNULL(fl_jobpreparation, 0) <> 0", "ISNULL(fl_order, 0) <> 0")}
                Case Nummerreeks.WerkbonStandaard
                    Return New Reeksinfo() With {
                        .Tabel = "TALTENIX.[order]"}
                ' Any series not matched above, not only delivery notes, falls through to the
                ' delivery table.
                Case Else ' Leveringsbonnen
                    Return New Reeksinfo() With {
                        .Tabel = "TALTENIX.delivery"}
            End Select
        End Function

        Private Shared Function IsFactuur(soort As Nummerreeks) As Boolean
            Return soort = Nummerreeks.DebiteurenFactuur OrElse soort = Nummerreeks.DebiteurenCreditnota
        End Function

        ''' <summary>
        ''' Het nummer na "hoogste" (of het eerste nummer van de reeks, als die nog helemaal leeg is).
        ''' </summary>
        Private Shared Function VolgendeNa(soort As Nummerreeks, hoogste As String,
                bedrijf As Integer) As String
            ' An empty highest number means the filtered series has no rows. For company 3 the
            ' first invoice is "3", then the two-digit year, then "0001". A first dossier is the
            ' four-digit year followed by "000001".
            If hoogste = "" Then
                If IsFactuur(soort) AndAlso bedrijf <> 0 Then Return bedrijf.ToString & Date.Today.ToString("yy") & "0001"
                If soort = Nummerreeks.Dossier Then Return Date.Today.ToString("yyyy") & "000001"
            End If
            ' A trailing call-off letter is dropped first, so "12345B" continues as if the highest
            ' were "12345".
            If soort = Nummerreeks.Orderbevestiging OrElse soort = Nummerreeks.Jobopvolging Then _
                hoogste = ZonderAfroepletter(hoogste)
            Return DocumentNummer.Volgende(hoogste, Date.MinValue)
        End Function

        ''' <summary>De afroepletter kan geen deel zijn van een nummer (zoals het rapportnummer).</summary>
        Private Shared Function ZonderAfroepletter(s As String) As String
            ' Only one final letter is removed, and only when a digit precedes it. "1234A" becomes
            ' "1234", while "12AB", "A" and "" come back unchanged.
            Return If(s.Length > 1 AndAlso Char.IsLetter(s(s.Length - 1)) AndAlso Char.IsDigit(s(s.Length - 2)),
                      s.Substring(0, s.Length - 1), s)
        End Function

        Private Shared Async Function BedrijfAsync(db As TaltenixDatabase,
                conn As SqlConnection, tx As SqlTransaction,
                bedrijf As Integer) As Task(Of Integer)
            ' Company filtering applies only when more than one code-61 row exists. With a count
            ' of 0 or 1 the result is 0, which disables the @bedrijf filter; with a count of 2 and
            ' bedrijf 5 it returns 5.
            Return If(Await conn.ExecuteScalarAsync(Of Integer)(
                $"SELECT COUNT(*) FROM {db.SchemaPrefix}code WHERE code = 61", transaction:=tx) <= 1, 0, bedrijf)
        End Function

        ''' <summary>Het vorige of volgende nummer in de reeks.</summary>
        Public Shared Async Function BuurAsync(db As TaltenixDatabase,
                soort As Nummerreeks, nummer As String, vooruit As Boolean) As Task(Of String)
            ' A blank number returns "" without opening a connection.
            If String.IsNullOrWhiteSpace(nummer) Then Return ""
            Dim reeks = Documentnummers.Info(soort)
            Dim buur As String
            Using conn = Await db.OpenAsync(CancellationToken.None)
                Dim type = If(soort = Nummerreeks.DebiteurenCreditnota, 2, 1)
                Dim bedrijf As Integer = 0
                If IsFactuur(soort) Then
                    ' The company of the given invoice is looked up, so the neighbour stays within
                    ' that company. If the invoice is not found, the value falls back to 0 and no
                    ' company filter is applied.
                    Dim factuurbedrijf As Integer? = Await conn.ExecuteScalarAsync(Of Integer?)("SELECT ISNULL(invoice_company, 0) FROM TALTENIX.invoice WHERE id = @nummer AND type = @type",
                                                                                  New With {.nummer = nummer, .type = type})
                    bedrijf = Await BedrijfAsync(db, conn, Nothing, factuurbedrijf.GetValueOrDefault())
                End If
                ' Neighbours follow the id column's sort order in SQL, so ids compare as the
                ' server orders them rather than as numbers.
                Dim sql As String = If(vooruit,
                        $"SELECT TOP (1) id FROM {reeks.Tabel} WHERE {reeks.Filter} AND id > @nummer ORDER BY id",
                        $"SELECT TOP (1) id FROM {reeks.Tabel} WHERE {reeks.Filter} AND id < @nummer ORDER BY id DESC")
                buur = Await conn.ExecuteScalarAsync(Of String)(
                    sql, New With {.nummer = nummer, .type = type, .bedrijf = bedrijf})
            End Using
            ' Beyond either end of the series no row is found, and the result is "".
            Return (If(buur, "")).Trim
        End Function

        ''' <summary>Id en journaal van de vorige of volgende aankoopfactuur.</summary>
        Public Shared Async Function AankoopfactuurBuurAsync(db As TaltenixDatabase, id As Integer, vooruit As Boolean) _
                As Task(Of (bedrijf As Integer, journaal As String))
            ' Ids of zero or less return (0, "") without querying.
            If id <= 0 Then Return (0, "")
            Dim sql As String =
                If(vooruit, "SELECT TOP (1) id, ISNULL(acc_journal, N'') FROM TALTENIX.purchase WHERE id > @id ORDER BY id",
                            "SELECT TOP (1) id, ISNULL(acc_journal, N'') FROM TALTENIX.purchase WHERE id < @id ORDER BY id DESC")
            Dim buur As (id As Integer, journal As String)
            Using conn = Await db.OpenAsync(CancellationToken.None)
                ' When no row exists the tuple stays at its default (0, Nothing), so the caller
                ' gets (0, "") at either end. The first element carries the purchase id despite
                ' its name.
                buur = Await conn.QueryFirstOrDefaultAsync(Of (id As Integer, journal As String))(sql, New With {.id = id})
            End Using
            Return (buur.id, (If(buur.journal, "")).Trim)
        End Function

        ''' <summary>
        ''' This overload opens its own connection without a transaction, so the lock hints last
        ''' only for each statement.
        ''' </summary>
        Public Shared Async Function ControleerAsync(db As TaltenixDatabase, soort As Nummerreeks,
                gekozen As String, Optional bedrijf As Integer = 0) As Task(Of NummerControle)
            Using conn = Await db.OpenAsync(CancellationToken.None)
                Return Await ControleerAsync(db, conn, Nothing, soort, gekozen, bedrijf)
            End Using
        End Function

        Public Shared Async Function ControleerAsync(db As TaltenixDatabase, conn As SqlConnection,
                tx As SqlTransaction, soort As Nummerreeks,
                gekozen As String, Optional bedrijf As Integer = 0) As Task(Of NummerControle)
            Dim reeks = Documentnummers.Info(soort)
            Dim type = If(soort = Nummerreeks.DebiteurenCreditnota, 2, 1)
            If IsFactuur(soort) Then
                ' Only invoice series filter by company; every other series is forced to 0.
                bedrijf = Await BedrijfAsync(db, conn, tx, bedrijf)
            Else
                bedrijf = 0
            End If
            Dim resultaat As New NummerControle With {.Nummer = (If(gekozen, "")).Trim}
            With resultaat
                ' Inside the caller's transaction, UPDLOCK with HOLDLOCK keeps the read range
                ' locked until that transaction ends, so a concurrent check cannot claim the same
                ' next number.
                Dim hoogste = Await conn.ExecuteScalarAsync(Of String)($"SELECT {reeks.Hoogste} FROM {reeks.Tabel} WITH (UPDLOCK, HOLDLOCK) WHERE {If(soort = Nummerreeks.Orderbevestiging OrElse soort = Nummerreeks.Jobopvolging, "1 = 1", reeks.Filter)}",
                    New With {.type = type, .bedrijf = bedrijf}, tx)
                .Hoogste = (If(hoogste, "")).Trim
                ' Volgende is filled before any validation, so an empty or rejected choice still
                ' carries a proposal.
                .Volgende = VolgendeNa(soort, .Hoogste, bedrijf)
                If .Nummer = "" Then Return resultaat
                If .Nummer.Length > 30 Then
                    .Fout = "Een nummer heeft hoogstens 30 tekens."
                    Return resultaat
                End If
                ' Only ASCII letters pass the check, so accented letters are rejected too.
                If Not .Nummer.All(
                        Function(t) (t >= "0"c AndAlso t <= "9"c) OrElse (t >= "A"c AndAlso t <= "Z"c) OrElse (t >= "a"c AndAlso t <= "z"c) OrElse t = "-"c OrElse t = "_"c) Then
                    .Fout = "Een nummer bestaat enkel uit letters, cijfers, - en _ (geen spaties, punten of schuine strepen)."
                    Return resultaat
                End If
                ' The check uses Bezet rather than Filter, so dossiers named 'xxx' and invoices of
                ' other companies still count as taken.
                Dim aantal = Await conn.ExecuteScalarAsync(Of Integer)($"SELECT COUNT(*) FROM {reeks.Tabel} WITH (UPDLOCK, HOLDLOCK) WHERE id = @nummer AND {reeks.Bezet}",
                                                                        New With {.nummer = resultaat.Nummer, .type = type}, tx)
                If aantal > 0 Then
                    .Fout = $"Nummer {.Nummer} bestaat al."
                    Return resultaat
                End If
                Dim body = .Nummer
                ' A dossier number ending in a letter can never become the highest, which matches
                ' the Hoogste expression that skips such ids.
                If soort = Nummerreeks.Dossier AndAlso Char.IsLetter(body(body.Length - 1)) Then _
                    body = ""
                If soort = Nummerreeks.Orderbevestiging OrElse soort = Nummerreeks.Jobopvolging Then
                    ' Op een werkbon kan een afroepletter staan maar deze is niet noodzakelijk. Dit wordt hier weg-gedaan.
                    If ZonderAfroepletter(body) <> body Then body = ZonderAfroepletter(body)
                End If
                ' The comparison runs in SQL so it uses the same ordering as MAX and ORDER BY. As
                ' strings, "1000" is lower than "999" and is therefore not the highest.
                .WordtHoogste = body <> "" AndAlso (resultaat.Hoogste = "" OrElse
                    Await conn.ExecuteScalarAsync(Of Integer)("SELECT CASE WHEN @g > @h THEN 1 ELSE 0 END",
                                                    New With {.g = body, .h = resultaat.Hoogste}, tx) = 1)
                ' DaarnaVolgt continues after the chosen number only when that number becomes the
                ' new highest.
                .DaarnaVolgt = If(resultaat.WordtHoogste,
                    VolgendeNa(soort, body, bedrijf), .Volgende)
                ' For invoices this error is added after all other fields have been filled in.
                If IsFactuur(soort) AndAlso Not resultaat.WordtHoogste Then _
                    resultaat.Fout = $"Een {If(soort = Nummerreeks.DebiteurenCreditnota, "creditnota", "factuur")}nummer moet hoger zijn dan het laatste ({resultaat.Hoogste}): facturen en creditnota's zijn doorlopend genummerd."
            End With
            Return resultaat
        End Function

        ''' <summary>Is de huidige gebruiker een actieve beheerder?</summary>
        Public Shared Async Function IsAdministratorAsync(db As TaltenixDatabase,
                conn As SqlConnection, tx As SqlTransaction) As Task(Of Boolean)

            ' Without a current user the result is False and no query runs.
            Dim kandidaat = (If(db.Gebruiker, "")).Trim
            If kandidaat = "" Then Return False
            ' Only active users count. When no row matches, Nothing becomes False.
            Dim is_administrator As Boolean? = Await conn.ExecuteScalarAsync(Of Boolean?)(
                $"SELECT TOP (1) CAST(ISNULL(administrator, 0) AS bit) FROM {db.SchemaPrefix}[user] WHERE [login] = @login AND CAST(ISNULL(fl_active, 0) AS bit) = 1",
                New With {.login = kandidaat}, tx)
            Return is_administrator.GetValueOrDefault()
        End Function

    End Class

End Namespace
