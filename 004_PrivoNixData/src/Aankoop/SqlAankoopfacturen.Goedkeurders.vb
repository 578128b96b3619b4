' Builds a list of approvers by merging active users and active employees by name, then adds
' per-name counts taken from the rows of Basis(True). An email change is checked and then written
' back to whichever user and employee rows the approver is linked to. Approval settings are read
' from settings rows that share the Sleutel prefix, and parsed into a GoedkeurInstellingen object.
' Missing or unparsable values keep the object's defaults.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Imports Dapper
Imports PrivoNix.Aankoop
Imports PrivoNix.Contract

Namespace Aankoop


Partial Public Class SqlAankoopfacturen
    Implements PrivoNix.Aankoop.IAankoopfacturen, PrivoNix.Lijsten.IWeergavebron

    Public Async Function GoedkeurdersAsync() As Task(Of List(Of Goedkeurder)) Implements IAankoopfacturen.GoedkeurdersAsync
        Using cn = Await _db.OpenAsync()
            ' Only active, non-group users with a non-blank name are read; name and email are
            ' trimmed and a null email becomes empty.
            Dim gebruikers = Await cn.QueryAsync(Of (Id As Integer, Naam As String, Email As String))(
                $"SELECT id, LTRIM(RTRIM(name)), LTRIM(RTRIM(ISNULL(email, N''))) FROM {_db.Sys}[user]
                      WHERE ISNULL(fl_active, 0) <> 0 AND ISNULL([group], 0) = 0 AND LTRIM(RTRIM(ISNULL(name, N''))) <> N''")

            Dim medewerkers = Await cn.QueryAsync(Of (Id As Integer, Naam As String, Email As String))(
                "SELECT id, LTRIM(RTRIM(name)), LTRIM(RTRIM(ISNULL(email, N''))) FROM TALTENIX.employee
                     WHERE ISNULL(fl_active, 0) <> 0 AND LTRIM(RTRIM(ISNULL(name, N''))) <> N''")

            ' CROSS APPLY turns the three name/flag pairs of each row into up to three rows. Wacht
            ' counts slots flagged 1 on rows with neither Betaald nor GoedgekeurdBetaling set, and
            ' Totaal counts every non-empty slot. Example: one unpaid row with N1 "An", W1 1 and
            ' N2 "An", W2 0 gives An Wacht 1 and Totaal 2.
            Dim wachtend = Await cn.QueryAsync(Of (Naam As String, Wacht As Integer, Totaal As Integer))($"
SELECT x.Naam, SUM(CASE WHEN x.W = 1 AND f.Betaald = 0 AND f.GoedgekeurdBetaling = 0 THEN 1 ELSE 0 END), COUNT(*)
FROM ({Basis(True)}) AS f CROSS APPLY (VALUES (f.N1, f.W1), (f.N2, f.W2), (f.N3, f.W3)) AS x(Naam, W)
WHERE x.Naam <> N'' GROUP BY x.Naam")

            ' Case-insensitive keys, so a user "Jan" and an employee "JAN" end up as one approver.
            Dim cache As New Dictionary(Of String, Goedkeurder)(StringComparer.OrdinalIgnoreCase)

            ' Combineer users en medewerkers, met dezelfde naam:
            For Each g In gebruikers
                ' When two users share a name, the first one read wins and later ones are dropped.
                If Not cache.ContainsKey(g.Naam) Then
                    cache(g.Naam) = New Goedkeurder With {
                        .Naam = g.Naam,
                        .Email = g.Email,
                        .IsGebruiker = True,
                        .GebruikerId = g.Id
                    }
                End If
            Next
            For Each m In medewerkers
                Dim g As Goedkeurder = Nothing
                ' An employee joins an existing entry without overwriting an id already set, and
                ' only fills in an email that is still blank.
                If cache.TryGetValue(m.Naam, g) Then
                    If g.MedewerkerId = 0 Then g.MedewerkerId = m.Id
                    If g.Email = "" Then g.Email = m.Email
                Else
                    cache(m.Naam) = New Goedkeurder With {
                        .Naam = m.Naam,
                        .Email = m.Email,
                        .MedewerkerId = m.Id
                    }
                End If
            Next
            ' Voeg toe met eventueel wachtend
            For Each w In wachtend
                Dim g As Goedkeurder = Nothing
                ' Names found only in the invoice data get an entry without ids, which
                ' BewaarEmailAsync refuses to save.
                If Not cache.TryGetValue(w.Naam, g) Then
                    g = New Goedkeurder With {
                        .Naam = w.Naam
                    }
                    cache(w.Naam) = g
                End If
                g.Wachtend = w.Wacht
                g.Toegewezen = w.Totaal
            Next

            ' Nieuwe email, om te bewaren:
            For Each g In cache.Values
                ' NieuwEmail starts out equal to the stored email.
                g.NieuwEmail = g.Email
            Next

            ' False sorts before True, so approvers with waiting invoices come first, then linked
            ' before unlinked ones, then by name.
            Return (From g In cache.Values
                    Order By g.Wachtend > 0 Descending,
                             g.GebruikerId = 0 AndAlso g.MedewerkerId = 0,
                             g.Naam) _
                   .ToList()
        End Using
    End Function

    Public Async Function BewaarEmailAsync(g As Goedkeurder, email As String) As Task(Of String) Implements IAankoopfacturen.BewaarEmailAsync
        email = If(email, "").Trim()
        ' An empty email passes and clears the stored address; the format is checked before the
        ' length.
        If email <> "" AndAlso Not IsEmail(email) Then Return $"'{email}' is geen geldig e-mailadres."
        If email.Length > 50 Then Return "Het e-mailadres is te lang (maximum 50 tekens, zoals in TALTENIX)."

        If g.GebruikerId = 0 AndAlso g.MedewerkerId = 0 Then
            Return $"{g.Naam} is geen gebruiker of medewerker: maak die eerst aan in TALTENIX, of wijs iemand anders toe."
        End If

        Using cn = Await _db.OpenAsync()
            If g.GebruikerId <> 0 Then
                ' Each linked row is updated by its own statement, and Login is recorded as the
                ' modifier.
                Await cn.ExecuteAsync($"UPDATE {_db.Sys}[user] SET email = @email, ts_modif = GETDATE(), user_modif = @wie WHERE id = @GebruikerId",
                                      New With {.email = email, .wie = Login, .GebruikerId = g.GebruikerId})
            End If
            If g.MedewerkerId <> 0 Then
                Await cn.ExecuteAsync("UPDATE TALTENIX.employee SET email = @email, ts_modif = GETDATE(), user_modif = @wie WHERE id = @MedewerkerId",
                                      New With {.email = email, .wie = Login, .MedewerkerId = g.MedewerkerId})
            End If
        End Using

        ' The in-memory email changes only after the updates complete; an empty return means
        ' success, and otherwise the text is the message to show.
        g.Email = email
        Return ""
    End Function


    ' Goedkeuren:

    Public Async Function GoedkeurInstellingenAsync() As Task(Of GoedkeurInstellingen) Implements IAankoopfacturen.GoedkeurInstellingenAsync
        Using cn = Await _db.OpenAsync()
            ' Rows are matched on the Sleutel prefix, which is stripped so keys like "Financieel"
            ' remain; the lookup ignores case.
            Dim instellingen = (Await cn.QueryAsync(Of (String, String))("SELECT setting_key, ISNULL(setting_value, N'') FROM TALTENIX.settings WHERE setting_key LIKE @s",
                                                              New With {.s = Sleutel & "%"})) _
                    .ToDictionary(Function(x) x.Item1.Substring(Sleutel.Length), Function(x) x.Item2, StringComparer.OrdinalIgnoreCase)
            ' A missing key yields Nothing, so the TryParse calls below fail and the default
            ' stays.
            Dim waarde = Function(key As String) If(instellingen.ContainsKey(key), instellingen(key), Nothing)

            Dim r As New GoedkeurInstellingen

            If waarde("Financieel") IsNot Nothing Then r.Financieel = waarde("Financieel")
            ' Any stored value other than "0", including an empty one, counts as true.
            If waarde("Projectleider") IsNot Nothing Then r.Projectleider = waarde("Projectleider") <> "0"

            Dim getal As Integer
            If Integer.TryParse(waarde("Herinnering"), getal) Then r.Herinnering = getal
            If Integer.TryParse(waarde("Weekdag"), getal) Then r.Weekdag = getal
            ' Zero or negative values are ignored so MaxDagen stays positive.
            If Integer.TryParse(waarde("MaxDagen"), getal) AndAlso getal > 0 Then r.MaxDagen = getal
            If waarde("TestAdres") IsNot Nothing Then r.TestAdres = waarde("TestAdres")

            Dim datum As Date
            ' Only the exact invariant pattern is accepted; any other format leaves
            ' LaatstVerstuurd unset.
            If Date.TryParseExact(waarde("LaatstVerstuurd"), "yyyy-MM-dd HH:mm", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, datum) Then
                r.LaatstVerstuurd = datum
            End If

            Return r
        End Using
    End Function

End Class


End Namespace
