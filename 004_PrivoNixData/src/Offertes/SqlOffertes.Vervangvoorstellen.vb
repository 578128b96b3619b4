' Builds replacement proposals for quote articles and reads the stored conversion definitions.
' VervangVoorstellenAsync runs the given from/to pairs over each article's code and description.
' It then looks for other rows in the same library table that carry the rewritten code or contain
' words from the replacement text, scores them and keeps the best per article. OmzettingenAsync
' lists the rows of erp_omzetting, reading each row's pair list from JSON. Both methods open their
' own connection through _db and dispose it on exit.
Option Strict On

Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Dapper
Imports PrivoNix.Artikelen
Imports PrivoNix.Lijsten
Imports PrivoNix.Offertes

Namespace Offertes

    Partial Public Class SqlOffertes
        Implements IOffertes, IWeergavebron

        ''' <inheritdoc/>
        Public Async Function VervangVoorstellenAsync(artikels As IEnumerable(Of (soort As Integer, id As Integer)),
                                                      wissels As IList(Of (vroeger As String, door As String))) As Task(Of Dictionary(Of String, VervangVoorstel)) Implements IOffertes.VervangVoorstellenAsync
            Dim resultaat As New Dictionary(Of String, VervangVoorstel)()

            ' Without pairs nothing can change, so an empty dictionary is returned before any
            ' connection is opened.
            If wissels Is Nothing OrElse wissels.Count = 0 Then Return resultaat

            ' Example: a door text "A-12 x" splits into "A", "12" and "x", and only "12" survives
            ' the length filter. Across all pairs at most three distinct terms are kept, compared
            ' case-insensitively.
            Dim zoekTermen As List(Of String) = wissels.SelectMany(Function(w) Regex.Split(If(w.door, ""), "[^\p{L}\p{N}]+")) _
                                                       .Where(Function(t) t.Length >= 2) _
                                                       .Distinct(StringComparer.CurrentCultureIgnoreCase).Take(3).ToList()

            Using db As Microsoft.Data.SqlClient.SqlConnection = Await _db.OpenAsync()

                ' Only types 1 to 5 with a positive id are handled, duplicates are dropped, and at
                ' most 300 articles are processed per call.
                For Each artikel In artikels.Where(Function(a) a.soort >= 1 AndAlso a.soort <= 5 AndAlso a.id > 0).Distinct().Take(300)

                    ' First throws if no library table has this type, so every type from 1 to
                    ' 5 must be present.
                    Dim bibliotheektabel = Bibliotheektabellen.First(Function(a) a.soort = artikel.soort)

                    ' Where the table has no brand, supplier or base column, the query selects a
                    ' literal 0. A non-zero value below therefore implies that the column exists.
                    Dim rij As (artikel_code As String, omschrijving As String, merk As Integer, leverancier As Integer, categorie As Integer) = Await db.QueryFirstOrDefaultAsync(Of (String, String, Integer, Integer, Integer)) _
                        ($"
SELECT ISNULL(CAST(x.call_id AS nvarchar(100)), N''), ISNULL(CAST(x.descr_l1 AS nvarchar(max)), N''),
       {If(bibliotheektabel.kol_brand = "", "0", $"ISNULL({bibliotheektabel.kol_brand}, 0)")}, {If(bibliotheektabel.kol_suppl = "", "0", $"ISNULL({bibliotheektabel.kol_suppl}, 0)")},
       {If(bibliotheektabel.kol_base = "", "0", $"ISNULL({bibliotheektabel.kol_base}, 0)")}
FROM TALTENIX.{bibliotheektabel.tabel} AS x WHERE x.id = @Id", New With {.Id = artikel.id})

                    ' If no row matches, Dapper yields the default tuple, whose strings are
                    ' Nothing, so the article is skipped.
                    If rij.artikel_code Is Nothing Then Continue For

                    Dim nieuweCode As String = Offertevervangen.Wissel(rij.artikel_code, wissels).Trim()
                    Dim nieuweOmschrijving As String = Offertevervangen.Wissel(rij.omschrijving, wissels)
                    ' Both sides are trimmed and compared case-insensitively, so a change only in
                    ' spacing or case does not count as a code change.
                    Dim codeWijziging As Boolean = Not nieuweCode.Equals(rij.artikel_code.Trim(), StringComparison.OrdinalIgnoreCase)

                    ' Articles that the pairs leave untouched get no proposal and cost no further
                    ' queries.
                    If Not codeWijziging AndAlso nieuweOmschrijving = rij.omschrijving Then Continue For

                    Dim selectief As String
                    ' The description search is narrowed to the first non-zero grouping, in the
                    ' order brand, supplier, category.
                    If rij.merk <> 0 Then
                        selectief = $"{bibliotheektabel.kol_brand} = @Merk"
                    ElseIf rij.leverancier <> 0 Then
                        selectief = $"{bibliotheektabel.kol_suppl} = @Lev"
                    ElseIf rij.categorie <> 0 Then
                        selectief = $"{bibliotheektabel.kol_base} = @Cat"
                    Else
                        ' For type 1 without any grouping, "1 = 0" switches the description search
                        ' off (see the check before the second query). Other types search the
                        ' whole table.
                        selectief = If(artikel.soort = 1, "1 = 0", "1 = 1")
                    End If
                    Dim params = New With {.Id = artikel.id, .Merk = rij.merk, .Lev = rij.leverancier, .Cat = rij.categorie, .doelCode = nieuweCode}

                    ' The named fields become parameters, and @w0..@w2 are added as LIKE patterns.
                    Dim dp = New DynamicParameters(params)
                    Dim omsWheres As New List(Of String)
                    ' The conditions are later joined with AND, so a candidate's description must
                    ' contain every term.
                    For w As Integer = 0 To zoekTermen.Count - 1
                        dp.Add($"w{w}", $"%{zoekTermen(w)}%")
                        omsWheres.Add($"x.descr_l1 LIKE @w{w}")
                    Next

                    Dim selectKolommen As String = $"x.id, ISNULL(CAST(x.call_id AS nvarchar(100)), N''), ISNULL(CAST(x.descr_l1 AS nvarchar(max)), N''), ISNULL(CAST(x.unit AS nvarchar(20)), N''),
       CAST({bibliotheektabel.kol_price} AS float), {If(bibliotheektabel.kol_base = "", "0", $"ISNULL({bibliotheektabel.kol_base}, 0)")}"
                    Dim kandidaten As New List(Of (Id As Integer, Code As String, Omschrijving As String, Eenheid As String, Kostprijs As Double, Categorie As Integer))

                    ' 1. Code-match: als de artikelcode veranderd is, probeer dan twintig
                    '    records uit dezelfde tabel met de nieuwe code te vinden.
                    If codeWijziging AndAlso nieuweCode <> "" Then
                        ' Exact-code candidates: at most 20 rows, excluding the article itself,
                        ' with a 60-second command timeout.
                        kandidaten.AddRange(Await db.QueryAsync(Of (Integer, String, String, String, Double, Integer)) _
                            (New CommandDefinition($"SELECT TOP (20) {selectKolommen} FROM TALTENIX.{bibliotheektabel.tabel} AS x WHERE x.call_id = @doelCode AND x.id <> @Id",
                             dp, Nothing, 60)))
                    End If

                    ' 2. Omschrijvingsmatch: zoek binnen hetzelfde merk, dezelfde leverancier of categorie
                    '    naar records waarvan de omschrijving de nieuwe woorden bevat.
                    If omsWheres.Count > 0 AndAlso nieuweOmschrijving <> rij.omschrijving AndAlso selectief <> "1 = 0" Then
                        ' At most 300 description candidates, run only when the description
                        ' actually changed.
                        kandidaten.AddRange(Await db.QueryAsync(Of (Integer, String, String, String, Double, Integer)) _
                            (New CommandDefinition($"SELECT TOP (300) {selectKolommen} FROM TALTENIX.{bibliotheektabel.tabel} AS x WHERE {selectief} AND {String.Join(" AND ", omsWheres)} AND x.id <> @Id",
                             dp, Nothing, 60)))

                    End If

                    ' Scoor en kies beste kandidaat. Bij een code-wijziging scoort een exact-code-match
                    ' hoog, ongeacht het verschil in omschrijving.
                    Dim beste As VervangVoorstel = Nothing
                    For Each kandidaat In kandidaten
                        Dim score As Double
                        ' Only an exact code match after a code change reaches 1.0.
                        If codeWijziging AndAlso kandidaat.Code.Trim().Equals(nieuweCode, StringComparison.OrdinalIgnoreCase) Then
                            score = 1.0
                        Else
                            ' Other candidates are capped at 0.99. Example: a Gelijkenis value of
                            ' 0.98 plus the 0.02 same-category bonus gives 1.00, which is cut to
                            ' 0.99.
                            score = Math.Min(0.99, Offertevervangen.Gelijkenis(nieuweOmschrijving, kandidaat.Omschrijving) +
                                             If(rij.categorie <> 0 AndAlso kandidaat.Categorie = rij.categorie, 0.02, 0.0))
                        End If

                        ' The strict comparison keeps the first of equal scores, and code
                        ' candidates are added first, so they win ties.
                        If beste Is Nothing OrElse score > beste.Score Then
                            beste = New VervangVoorstel With {.Type = artikel.soort, .Id = kandidaat.Id, .Code = kandidaat.Code, .Omschrijving = kandidaat.Omschrijving, .Eenheid = kandidaat.Eenheid, .Kostprijs = kandidaat.Kostprijs, .Score = score}
                        End If
                    Next

                    ' Proposals below 0.6 are dropped. Example: 0.58 plus the category bonus
                    ' reaches exactly 0.6 and is kept.
                    If beste IsNot Nothing AndAlso beste.Score >= 0.6 Then
                        resultaat.Item(Offerteacties.ArtikelSleutel(artikel.soort, artikel.id)) = beste
                    End If

                Next

                Return resultaat

            End Using

        End Function

        ''' <inheritdoc/>
        Public Async Function OmzettingenAsync() As Task(Of List(Of Omzetting)) Implements IOffertes.OmzettingenAsync
            Using db = Await _db.OpenAsync()

                ' OBJECT_ID with type 'U' checks that a user table of this name exists, so
                ' databases without it do not raise an error.
                Dim bestaat As Integer = Await db.ExecuteScalarAsync(Of Integer) _
                    ("SELECT CASE WHEN OBJECT_ID(N'TALTENIX.erp_omzetting', N'U') IS NULL THEN 0 ELSE 1 END")

                If bestaat = 0 Then Return New List(Of Omzetting)

                ' GewijzigdOp falls back to the creation timestamp when no modification time is
                ' stored.
                Dim rijen = Await db.QueryAsync(Of OmzettingRij) _
                                ("
SELECT id AS Id, naam AS Naam, zoek AS Zoek, vervang AS Vervang, paren AS Paren, ISNULL(user_crea, N'') AS AangemaaktDoor, ISNULL(ts_modif, ts_crea) AS GewijzigdOp
FROM TALTENIX.erp_omzetting ORDER BY naam")

                ' A NULL Paren column is read as "[]", and a JSON literal null deserializes to
                ' Nothing, which is also turned into an empty list. Malformed JSON makes
                ' JsonSerializer throw.
                Return rijen.Select(
                    Function(x) New Omzetting With {
                        .Id = x.Id,
                        .Naam = x.Naam,
                        .Zoek = x.Zoek,
                        .Vervang = x.Vervang,
                        .AangemaaktDoor = x.AangemaaktDoor,
                        .GewijzigdOp = x.GewijzigdOp,
                        .Paren = If(JsonSerializer.Deserialize(Of List(Of OmzettingPaar))(If(x.Paren, "[]")), New List(Of OmzettingPaar))}).ToList()
            End Using
        End Function

    End Class
End Namespace
