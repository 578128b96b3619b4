' Reads, creates, saves and searches staff records in the employee table through Dapper. SQL is
' built from the columns in PersoneelVelden that also exist in the table's schema, which is read
' once and cached. HaalAsync loads a row into a BeheerFiche, moves dates it treats as conversion
' artifacts aside under one key prefix, and copies every loaded value under a second prefix.
' BewaarAsync compares current values with those copies so it writes only changed columns. It then
' either inserts a full row with a max-plus-one id or updates only while ts_modif still matches
' the loaded value. The fiche passed to BewaarAsync must therefore come from HaalAsync, or from
' NieuwAsync for a new record.
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Beheer
Imports PrivoNix.Data.Aanmelding
Imports PrivoNix.Data.Beheer
Imports PrivoNix.Data.Relaties
Imports PrivoNix.Personeel
Imports PrivoNix.Relaties

Namespace Personeel


  ''' <summary>
  ''' De SQL-toepassing van <see cref="IPersoneel"/>.
  ''' Alle namen/kolommen komen uit <see cref="PersoneelVelden"/>. Bewaren via een
  ''' INSERT/UPDATE over die kolommen heen (zie <c>BewaarAsync</c>).
  ''' </summary>
  ''' <remarks>
  ''' Meerdere fiches mogen dezelfde naam hebben, inclusief de inactieve: "dit zou moeten kunnen"
  ''' (bv. een vaste medewerker en een intern).
  ''' </remarks>
  Public Class SqlPersoneel
    Implements IPersoneel

    Private Const Tabel As String = "TALTENIX.employee"

    ''' <summary>Voorvoegsels van technische sleutels op de fiche: de oorspronkelijke waarde van een
    ''' bij het laden leeggemaakte datum, en de geladen waarde van elk veld.</summary>
    Private Const OrigineelPrefix As String = "_taltenix_orig_"
    ''' <summary>
    ''' Both prefixes begin with "_taltenix_", which is the test HaalAsync and BewaarAsync use to
    ''' skip technical keys when copying and trimming; a new prefix without it would be treated as
    ''' data.
    ''' </summary>
    Private Const GeladenPrefix As String = "_taltenix_was_"

    ''' <summary>
    ''' Supplies connections, SchemaPrefix and the user name stamped into user_crea and user_modif.
    ''' </summary>
    Private ReadOnly _db As TaltenixDatabase

    ' Schema van TALTENIX.employee, luie cache.
    Private _schema As Dictionary(Of String, (Type As String, Lengte As Integer))

    ' Een bruikbaar "tot wanneer geschikt" uit `med_ability_to`:
    '   (1) Een datum die niet na de indienstdatum ligt, is niet geldig.
    '   (2) Een datum die niet na de aanmaakdatum van het record ligt, is niet geldig.
    ' Gebruikt als kolomuitdrukking en in de filter bij het zoeken.
    Private Const GeschiktTot As String =
      "CASE WHEN e.med_ability_to > ISNULL(e.in_dienst, '19000101') AND CAST(e.med_ability_to AS date) > CAST(ISNULL(e.ts_crea, '19000101') AS date) THEN CAST(e.med_ability_to AS date) END"


    Public Sub New(db As TaltenixDatabase)
      _db = db
    End Sub


    ' ---- Hulp ----

    ''' <summary>De kolommen die het formulier mag tonen: alle pure data-velden die bestaan in
    ''' de employee-tabel van deze database (zonder technische voorvoegselvelden, zonder dubbels)
    ''' en, afhankelijk van <paramref name="metPrijzen"/>, zonder de prijzen.</summary>
    Private Shared Function Kolommen(schema As Dictionary(Of String, (Type As String, Lengte As Integer)),
                                     Optional metPrijzen As Boolean = True) As List(Of String)
      ' Fields whose column starts with "_" exist only on the form (memo, password) and are
      ' handled separately. Distinct keeps one entry when several fields share a column. With
      ' metPrijzen False, price columns are not written in BewaarAsync even if they changed.
      Return PersoneelVelden.Alle _
        .Where(Function(v) Not v.Kolom.StartsWith("_") AndAlso schema.ContainsKey(v.Kolom) _
                           AndAlso (metPrijzen OrElse v.Sectie <> "Prijzen")) _
        .Select(Function(v) v.Kolom) _
        .Distinct(StringComparer.OrdinalIgnoreCase) _
        .ToList()
    End Function

    ''' <summary>Een waarde vergelijkbaar maken voor een vergelijking van een DB- met een UI-waarde.
    ''' Datums naar yyyy-MM-dd (anders vergelijkt ``24/08/2017 00:00:00`` niet met ``24/08/2017``);
    ''' getallen tot invariant en op maximaal 6 decimalen afgerond; tekst rechtstreeks.
    ''' Gebruikt in <c>BewaarAsync</c> om te bepalen of een veld gewijzigd is.</summary>
    Private Shared Function Vergelijkbaar(v As Object) As String
      ' Nothing and DBNull both give "", so an empty text and a null value count as equal and no
      ' change is detected between them.
      If v Is Nothing OrElse TypeOf v Is DBNull Then Return ""
      If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
      If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
      If TypeOf v Is String Then Return CStr(v)
      ' Other values go through Double with at most six decimals, so a Decimal 12.5 and a Double
      ' 12.5000001 both give "12.5" and compare equal.
      Return Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture).ToString("0.######", Globalization.CultureInfo.InvariantCulture)
    End Function

    ' Een databasewaarde mapt naar een (nullable) datum.
    Private Shared Function AlsDatum(v As Object) As Date?
      ' Only a boxed Date maps to a value; DBNull or any other type gives Nothing.
      Return If(TypeOf v Is Date, CType(v, Date?), Nothing)
    End Function

    ' Een databasewaarde mapt naar tekst.
    Private Shared Function AlsTekst(v As Object) As String
      Return If(v IsNot Nothing AndAlso Not TypeOf v Is DBNull, Convert.ToString(v).Trim(), "")
    End Function


    ' ---- Detail ----

    Public Async Function HaalAsync(id As Integer) As Task(Of BeheerFiche) Implements IPersoneel.HaalAsync
      Dim schema = Await SchemaAsync()
      Dim kolomLijst = Kolommen(schema)
      ' The audit and memo columns are always read because they feed the fiche header and the memo
      ' lookup, not the field list.
      Dim sql = $"SELECT id, ts_crea, user_crea, ts_modif, user_modif, memo, {String.Join(", ", kolomLijst.Select(Function(k) $"[{k}]"))} FROM {Tabel} WHERE id = @id"

      Using cn = Await _db.OpenAsync()
        ' The Dapper row is cast to a dictionary so columns can be read by name; an unknown id
        ' returns Nothing.
        Dim rij = DirectCast(Await cn.QueryFirstOrDefaultAsync(sql, New With {.id = id}), IDictionary(Of String, Object))
        If rij Is Nothing Then Return Nothing
        Dim f = New BeheerFiche With {.Id = id, .AangemaaktOp = AlsDatum(rij("ts_crea")),
          .AangemaaktDoor = AlsTekst(rij("user_crea")), .GewijzigdOp = AlsDatum(rij("ts_modif")),
          .GewijzigdDoor = AlsTekst(rij("user_modif"))}
        For Each k In kolomLijst
          f.Waarden(k) = SqlBeheer.NaarApp(rij(k), schema(k).Type)
        Next
        ' Datums van voor 2000, of (buiten in/uit dienst) gelijk aan een aanmaak-, wijzigings- of
        ' indienstdatum, gelden als conversie-artefact: de oorspronkelijke waarde gaat opzij en het veld blijft leeg.
        Dim minimum = {f.AangemaaktOp, f.GewijzigdOp, AlsDatum(f.Waarden.GetValueOrDefault("in_dienst"))}.Where(Function(d) d.HasValue).Select(Function(d) d.Value.Date).ToHashSet()
        For Each kol In kolomLijst
          Dim waarde = f.Waarden(kol)
          Dim inUit = kol = "in_dienst" OrElse kol = "uit_dienst"
          If TypeOf waarde Is Date Then
            Dim datum = CDate(waarde)
            ' Example: ts_crea at 24/08/2017 14:03 and a date field of 24/08/2017 give a match, so
            ' that field is blanked and its value is kept under the original prefix; in_dienst and
            ' uit_dienst are exempt from the match and are blanked only when before 2000.
            If datum.Year < 2000 OrElse (Not inUit AndAlso minimum.Contains(datum.Date)) Then
              f.Waarden(OrigineelPrefix & kol) = waarde
              f.Waarden(kol) = Nothing
            End If
          End If
        Next
        ' The stored postcode carries the country; it is stripped here for display and combined
        ' again in BewaarAsync.
        f.Waarden("zipcode") = RelatieHulp.PostcodeZonderLand(f.Tekst("zipcode"),
          Await RelatieHulp.LandcodeAsync(_db, cn, Nothing, f.Geheel("country")))
        ' The memo column holds the id of a text record; null becomes 0 before reading.
        Dim memoId = If(rij("memo") Is Nothing OrElse TypeOf rij("memo") Is DBNull, 0, Convert.ToInt32(rij("memo")))
        f.Waarden("_memo") = Await Teksten.LeesAsync(cn, memoId)
        ' The password is never loaded; an empty value means BewaarAsync leaves it unchanged.
        f.Waarden("_paswoord") = ""
        ' Derived values are set before the copy below, so they are compared like loaded ones.
        PersoneelVelden.Afleiden(f)
        ' Must run last. ToList is needed because the loop adds keys to the same dictionary. _memo
        ' and _paswoord are copied too, since only "_taltenix_" keys are skipped.
        For Each s In f.Waarden.Keys.Where(Function(x) Not x.StartsWith("_taltenix_")).ToList()
          f.Waarden(GeladenPrefix & s) = f.Waarden(s)
        Next
        Return f
      End Using
    End Function

    Public Async Function NieuwAsync() As Task(Of BeheerFiche) Implements IPersoneel.NieuwAsync
      ' The result is not used here; the call fills the schema cache.
      Await SchemaAsync()
      Dim fiche = New BeheerFiche()
      For Each v In PersoneelVelden.Alle
        Select Case v.Soort
          Case VeldSoort.Geheel, VeldSoort.Bedrag, VeldSoort.Oppervlakte : fiche.Waarden(v.Kolom) = 0
          Case VeldSoort.Logisch : fiche.Waarden(v.Kolom) = False
          Case VeldSoort.Datum : fiche.Waarden(v.Kolom) = Nothing
          Case Else : fiche.Waarden(v.Kolom) = ""
        End Select
      Next
      ' These defaults are set after the loop, so they override the per-kind values.
      fiche.Waarden("fl_active") = True
      fiche.Waarden("aantal_dagen") = 5
      fiche.Waarden("in_dienst") = Date.Today
      Using cn = Await _db.OpenAsync()
        ' When no system row exists, the default tuple gives country and language 0.
        Dim lc = Await cn.QueryFirstOrDefaultAsync(Of (Integer, Integer))($"SELECT ISNULL(country, 0), ISNULL(language, 0) FROM {_db.SchemaPrefix}[system]")
        fiche.Waarden("country") = lc.Item1 : fiche.Waarden("language") = lc.Item2
      End Using
      ' This number is only a proposal; BewaarAsync checks it for uniqueness again.
      fiche.Waarden("call_id") = Await VolgendNummerAsync()
      Return fiche
    End Function

    ''' <summary>Het volgende personeelsnummer (<c>call_id</c>), afgeleid van het hoogste
    ''' bestaande — zie <see cref="Klantnummer.Volgende"/>.</summary>
    Public Async Function VolgendNummerAsync() As Task(Of String) Implements IPersoneel.VolgendNummerAsync
      Using cn = Await _db.OpenAsync()
        ' Sorting by length first makes numeric numbers order by value: "100" beats "99", which
        ' text order alone would rank higher. With no numbered rows, "0" is the base.
        Dim hoogste = Await cn.ExecuteScalarAsync(Of String)(
          "SELECT TOP (1) call_id FROM TALTENIX.employee WHERE ISNULL(call_id, N'') <> N'' ORDER BY LEN(call_id) DESC, call_id DESC")
        If hoogste Is Nothing Then hoogste = "0"
        Return Klantnummer.Volgende(hoogste)
      End Using
    End Function


    ' ---- Bewaren ----

    Public Async Function BewaarAsync(fiche As BeheerFiche, metPrijzen As Boolean) As Task(Of BewaarResultaat) Implements IPersoneel.BewaarAsync
      Dim nieuw As Boolean = (fiche.Id = 0)

      Dim schema = Await SchemaAsync()

      ' Een veld geldt als gewijzigd bij een nieuwe fiche, zonder geladen waarde, of als het
      ' verschilt van de geladen waarde.
      Dim gewijzigd = Function(k As String) As Boolean
                        Dim geladen As Object = Nothing
                        ' On a new fiche every field counts as changed. A key without a loaded
                        ' copy also counts as changed.
                        Return nieuw OrElse Not fiche.Waarden.TryGetValue(GeladenPrefix & k, geladen) OrElse
                          Vergelijkbaar(fiche.Waarden.GetValueOrDefault(k)) <> Vergelijkbaar(geladen)
                      End Function

      ' Gewijzigde tekstvelden trimmen en inkorten tot de kolomlengte.
      For Each k In fiche.Waarden.Keys.Where(Function(x) Not x.StartsWith("_taltenix_")).ToList()
        ' Only changed texts are trimmed and cut. Example: length 10 and " Jan Janssens Junior "
        ' give "Jan Jansse". Columns with no schema entry or a non-positive length are only
        ' trimmed.
        If TypeOf fiche.Waarden(k) Is String AndAlso gewijzigd(k) Then
          Dim tekst = CStr(fiche.Waarden(k)).Trim()
          Dim info As (Type As String, Lengte As Integer) = Nothing
          If schema.TryGetValue(k, info) AndAlso info.Lengte > 0 AndAlso tekst.Length > info.Lengte Then
            tekst = tekst.Substring(0, info.Lengte)
          End If
          fiche.Waarden(k) = tekst
        End If
      Next

      ' Verplichte velden.
      For Each v In PersoneelVelden.Alle.Where(Function(x) x.Verplicht)
        ' The first empty required field ends the save with a message; nothing has been written
        ' yet.
        If fiche.Tekst(v.Kolom).Trim() = "" Then
          Return New BewaarResultaat With {.Id = fiche.Id, .Fout = $"Vul {v.Label.ToLowerInvariant()} in."}
        End If
      Next

      Dim kolomLijst = Kolommen(schema, metPrijzen).Where(gewijzigd).ToList()
      ' zipcode is written together with country further down, not as a plain column.
      kolomLijst.Remove("zipcode") ' gecombineerd met country

      Using cn = Await _db.OpenAsync()

        ' Gelijke naam is geen bezwaar, maar het personeelsnummer wel — zie class remark.
        If gewijzigd("call_id") Then
          ' The duplicate check runs before the transaction starts. Equal names are allowed, but
          ' the same number on another id is refused.
          Dim ander = Await cn.QueryFirstOrDefaultAsync(Of String)(
            "SELECT TOP (1) name FROM TALTENIX.employee WHERE call_id = @nr AND id <> @Id",
            New With {.nr = fiche.Tekst("call_id"), .Id = fiche.Id})
          If ander IsNot Nothing Then
            Return New BewaarResultaat With {.Id = fiche.Id, .Fout = $"Personeelsnummer {fiche.Tekst("call_id")} is al van {ander.Trim()}."}
          End If
        End If

        Using tx = cn.BeginTransaction()

          ' Een veld dat bij het laden als artefact leeggemaakt werd en nog leeg is,
          ' krijgt zijn oorspronkelijke waarde terug.
          Dim waarden = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
          For Each k In kolomLijst
            Dim huidigeWaarde = fiche.Waarden.GetValueOrDefault(k)
            Dim vakOrigineel As Object = Nothing
            ' An entry that is still Nothing and has an original stashed at load time gets that
            ' original written back.
            If huidigeWaarde Is Nothing AndAlso fiche.Waarden.TryGetValue(OrigineelPrefix & k, vakOrigineel) Then
              huidigeWaarde = vakOrigineel
            End If
            waarden(k) = SqlBeheer.NaarDb(huidigeWaarde, schema(k).Type)
          Next


          If gewijzigd("zipcode") OrElse gewijzigd("country") Then
            ' Runs inside the transaction and recombines postcode and country whenever either one
            ' changed.
            waarden("zipcode") = Await RelatieHulp.PostcodeMetLandAsync(_db, cn, tx, fiche.Geheel("country"), fiche.Tekst("zipcode"))
          End If

          ' Paswoord.
          Dim pw = fiche.Tekst("_paswoord")
          ' An empty password keeps the stored one; otherwise only the result of Versleuteld is
          ' stored.
          If pw <> "" Then waarden("password") = TaltenixWachtwoord.Versleuteld(pw)

          ' Interne nota's.
          If gewijzigd("_memo") Then
            Dim memoId As Integer
            If nieuw Then
              memoId = 0
            Else
              ' An existing record's memo id is read inside the transaction. A new record passes
              ' 0, and the id returned by Teksten.BewaarAsync goes into the memo column.
              memoId = Await cn.ExecuteScalarAsync(Of Integer)(
                "SELECT ISNULL(memo, 0) FROM TALTENIX.employee WHERE id = @Id",
                New With {.id = fiche.Id}, tx)
            End If
            waarden("memo") = Await Teksten.BewaarAsync(cn, tx, memoId, fiche.Tekst("_memo"), _db.Gebruiker)
          End If

          ' Niets gewijzigd: niets te bewaren.
          If Not nieuw AndAlso waarden.Count = 0 Then
            ' An existing record with nothing changed is rolled back and reported without an
            ' error.
            tx.Rollback()
            Return New BewaarResultaat With {.Id = fiche.Id}
          End If


          Dim id As Integer = fiche.Id
          If id = 0 Then
            ' Een nieuwe fiche: elke kolom krijgt eerst haar lege standaardwaarde, daarna de ingevulde waarden.
            Dim alle = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            ' The INSERT statement sets these columns itself.
            Dim vast = {"id", "ts_crea", "user_crea", "ts_modif", "user_modif"}
            For Each kol In schema
              If Not vast.Contains(kol.Key, StringComparer.OrdinalIgnoreCase) Then
                Dim leeg = SqlBeheer.LegeWaarde(kol.Value.Type)
                ' Columns whose empty value is DBNull are left out of the INSERT.
                If leeg IsNot DBNull.Value Then
                  alle(kol.Key) = leeg
                End If
              End If
            Next
            For Each w In waarden
              alle(w.Key) = w.Value
            Next
            ' The id is taken inside the same transaction as the INSERT.
            id = Await Nummering.MaxPlusEenAsync(cn, tx, Tabel, "id", 1, "", Nothing)
            Dim param = New DynamicParameters()
            Dim namen = alle.Keys.ToList()
            For i As Integer = 0 To namen.Count - 1
              ' Parameters are named by position (p0, p1, …), and the same namen order builds both
              ' the column list and the VALUES list.
              SqlBeheer.Param(param, "p" & i, alle(namen(i)))
            Next
            param.Add("id", id)
            param.Add("wie", _db.Gebruiker)
            Await cn.ExecuteAsync($"INSERT INTO {Tabel} (id, {String.Join(", ", namen.Select(Function(k) "[" & k & "]"))}, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@id, {String.Join(", ", namen.Select(Function(k, i) "@p" & i))}, GETDATE(), @wie, GETDATE(), @wie)",
              param, tx)
          Else
            ' Optimistische vergrendeling: enkel bewaren als ts_modif nog de geladen waarde heeft.
            Dim param = New DynamicParameters()
            Dim namen = waarden.Keys.ToList()
            For i As Integer = 0 To namen.Count - 1
              SqlBeheer.Param(param, "p" & i, waarden(namen(i)))
            Next
            param.Add("id", id)
            param.Add("wie", _db.Gebruiker)
            ' ts_modif as loaded by HaalAsync; the WHERE clause below refuses the update if
            ' another save changed it since.
            param.Add("vorige", fiche.GewijzigdOp)
            ' The IS NULL branch is needed because "=" never matches two nulls, so a record with
            ' no ts_modif could otherwise never be saved.
            Dim rijen = Await cn.ExecuteAsync($"UPDATE {Tabel} SET {String.Join(", ", namen.Select(Function(k, i) $"[{k}] = @p{i}"))}, ts_modif = GETDATE(), user_modif = @wie
WHERE id = @id AND (ts_modif = @vorige OR (ts_modif IS NULL AND @vorige IS NULL))",
              param, tx)
            ' Zero rows means the record changed or disappeared. The follow-up query runs after
            ' the rollback. A missing row gives a default tuple whose Item1 is Nothing, while
            ' ISNULL guarantees a text for an existing row.
            If rijen <> 1 Then
              tx.Rollback()
              Dim wijziging = Await cn.QueryFirstOrDefaultAsync(Of (String, Date?))("SELECT ISNULL(user_modif, N''), ts_modif FROM TALTENIX.employee WHERE id = @id", New With {.id = id})
              Return New BewaarResultaat With {.Id = id, .Fout = If(wijziging.Item1 Is Nothing, "Deze werknemer bestaat niet meer.",
                $"Deze fiche werd intussen gewijzigd door {wijziging.Item1.Trim()} om {wijziging.Item2:dd/MM/yyyy HH:mm}. Open ze opnieuw.")}
            End If
          End If

          tx.Commit()
          Return New BewaarResultaat With {.Id = id}
        End Using
      End Using
    End Function

    Public Async Function ZetActiefAsync(id As Integer, actief As Boolean) As Task Implements IPersoneel.ZetActiefAsync
      Using cn = Await _db.OpenAsync()
        ' Sets the flag without the ts_modif check but stamps ts_modif, so a fiche opened earlier
        ' fails its next save with the "changed" message.
        Await cn.ExecuteAsync("UPDATE " & Tabel & " SET fl_active = @actief, ts_modif = GETDATE(), user_modif = @wie WHERE id = @id",
                              New With {.id = id, .actief = actief, .wie = _db.Gebruiker})
      End Using
    End Function


    ' ---- Keuzelijsten ----

    Public Async Function KeuzelijstenAsync() As Task(Of Dictionary(Of String, List(Of Keuze))) Implements IPersoneel.KeuzelijstenAsync
      Dim uit = New Dictionary(Of String, List(Of Keuze))(StringComparer.OrdinalIgnoreCase)
      ' A list value like "code:12" yields code 12. All codes are fetched in one query, with
      ' Dapper expanding the IN list.
      Dim codes = PersoneelVelden.Alle.Where(Function(v) v.Lijst.StartsWith("code:")) _
                                     .Select(Function(v) CInt(v.Lijst.Substring(5))).Distinct().ToList()
      Using cn = Await _db.OpenAsync()
        Dim rijen = Await cn.QueryAsync(Of (Integer, Integer, String))(
          $"SELECT code, value, LTRIM(RTRIM(ISNULL(descr_l1, N''))) FROM {_db.SchemaPrefix}code WHERE code IN @codes ORDER BY code, descr_l1",
          New With {.codes = codes})
        For Each c In codes
          ' Every code gets an entry, possibly empty, and rows with an empty description are
          ' dropped.
          uit("code:" & c) = rijen.Where(Function(r) r.Item1 = c AndAlso r.Item3 <> "").Select(Function(r) New Keuze With {.Waarde = r.Item2, .Tekst = r.Item3}).ToList()
        Next

        uit("arbeid") = (Await cn.QueryAsync(Of Keuze)(
          "SELECT id AS Waarde, LTRIM(RTRIM(ISNULL(call_id, N''))) + N' ' + LTRIM(RTRIM(ISNULL(descr_l1, N''))) AS Tekst FROM TALTENIX.labor ORDER BY call_id")).ToList()

        uit("locatie") = (Await cn.QueryAsync(Of Keuze)(
          "SELECT id AS Waarde, LTRIM(RTRIM(ISNULL(location, N''))) AS Tekst FROM TALTENIX.location ORDER BY location")).ToList()

        uit("wagen") = (Await cn.QueryAsync(Of Keuze)(
          "SELECT id AS Waarde, LTRIM(RTRIM(ISNULL(call_id, N''))) + N' ' + LTRIM(RTRIM(ISNULL(descr_l1, N''))) AS Tekst FROM TALTENIX.equipment ORDER BY call_id")).ToList()
      End Using

      uit("geslacht") = New List(Of Keuze) From {
        New Keuze With {.Waarde = 0, .Tekst = "Man"},
        New Keuze With {.Waarde = 1, .Tekst = "Vrouw"}}
      Return uit
    End Function

    Public Async Function RechtenAsync(gebruikerId As Integer) As Task(Of (Prijzen As Boolean, InArchief As Boolean)) Implements IPersoneel.RechtenAsync
      Using cn = Await _db.OpenAsync()
        ' A user id with no row gives (False, False).
        Return Await cn.QueryFirstOrDefaultAsync(Of (Prijzen As Boolean, InArchief As Boolean))(
          $"SELECT CAST(ISNULL(show_employeeprice, 0) AS bit), CAST(ISNULL(allow_passive, 0) AS bit) FROM {_db.SchemaPrefix}[user] WHERE id = @gebruikerId",
          New With {.gebruikerId = gebruikerId})
      End Using
    End Function

    ' ---- Overzicht (fiche-venster) ----

    Public Async Function OverzichtAsync(id As Integer) As Task(Of WerknemerOverzicht) Implements IPersoneel.OverzichtAsync
      Using cn = Await _db.OpenAsync()
        ' @maand is the first of the current month. The previous month is the range from the first
        ' of last month up to @maand, and only the last two years are scanned. The second result
        ' set counts workdocs still open in all four flags.
        Using multi = Await cn.QueryMultipleAsync("
DECLARE @maand date = DATEFROMPARTS(YEAR(GETDATE()), MONTH(GETDATE()), 1);
SELECT ISNULL(SUM(CASE WHEN [date] >= @maand THEN hours ELSE 0 END), 0) AS UrenDezeMaand,
       ISNULL(SUM(CASE WHEN [date] >= DATEADD(month, -1, @maand) AND [date] < @maand THEN hours ELSE 0 END), 0) AS UrenVorigeMaand,
       CAST(MAX([date]) AS date) AS LaatsteWerkdag
FROM TALTENIX.followup_labor_analytical WHERE employee_id = @id AND [date] >= DATEADD(year, -2, @maand);
SELECT COUNT(DISTINCT w.id) FROM TALTENIX.workdoc_employee AS we JOIN TALTENIX.workdoc AS w ON w.id_identity = we.id_workdoc
WHERE we.employee_id = @id AND ISNULL(w.fl_finished, 0) = 0 AND ISNULL(w.fl_canceled, 0) = 0 AND ISNULL(w.fl_invoice, 0) = 0 AND ISNULL(w.fl_transfered, 0) = 0;",
          New With {.id = id})

          ' The two reads follow the statement order in the batch.
          Dim uit = Await multi.ReadFirstAsync(Of WerknemerOverzicht)()
          uit.WerkbonnenOpen = Await multi.ReadFirstAsync(Of Integer)()
          Return uit
        End Using
      End Using
    End Function

    ' ---- Zoeken ----

    ' Het schema van TALTENIX.employee, eenmaal opgevraagd en dan gecachet.
    Private Async Function SchemaAsync() As Task(Of Dictionary(Of String, (Type As String, Lengte As Integer)))
      ' Filled on first use and then reused for the lifetime of this instance.
      If _schema Is Nothing Then _schema = Await SqlBeheer.SchemaLezenAsync(_db, Tabel)
      Return _schema
    End Function

    Public Async Function ZoekAsync(tekst As String, filter As WerknemerFilter) As Task(Of List(Of WerknemerKort)) Implements IPersoneel.ZoekAsync
      Dim propFilter As String
      Select Case filter
        Case WerknemerFilter.Actief : propFilter = "ISNULL(e.fl_active, 0) = 1"
        Case WerknemerFilter.InActief : propFilter = "ISNULL(e.fl_active, 0) = 0"
        ' Matches active staff whose fitness date falls before today plus 31 days, including dates
        ' already past, or who leave within that window. A null fitness date never satisfies the
        ' comparison.
        Case WerknemerFilter.Geschikt : propFilter = $"ISNULL(e.fl_active, 0) = 1 AND ({GeschiktTot} < DATEADD(day, 31, CAST(GETDATE() AS date))
                         OR (e.uit_dienst >= CAST(GETDATE() AS date) AND e.uit_dienst < DATEADD(day, 31, CAST(GETDATE() AS date))))"
        Case Else : propFilter = "1 = 1"
      End Select

      ' An empty @t switches off the text search and leaves only the archive and status filters.
      Dim sql = $"
