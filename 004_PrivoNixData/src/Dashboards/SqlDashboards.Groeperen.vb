' Builds grouped dashboard rows and lists of field values for a dataset, either by generating a
' SQL query run through Dapper or, when the definition says the data lives in memory, by filtering
' and grouping loaded rows in .NET. GroeperenAsync picks the path from Plan.Def.IsGeheugen; both
' paths filter with the plan's conditions (Waar for SQL, Geheugenrijen in memory) and give one
' Groepsrij per (G1, G2) key with up to two measures. WaardenAsync checks insight rights and
' returns at most 200 of the most frequent values of one field, sorted alphabetically.
Imports System.Threading
Imports PrivoNix.Dashboards
Imports Dapper

Namespace Dashboards
Partial Public Class SqlDashboards
    Implements IDashboards

    ''' <summary>
    ''' Een dashboards-dataset, gegroepeerd: één rij per unieke (G1, G2)-
    ''' combinatie met de twee geselecteerde maten.
    ''' </summary>
    Private Async Function GroeperenAsync(p As Plan, g1 As String, g2 As String,
                                          bereik As (Vanaf As Date?, TotMet As Date?)) _
                                          As Task(Of List(Of Groepsrij))
        ' In-memory definitions never reach the database; the whole grouping is done by
        ' GroeperenGeheugenAsync.
        If p.Def.IsGeheugen Then
            Return Await GroeperenGeheugenAsync(p, g1, g2, bereik)
        Else
            Dim def = p.Def
            Dim params As New DynamicParameters()
            ' Whether G1 is a time grouping is passed to Waar and decides whether G1 becomes a
            ' time expression on the plan's date field or a text expression.
            Dim tijd = Tijdgroep.IsTijd(g1)
            Dim voorwaarde = Waar(p, params, bereik, tijd)
            Dim t1 = If(g1 = "", "", If(tijd, TijdSql(g1, def.Velden(p.DatumVeld)),
                                         TekstSql(def, g1)))
            Dim t2 = If(g2 = "", "", TekstSql(def, g2))
            Dim m1 = def.Maten(p.Maat1.Sleutel)
            ' Without a second measure the query selects NULL, so M2 maps to Nothing, as
            ' MaatWaarde gives on the in-memory path.
            Dim m2 = If(p.Maat2 Is Nothing, "NULL", def.Maten(p.Maat2.Sleutel))
            Dim sql As String
            ' Without G1 there is no GROUP BY, so the measures aggregate over all filtered rows
            ' into a single row with empty keys.
            If g1 = "" Then
                ' geen groepering: één "groep" met de filtertotalen
                sql = $"SELECT N'' AS G1, N'' AS G2, CAST({m1} AS float) AS M1, CAST({m2} AS float) AS M2 " &
                      $"FROM {def.Bron} AS f WHERE {voorwaarde}"
            Else
                ' With g2 empty, G2 is the constant N'' and only t1 is grouped on, e.g. one row
                ' per time block.
                sql =
                    $"SELECT {t1} AS G1, {(If(g2 = "", "N''", t2))} AS G2, CAST({m1} AS float) AS M1, CAST({m2} AS float) AS M2" & vbLf &
                    $"FROM {def.Bron} AS f WHERE {voorwaarde}" & vbLf &
                    $"GROUP BY {t1}{(If(g2 = "", "", ", " & t2))}"
            End If

            ' The connection is disposed when the Using ends, after the results have been copied
            ' into a list.
            Using con = Await OpenVoorAsync(def)
                Dim alle = Await con.QueryAsync(Of Groepsrij)(
                    New CommandDefinition(sql, params, commandTimeout:=def.Timeout))
                Return alle.ToList()
            End Using
        End If
    End Function

    ''' <summary>
    ''' In-memory pendant van de groepering: haal de rijen op via
    ''' <see cref="DatasetDef.Rijen"/>, filter ze met
    ''' <see cref="Geheugenrijen"/> en groepeer daarna.
    ''' </summary>
    Private Shared Async Function GroeperenGeheugenAsync(p As Plan, g1 As String, g2 As String,
                                          bereik As (Vanaf As Date?, TotMet As Date?)) _
                                          As Task(Of List(Of Groepsrij))
        ' All rows of the dataset are loaded before filtering; this call cannot be cancelled.
        Dim alleRijen = Await p.Def.Rijen(CancellationToken.None)
        Dim gefilterd = Geheugenrijen(p, alleRijen, bereik, Tijdgroep.IsTijd(g1))
        Dim m1 = p.Def.GeheugenMaten(p.Maat1.Sleutel)
        Dim m2 = If(p.Maat2 Is Nothing, Nothing, p.Def.GeheugenMaten(p.Maat2.Sleutel))
        ' The key of a row, as the SQL path gives it: "" without grouping, the yyyy-MM-dd start of
        ' the time block of the date field, or the field's text.
        Dim groepSleutel = Function(r As Dictionary(Of String, Object), g As String) As String
                               ' No grouping gives the same empty key for every row, so all rows
                               ' fall into one group.
                               If g = "" Then Return ""
                               If Tijdgroep.IsTijd(g) Then
                                   Dim d = DatumVan(r, p.DatumVeld)
                                   ' A row without a date value gets the key "" and forms its own
                                   ' group.
                                   Return If(d.HasValue, Tijdgroep.AfKey(Tijdgroep.Begin(g, d.Value)), "")
                               End If
                               Dim v As Object = Nothing
                               ' A row lacking the field also gets the key "".
                               Return If(r.TryGetValue(g, v), Tekst(v), "")
                           End Function
        ' Groups where neither measure yields a value are dropped; the SQL path returns every
        ' group.
        Return gefilterd _
            .GroupBy(Function(r) (G1:=groepSleutel(r, g1), G2:=groepSleutel(r, g2))) _
            .Select(Function(gr) New Groepsrij() With {
                .G1 = gr.Key.G1,
                .G2 = gr.Key.G2,
                .M1 = MaatWaarde(gr, m1),
                .M2 = MaatWaarde(gr, m2)}) _
            .Where(Function(r) Bewaren(r.M1, r.M2)) _
            .ToList()
    End Function

    ''' <summary>De maat over de rijen van een groep; Nothing zonder maat.</summary>
    Private Shared Function MaatWaarde(rijen As IEnumerable(Of Dictionary(Of String, Object)),
                                       maat As Func(Of List(Of Dictionary(Of String, Object)), Double?)) As Double?
        If maat Is Nothing Then Return Nothing
        ' The group is copied into a list because the measure function takes a List.
        Return maat(rijen.ToList())
    End Function

    ''' <summary>Een groep blijft enkel als minstens één maat er een waarde voor geeft.</summary>
    Private Shared Function Bewaren(m1 As Double?, m2 As Double?) As Boolean
        Return m1.HasValue OrElse m2.HasValue
    End Function

    Public Async Function WaardenAsync(dataset As String, veld As String,
                                       context As TegelContext,
                                       Optional annuleer As CancellationToken = Nothing) _
                                       As Task(Of List(Of String)) _
                                       Implements IDashboards.WaardenAsync
        ' A missing context is treated as a default TegelContext.
        If context Is Nothing Then context = New TegelContext()
        ' Without insight rights the caller gets an empty list, not an error.
        If Not DashboardRechten.MagInzicht(dataset, context.IsBeheerder) Then Return New List(Of String)

        Dim def = Await DefAsync(dataset, annuleer)
        ' An unknown dataset or field (Nothing counts as "") gives an empty list, so veld is a
        ' known field before TekstSql uses it.
        If def Is Nothing OrElse Not def.Velden.ContainsKey(If(veld, "")) Then Return New List(Of String)

        ' 200 meest voorkomende waarden, zonder periode-beperking.
        Dim inst As New TegelInstelling() With {.Dataset = dataset, .Periode = "altijd"}
        ' The own-rows restriction applies only when the definition allows it and the context
        ' forces it.
        Dim p As New Plan() With {.Def = def, .Inst = inst, .Ctx = context, .Mijn = def.Info.MijnMogelijk AndAlso context.ForceerMijn}

        If def.IsGeheugen Then
            ' No date range and no time grouping, so only the plan's other conditions filter the
            ' rows.
            Dim rijen = Geheugenrijen(p, Await def.Rijen(annuleer), (Nothing, Nothing), False)
            ' Values are counted case-insensitively; each group keeps the spelling of its first
            ' value, and equal counts keep source order before the 200 are cut.
            Return rijen _
                .Select(Function(r) Convert.ToString(r(veld))) _
                .GroupBy(Function(x) x, StringComparer.OrdinalIgnoreCase) _
                .OrderByDescending(Function(gr) gr.Count()) _
                .Take(200) _
                .Select(Function(gr) gr.Key) _
                .OrderBy(Function(x) x, StringComparer.CurrentCultureIgnoreCase) _
                .ToList()
        End If

        Dim params As New DynamicParameters()
        Dim voorwaarde = Waar(p, params, (Nothing, Nothing), False)
        Dim t1 = TekstSql(def, veld)
        ' Here grouping follows the database's own comparison of the text expression, and TOP
        ' (200) keeps the most frequent.
        Dim sql = $"SELECT TOP (200) {t1} AS W FROM {def.Bron} AS f WHERE {voorwaarde} GROUP BY {t1} ORDER BY COUNT(*) DESC"

        Using con = Await OpenVoorAsync(def)
            Dim values = Await con.QueryAsync(Of String)(
                New CommandDefinition(sql, params, commandTimeout:=def.Timeout, cancellationToken:=annuleer))
            ' The final order is alphabetical, so frequency only decides which values are kept.
            Return values.OrderBy(Function(x) x, StringComparer.CurrentCultureIgnoreCase).ToList()
        End Using
    End Function
End Class

End Namespace
