' Imports one mapped record into a row of a user-defined table, and imports a whole file through
' the shared processing path. EigenRijAsync validates the mapped values and looks up an existing
' row by the profile key, which is either the numeric row id or a table field. It then applies the
' add-only or update-only mode, fills links and field values into a copy of the row, checks the
' table rules, and saves only when writing is requested and the row really changed. The Ronde
' object carries state across records: the cached rows, and Gezien, which maps each key already
' handled to its row id so a repeated key counts as existing. BestandAsync reads the file,
' processes it with writing on, and logs the outcome even when reading fails.
Imports System.Globalization
Imports System.IO
Imports PrivoNix.Eigen
Imports PrivoNix.Importeren
Imports Dapper

Namespace Importeren
Partial Public Class ImportUitvoerder

    Private Async Function EigenRijAsync(
        p As ImportProfiel, ronde As Ronde, r As ImportRecord,
        schrijven As Boolean) As Task(Of ImportRijUitkomst)

        Dim tabel = ronde.Eigen
        ' With no key configured the key stays empty, so no lookup happens and the row is treated
        ' as new.
        Dim sleutel = If(p.Sleutel <> "", MappedValue(p, r, p.Sleutel), "")

        ' This error list is reused below to collect field parse and customer lookup errors before
        ' the row is rejected.
        Dim fouten = WaardeFouten(p, ronde, r, "")
        If fouten.Count > 0 Then Return Fout(r, sleutel, String.Join(" ", fouten))

        ' Vind de bestaande rij (wijzigen) bij sleutelkoppeling, en de  
        ' id onder wettelijke code indien die niet in de bron staat
        Dim bestaandeRij As EigenRij = Nothing
        Dim geziene = False
        Dim sleutelControle = ""
        If p.Sleutel <> "" AndAlso sleutel <> "" Then
            ' A non-numeric id finds no row but is still used as the check value for Gezien.
            If p.Sleutel = "id" Then
                Dim id As Long
                If Long.TryParse(sleutel.Trim, id) Then
                    bestaandeRij = ronde.EigenRijen.FirstOrDefault(Function(x) x.Id = id)
                End If
                sleutelControle = sleutel.Trim
            Else
                Dim sleutelVeld = tabel.Velden.FirstOrDefault(Function(x) x.Sleutel = p.Sleutel)
                If sleutelVeld Is Nothing Then _
                    Return Fout(r, sleutel, "Het sleutelveld bestaat niet meer in de tabel.")
                ' The key is normalised to its stored form so it compares equal to stored values;
                ' when no stored form results, the trimmed raw key is used.
                sleutelControle = If(BewaardeWaarde(sleutelVeld, sleutel).Item1, sleutel.Trim)
                bestaandeRij = ronde.EigenRijen _
                    .FirstOrDefault(Function(x) x.Waarden.GetValueOrDefault(sleutelVeld.Sleutel) = sleutelControle)
            End If
            Dim vorigeRijNr As String = Nothing
            ' Falls back to keys handled earlier in this round; the stored id may be empty, for
            ' example in a dry run, so the record counts as seen without a row.
            If bestaandeRij Is Nothing AndAlso ronde.Gezien.TryGetValue(sleutelControle, vorigeRijNr) Then
                geziene = True
                Dim vorigeId As Long
                If Long.TryParse(vorigeRijNr, vorigeId) Then _
                    bestaandeRij = ronde.EigenRijen.FirstOrDefault(Function(x) x.Id = vorigeId)
            End If
        End If

        ' A key seen earlier in the file counts as existing even when no row was found.
        Dim bestaat = bestaandeRij IsNot Nothing OrElse geziene

        ' Overslaan wanneer toevoegmodus maar waarde komt herhaaldelijk voor
        If bestaat AndAlso p.Modus = "toevoegen" Then
            Return New ImportRijUitkomst With {
            .Nummer = r.Nummer, .Sleutel = sleutel, .Actie = "overgeslagen",
            .Id = If(bestaandeRij?.Id.ToString(CultureInfo.InvariantCulture), ""),
            .Melding = If(Not geziene,
                          $"Bestaat al (rij {bestaandeRij?.Id}); enkel nieuwe worden toegevoegd.",
                          "Staat al in een rij erboven.")}
        End If

        ' Ook overslaan wanneer bijwerken maar waarde bestaat niet
        If Not bestaat AndAlso p.Modus = "bijwerken" Then _
            Return New ImportRijUitkomst With {
            .Nummer = r.Nummer, .Sleutel = sleutel, .Actie = "overgeslagen",
            .Melding = If(sleutel = "", "De sleutel is leeg.",
                          "Niet gevonden; enkel bestaande worden bijgewerkt.")}

        ' Maak de rij klaar en schets eventuele wijziging om 'gewijzigd' te kunnen uitdrukken
        Dim nieuw = (bestaandeRij Is Nothing AndAlso Not geziene)
        ' Existing values are copied into a new case-insensitive dictionary, so the cached row
        ' stays untouched until the save succeeds.
        Dim nieuweRij = New EigenRij With {.TabelId = tabel.Id}
        If bestaandeRij IsNot Nothing Then nieuweRij = New EigenRij With {
            .Id = bestaandeRij.Id, .TabelId = tabel.Id,
            .RelatieId = bestaandeRij.RelatieId,
            .ProjectId = bestaandeRij.ProjectId,
            .Waarden = New Dictionary(Of String, String)(bestaandeRij.Waarden, StringComparer.OrdinalIgnoreCase)}
        ' The signature is taken before any change, so that comparing it afterwards can tell
        ' 'updated' from 'unchanged'.
        Dim handtekening = EigenHandtekening(nieuweRij)

        Dim relatieProject = ""

        If tabel.Koppeling = "relatie" Then

            ' The customer is only resolved when a customer column is mapped or the row is new;
            ' otherwise the existing link is kept.
            If {"klantnummer", "klantbtw", "klantemail", "klantid", "klantnaam"}.Any(
                AddressOf p.Gekoppeld) OrElse nieuw Then

                Dim klant = Await KlantAsync(p, ronde, r)
                ' Item3 carries an error message, Item1 the customer id and Item2 a text that is
                ' shown in the outcome.
                If klant.Item3 <> "" Then Return Fout(r, sleutel, klant.Item3)
                nieuweRij.RelatieId = klant.Item1
                relatieProject = klant.Item2

            End If

        ElseIf tabel.Koppeling = "project" Then

            Dim projStam = MappedValue(p, r, "projectkoppeling").Trim
            If projStam <> "" Then
                Dim gevonden As String
                ' The project is checked against the database for each record, and the id returned
                ' by the query is stored rather than the raw text.
                Using conn = Await _services.Database.OpenAsync(Threading.CancellationToken.None)
                    gevonden = Await conn.QueryFirstOrDefaultAsync(Of String) _
                        (sql:="SELECT id FROM TALTENIX.project WHERE id = @project",
                         param:=New With {.project = projStam})
                End Using
                If gevonden Is Nothing Then Return Fout(r, sleutel, $"Project {projStam} bestaat niet.")
                nieuweRij.ProjectId = gevonden
                relatieProject = $"project {gevonden}"
            End If

        End If

        ' Overige velden parsen (waarde id's)
        For Each v In tabel.Velden
            Dim w = MappedValue(p, r, "v_" & v.Sleutel)
            ' Unmapped or empty values leave the existing field value in place.
            If w = "" Then Continue For
            Dim bewaard = BewaardeWaarde(v, w)
            If bewaard.Item2 <> "" Then fouten.Add(bewaard.Item2) : Continue For
            ' Relatie-keuze teruggeven als relatie-id
            If v.Soort = "klant" Then
                ' The customer number is tried first, and the customer id only when the trimmed
                ' value is a plain unsigned integer: "42" tries both, "K-42" only the number.
                Dim klantTreffer = Await ZoekKlantAsync("klantnummer", w)
                If klantTreffer.Item1 = 0 AndAlso Integer.TryParse(w.Trim, NumberStyles.None, CultureInfo.InvariantCulture, Nothing) Then _
                    klantTreffer = Await ZoekKlantAsync("klantid", w)
                If klantTreffer.Item1 = 0 Then fouten.Add($"'{v.Label}': {klantTreffer.Item3}") : Continue For
                nieuweRij.Waarden(v.Sleutel) = klantTreffer.Item1.ToString(CultureInfo.InvariantCulture)
            Else
                nieuweRij.Waarden(v.Sleutel) = bewaard.Item1
            End If
        Next

        ' Regels controleren NA uitvullen van relaties en velden etc.
        If fouten.Count > 0 Then Return Fout(r, sleutel, String.Join(" ", fouten))
        ' Rules run on the fully filled row, so checks that span several fields see the final
        ' values.
        Dim regelFout = EigenRegels.ControleRij(tabel, nieuweRij)
        If regelFout <> "" Then Return Fout(r, sleutel, regelFout)

        ' Of er een verschil is opdat 'gewijzigd' meer betekent dan alleen 'bestaat al'
        Dim wijziging = nieuw OrElse EigenHandtekening(nieuweRij) <> handtekening

        ' Geen opslaan wanneer schrijven False
        Dim nieuweId = nieuweRij.Id
        ' When writing is off, the action is still computed, which lets a preview report what
        ' would happen.
        If schrijven AndAlso wijziging Then
            Try
                ' Only InvalidOperationException becomes a row error; other exceptions propagate
                ' to the caller.
                nieuweId = Await _services.EigenTabellen.BewaarRijAsync(nieuweRij)
            Catch ex As InvalidOperationException
                Return Fout(r, sleutel, ex.Message)
            End Try
            ' Nieuwe id en bijwerken in geheugen
            If bestaandeRij Is Nothing Then
                ' A new row is added to the cache so that later records with the same key find it.
                nieuweRij.Id = nieuweId
                ronde.EigenRijen.Add(nieuweRij)
            Else
                ' The cached row is updated in place so that later lookups see the saved values.
                bestaandeRij.Waarden = nieuweRij.Waarden
                bestaandeRij.RelatieId = nieuweRij.RelatieId
                bestaandeRij.ProjectId = nieuweRij.ProjectId
            End If
        End If

        ' The key maps to the row id, or to an empty string when nothing was saved.
        If sleutelControle <> "" Then ronde.Gezien(sleutelControle) = If(nieuweId <> 0, nieuweId.ToString(CultureInfo.InvariantCulture), "")

        ' The first non-empty mapped field value serves as the display name.
        Dim naam = tabel.Velden.Select(Function(x) MappedValue(p, r, $"v_{x.Sleutel}")) _
            .FirstOrDefault(Function(x) x <> "")

        ' Wat reads for example "Item 12 Alpha · project P1", trimmed when parts are missing.
        Return New ImportRijUitkomst With {
            .Nummer = r.Nummer, .Sleutel = sleutel,
            .Id = If(nieuweId <> 0, nieuweId.ToString(CultureInfo.InvariantCulture), ""),
            .Actie = If(nieuw, "nieuw", If(wijziging, "bijgewerkt", "ongewijzigd")),
            .Wat = $"{tabel.Enkelvoud} {If(nieuweId <> 0, nieuweId.ToString(CultureInfo.InvariantCulture) & " ", "")}{naam}{If(relatieProject <> "", $" · {relatieProject}", "")}".Trim,
            .Melding = If(nieuw, LegeSleutel(p, ronde, sleutel), "")}
    End Function

    Public Async Function BestandAsync(
        p As ImportProfiel,
        pad As String, bron As String,
        Optional naamInLog As String = "") As Task(Of ImportUitkomst)

        ' The timer spans reading and processing, and the logged duration is taken after both.
        Dim klok = Diagnostics.Stopwatch.StartNew
        Dim uitkomst As ImportUitkomst
        Try
            Dim records = LeesBestand(p, pad)
            uitkomst = Await VerwerkAsync(p, records, True)
        Catch ex As Exception
            ' A read or processing failure becomes an outcome message instead of an exception, so
            ' the log call still runs.
            uitkomst = New ImportUitkomst With {.Melding = "Het bestand kon niet gelezen worden: " & ex.Message}
        End Try
        ' Without an explicit log name, the file name without its folder is logged.
        Await LogAsync(p, If(naamInLog <> "", naamInLog, Path.GetFileName(pad)), bron, uitkomst, CInt(klok.ElapsedMilliseconds))
        Return uitkomst
    End Function

End Class
End Namespace