SELECT e.id AS Id, ISNULL(e.call_id, N'') AS Nummer, ISNULL(e.name, N'') AS Naam, ISNULL(e.functie, N'') AS Functie, ISNULL(e.department, N'') AS Afdeling,
       ISNULL(NULLIF(e.mobile, N''), ISNULL(e.tel, N'')) AS Gsm, ISNULL(e.email, N'') AS Email,
       CAST(e.in_dienst AS date) AS InDienst, CAST(e.uit_dienst AS date) AS UitDienst, {GeschiktTot} AS GeschiktTot,
       CAST(ISNULL(e.fl_active, 0) AS bit) AS IsActief, CAST(CASE WHEN ISNULL(e.login, N'') <> N'' THEN 1 ELSE 0 END AS bit) AS HeeftLogin
FROM TALTENIX.employee AS e
WHERE ISNULL(e.fl_archive, 0) = 0 AND {propFilter}
  AND (@t = N'' OR e.name LIKE @p OR e.call_id LIKE @p OR e.functie LIKE @p OR e.department LIKE @p OR e.mobile LIKE @p OR e.email LIKE @p OR e.city LIKE @p)
ORDER BY e.name"

      tekst = If(tekst, "").Trim()

      Using cn = Await _db.OpenAsync()
        Dim rijen = Await cn.QueryAsync(Of WerknemerKort)(sql,
          New With {.t = tekst, .p = "%" & tekst.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]") & "%"})
        Return rijen.ToList()
      End Using
    End Function

  End Class

End Namespace
