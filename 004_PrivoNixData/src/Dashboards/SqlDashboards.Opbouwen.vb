' Turns grouped rows into the buckets and series of a dashboard tile, and provides the filtering
' behind those rows in two forms: SQL text plus Dapper parameters for database datasets, and LINQ
' filters over lists of dictionaries for in-memory ones. The two paths share one text form for
' keys, with dates as yyyy-MM-dd and other values trimmed, so filter values and group keys compare
' the same way in both. Opbouwen relies on this form when it matches each row's G1 key against the
' bucket keys it builds.
Imports System.Globalization
Imports PrivoNix.Dashboards
Imports Dapper

Namespace Dashboards
    Partial Public Class SqlDashboards
        Implements IDashboards

        ''' <summary>
        ''' Fills r with parallel lists (Sleutels, Labels, Voluit) and one TegelReeks per series
        ''' whose Waarden line up index by index with those lists. Rows whose key has no bucket are
        ''' dropped, or added to the "Overige" bucket when metRest holds.
        ''' </summary>
        Private Shared Sub Opbouwen(r As TegelResultaat, p As Plan, groep As String,
                                    reeks As String, bereik As (Nullable(Of Date), Nullable(Of Date)),
                                    rijen As List(Of Groepsrij))

            Dim optellen = p.Maat1.Optelbaar AndAlso (p.Maat2 Is Nothing OrElse p.Maat2.Optelbaar)
            ' A catch-all bucket is only offered when every measure can be added up and the form
            ' is not "balk".
            Dim metRest = optellen AndAlso p.Inst.Vorm <> "balk"
            r.IsTijd = Tijdgroep.IsTijd(groep)

            Dim info = p.Def.Info
            Dim inst = p.Inst
            ' Clamps Top to 1..50 and uses 10 when it is zero or negative, so Top = 80 gives 50.
            Dim maxN = Math.Max(1, Math.Min(50, If(inst.Top <= 0, 10, inst.Top)))
            Dim sleutels As New List(Of String)
            Dim overige As New HashSet(Of String)
            Dim tonen As List(Of (Sleutel As String, Waarde As Double))

            If p.Maat1.Optelbaar Then
                r.Totaal = rijen.Sum(Function(x) x.M1.GetValueOrDefault)
            End If

            If r.IsTijd Then
                For Each d In Vakken(groep, bereik, rijen)
                    sleutels.Add(d.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
                    r.Labels.Add(Tijdgroep.Label(groep, d))
                    r.Voluit.Add(Tijdgroep.Voluit(groep, d))
                Next
                r.Afgekapt = rijen.Any(Function(x) x.G1Dat Is Nothing)
            Else
                ' Sums M1 per G1 key and uses that total to rank the buckets.
                tonen = rijen.GroupBy(Function(x) x.G1).
                                  Select(Function(g) (g.Key, g.Sum(Function(x) x.M1.GetValueOrDefault))).ToList
                Dim soort = info.Veld(groep)?.Soort

                ' Free-text fields rank by total descending, with ties broken by name. Number
                ' fields sort by numeric value, and date keys sort ordinally, which is
                ' chronological for yyyy-MM-dd.
                tonen = If(Not soort = "datum" AndAlso Not soort = "getal",
                         tonen.OrderByDescending(Function(t) t.Item2).
                               ThenBy(Function(t) t.Item1, System.StringComparer.CurrentCultureIgnoreCase).ToList,
                         If(soort = "getal",
                            tonen.OrderBy(Function(t) Getal(t.Item1)).
                                  ThenBy(Function(t) t.Item1, System.StringComparer.Ordinal).ToList,
                            tonen.OrderBy(Function(t) t.Item1, System.StringComparer.Ordinal).ToList))

                ' Reserves one slot for "Overige" when the list is cut. For example, maxN 10 with
                ' 15 keys and metRest gives 9 named buckets plus "Overige (6)". Without metRest
                ' the first 10 are kept.
                Dim vakAantal = If(tonen.Count > maxN, If(metRest, maxN - 1, maxN), tonen.Count)
                ' Keeps at least one bucket even when maxN is 1 and a slot is reserved.
                vakAantal = Math.Max(1, vakAantal)
                For Each t In tonen.Take(vakAantal)
                    sleutels.Add(t.Sleutel)
                    r.Labels.Add(Label(info, groep, t.Sleutel))
                    r.Voluit.Add(Label(info, groep, t.Sleutel))
                Next
                If tonen.Count > vakAantal Then
                    r.Afgekapt = True
                    For Each t In tonen.Skip(vakAantal)
                        overige.Add(t.Sleutel)
                    Next
                    If metRest Then
                        r.OverigeIndex = sleutels.Count
                        ' Places a Nothing placeholder for the catch-all. OverigeIndex records its
                        ' position, and it is written out as "" in Sleutels.
                        sleutels.Add(Nothing)
                        r.Labels.Add(VtF($"Overige ({overige.Count})"))
                        r.Voluit.Add(VtF($"Overige: {overige.Count} andere"))
                    End If
                End If
            End If
            r.Sleutels = sleutels.Select(Function(s) If(s, "")).ToList

            ' Maps a row key to its bucket index. A Nothing key gives -1. An unknown key goes to
            ' the last slot when metRest holds, and otherwise gets -1, which the loops skip.
            Dim idx As New Func(Of String, Integer)(Function(s) If(s Is Nothing,
                -1, If(sleutels.IndexOf(s) >= 0, sleutels.IndexOf(s), If(metRest, sleutels.Count - 1, -1))))

            ' Without a second grouping there is one series per measure. Maat2 values are summed
            ' too, but only emitted when Maat2 exists.
            If reeks = "" Then
                Dim n1(sleutels.Count - 1) As Double
                Dim n2(sleutels.Count - 1) As Double
                For Each rij In rijen
                    Dim i = idx.Invoke(rij.G1)
                    If i < 0 Then Continue For
                    n1(i) += rij.M1.GetValueOrDefault
                    n2(i) += rij.M2.GetValueOrDefault
                Next
                r.Reeksen.Add(New TegelReeks With {.Naam = p.Maat1.Naam, .Waarden = n1.ToList})
                If p.Maat2 IsNot Nothing Then _
                    r.Reeksen.Add(New TegelReeks With {.Naam = p.Maat2.Naam, .Waarden = n2.ToList})
            Else
                ' Orders the G2 values by their M1 total so that the largest become series. Six or
                ' fewer all get a series. With more, the top five get one, for example 8 values
                ' give 5 series plus "Overige (3)" when Maat1 can be added up.
                Dim kolom = rijen.GroupBy(Function(x) x.G2).
                                  Select(Function(g) (g.Key, g.Sum(Function(x) x.M1.GetValueOrDefault))).
                                  OrderByDescending(Function(t) t.Item2).ToList
                Dim eerste = (From t In kolom Take If(kolom.Count > 6, 5, 6) Select t.Item1).ToList
                Dim meerKolommen = kolom.Count > eerste.Count
                For Each s In eerste
                    Dim n(sleutels.Count - 1) As Double
                    For Each rij In rijen.Where(Function(x) x.G2 = s)
                        Dim i = idx.Invoke(rij.G1)
                        If i < 0 Then Continue For
                        n(i) += rij.M1.GetValueOrDefault
                    Next
                    r.Reeksen.Add(New TegelReeks With {.Naam = Label(info, reeks, s), .Waarden = n.ToList})
                Next
                If meerKolommen AndAlso p.Maat1.Optelbaar Then
                    Dim n(sleutels.Count - 1) As Double
                    For Each rij In rijen.Where(Function(x) Not eerste.Contains(x.G2))
                        Dim i = idx.Invoke(rij.G1)
                        If i < 0 Then Continue For
                        n(i) += rij.M1.GetValueOrDefault
                    Next
                    r.Reeksen.Add(New TegelReeks With {.Naam = $"Overige ({kolom.Count - eerste.Count})",
                                                       .Waarden = n.ToList})
                End If
            End If
        End Sub

        ''' <summary>
        ''' Builds a SQL expression that renders a column as text in the shared key form. ISNULL
        ''' maps NULL to an empty string, date style 23 yields yyyy-mm-dd, and text is trimmed like
        ''' Tekst does in memory.
        ''' </summary>
        Private Shared Function TekstSql(def As DatasetDef, veld As String) As String
            Dim kolom = def.Velden(veld)
            Select Case def.Info.Veld(veld)?.Soort
                Case "datum"
                    Return $"ISNULL(CONVERT(nvarchar(10), CAST({kolom} AS date), 23), N'')"
                Case "getal"
                    Return $"ISNULL(CONVERT(nvarchar(60), {kolom}), N'')"
                Case Else
                    Return $"ISNULL(LTRIM(RTRIM(CONVERT(nvarchar(400), {kolom}))), N'')"
            End Select
        End Function

        ''' <summary>
        ''' Returns the start of the period containing expression d, formatted as yyyy-mm-dd so it
        ''' matches the keys from the time buckets.
        ''' </summary>
        Private Shared Function TijdSql(groep As String, d As String) As String
            Dim start As String
            Select Case groep
                Case "tijd:week"
                    ' Adding @@DATEFIRST + 5 modulo 7 gives the days since Monday under any
                    ' DATEFIRST setting. With DATEFIRST 7, a Sunday has weekday 1, (1+7+5)%7 = 6,
                    ' so it steps back to the preceding Monday.
                    start = $"DATEADD(day, -((DATEPART(weekday, {d}) + @@DATEFIRST + 5) % 7), CAST({d} AS date))"
                Case "tijd:maand"
                    start = $"DATEFROMPARTS(YEAR({d}), MONTH({d}), 1)"
                Case "tijd:kwartaal"
                    ' Gives the first month of the quarter, so Q3 gives (3-1)*3+1 = 7.
                    start = $"DATEFROMPARTS(YEAR({d}), (DATEPART(quarter, {d}) - 1) * 3 + 1, 1)"
                Case "tijd:jaar"
                    start = $"DATEFROMPARTS(YEAR({d}), 1, 1)"
                Case Else
                    start = $"CAST({d} AS date)"
            End Select
            Return $"CONVERT(nvarchar(10), {start}, 23)"
        End Function

        ''' <summary>
        ''' Builds the WHERE clause and adds its parameters to prm. The "1 = 1" seed keeps the
        ''' result valid when nothing else applies.
        ''' </summary>
        Private Shared Function Waar(p As Plan, prm As DynamicParameters,
                                     bereik As (Nullable(Of Date), Nullable(Of Date)),
                                     datumNietLeeg As Boolean) As String
            Dim w As New List(Of String) From {"1 = 1"}
            Dim d = p.Def

            If Not p.DatumVeld = "" Then
                Dim kolom = d.Velden(p.DatumVeld)
                If bereik.Item1.HasValue Then
                    w.Add($"{kolom} >= @van") : prm.Add("van", bereik.Item1.Value.Date)
                End If
                If bereik.Item2.HasValue Then
                    ' The upper bound is exclusive on the day after the end date, so rows with a
                    ' time on the end day still match. An end of 31 March becomes < 1 April.
                    w.Add($"{kolom} < @totNa") : prm.Add("totNa", bereik.Item2.Value.Date.AddDays(1))
                End If
                If datumNietLeeg Then w.Add($"{kolom} IS NOT NULL")
            End If

            Dim i = 0
            ' Skips filters that are null, name an unknown field or have no values. Parameter
            ' numbers f0, f1, … only count filters that are used.
            For Each f In If(p.Inst.Filters, New List(Of TegelFilter))
                If f Is Nothing OrElse Not d.Velden.ContainsKey(If(f.Veld, "")) _
                        OrElse f.Waarden Is Nothing OrElse f.Waarden.Count = 0 Then Continue For
                w.Add($"{TekstSql(d, f.Veld)} {If(f.Niet, "NOT IN", "IN")} @f{i}")
                ' Dapper expands a list parameter into the IN list. Values are trimmed and
                ' de-duplicated to match the trimmed text from TekstSql.
                prm.Add("f" & i, f.Waarden.Select(Function(s) (If(s, "")).Trim).Distinct.ToList)
                i += 1
            Next

            ' d.Server is a SQL condition placed in parentheses, and it is given @mijn and @login
            ' with the current user's name and login.
            If p.Mijn AndAlso Not d.Server = "" Then
                w.Add($"({d.Server})")
                prm.Add("mijn", p.Ctx.GebruikerNaam)
                prm.Add("login", p.Ctx.GebruikerLogin)
            End If
            Return String.Join(" AND ", w)
        End Function

        ''' <summary>
        ''' The in-memory counterpart of TekstSql. It turns null and DBNull into "", writes dates as
        ''' yyyy-MM-dd without time and numbers in invariant culture.
        ''' </summary>
        Private Shared Function Tekst(o As Object) As String
            If o Is Nothing OrElse TypeOf o Is DBNull Then Return ""
            If TypeOf o Is Date Then Return CDate(o).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            If TypeOf o Is Double Then Return CDbl(o).ToString(CultureInfo.InvariantCulture)
            Return Convert.ToString(o, CultureInfo.InvariantCulture).Trim
        End Function

        ''' <summary>
        ''' Text that does not parse becomes negative infinity, so such keys, including "", sort
        ''' before every number.
        ''' </summary>
        Private Shared Function Getal(s As String) As Double
            Dim v As Double
            If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, v) Then Return v
            Return Double.NegativeInfinity
        End Function

        Private Shared Function DatumVan(r As Dictionary(Of String, Object), veld As String) As Nullable(Of Date)
            Dim v As Object = Nothing
            If r.TryGetValue(veld, v) AndAlso TypeOf v Is Date Then Return CDate(v).Date
            Return Nothing
        End Function

        ''' <summary>
        ''' The in-memory counterpart of Waar. It chains lazy Where filters over the rows and runs
        ''' them once at ToList.
        ''' </summary>
        Private Shared Function Geheugenrijen(p As Plan, alle As List(Of Dictionary(Of String, Object)),
                                              bereik As (Nullable(Of Date), Nullable(Of Date)),
                                              datumNietLeeg As Boolean) As List(Of Dictionary(Of String, Object))
            Dim kandidaten = alle.AsEnumerable
            If Not p.DatumVeld = "" Then
                Dim dv = p.DatumVeld
                ' With any bound or datumNietLeeg set, rows without a Date value in the field are
                ' excluded. The end date is inclusive because the row date is cut to its day.
                If bereik.Item1.HasValue OrElse bereik.Item2.HasValue OrElse datumNietLeeg Then
                    kandidaten = kandidaten.Where(
                        Function(r)
                            Dim d = DatumVan(r, dv)
                            Return d.HasValue AndAlso
                                (Not bereik.Item1.HasValue OrElse d.Value >= bereik.Item1.Value) AndAlso
                                (Not bereik.Item2.HasValue OrElse d.Value <= bereik.Item2.Value)
                        End Function)
                End If
            End If

            For Each f In If(p.Inst.Filters, New List(Of TegelFilter))
                If f Is Nothing OrElse Not p.Def.Velden.ContainsKey(If(f.Veld, "")) _
                        OrElse f.Waarden Is Nothing OrElse f.Waarden.Count = 0 Then Continue For
                ' Copies the filter settings into locals for the deferred lambda.
                Dim veld = f.Veld
                Dim waarden = New HashSet(Of String)(f.Waarden.Select(
                    Function(s) (If(s, "")).Trim), StringComparer.OrdinalIgnoreCase)
                Dim niet = f.Niet
                kandidaten = kandidaten.Where(
                    Function(r)
                        Dim waarde As Object = Nothing
                        ' Comparing with niet flips the test for NOT filters. A row lacking the
                        ' field is excluded either way.
                        Return r.TryGetValue(veld, waarde) AndAlso waarden.Contains(Tekst(waarde)) <> niet
                    End Function)
            Next

            ' Keeps rows whose GeheugenMijn column equals the current user's name, ignoring case
            ' under the current culture.
            If p.Mijn AndAlso Not p.Def.GeheugenMijn = "" Then
                Dim mijnKol = p.Def.GeheugenMijn
                Dim naam = p.Ctx.GebruikerNaam
                kandidaten = kandidaten.Where(
                    Function(r)
                        Dim waarde As Object = Nothing
                        Return r.TryGetValue(mijnKol, waarde) AndAlso
                            String.Equals(Tekst(waarde), naam, StringComparison.CurrentCultureIgnoreCase)
                    End Function)
            End If
            Return kandidaten.ToList
        End Function
    End Class
End Namespace
