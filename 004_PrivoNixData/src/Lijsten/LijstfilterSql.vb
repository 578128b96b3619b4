Imports PrivoNix.Lijsten
Imports Dapper
Imports System.Collections.Generic
Imports System.Linq

Namespace Lijsten
''' <summary>
''' Vertaalt de opgebouwde <see cref="Lijstfilter"/> naar een WHERE-clausule
''' met DB-veldnamen. De aanroeper levert een naamdict (filterveldnaam → SQL-expressie,
''' {p} als parameter-placeholder) en optioneel een datum-, bedrag- en actiefkolom.
''' Zo delen alle aanroepers dezelfde filterlogica
''' en -gedrag (+/−, meerdere waarden per veld, datumperiode, bedragvenster).
''' </summary>
Public Module LijstfilterSql

    ''' <param name="extra">De gebouwde filter, of Nothing.</param>
    ''' <param name="velden">Naamdict: filterveldnaam → SQL-expressie (met {p} als placeholder).</param>
    ''' <param name="datumKolom">Kolom voor de datumperiode; lege string schakelt dat uit.</param>
    ''' <param name="p">Parameterverzameling waaraan de filterwaarden worden toegevoegd.</param>
    ''' <param name="voorvoegsel">Parameternaam-voorvoegsel; maak dit uniek per aanroep.</param>
    ''' <param name="zonderVeld">Filterveld dat genegeerd wordt omdat het via een
    ''' andere route is afgehandeld; zo komt dezelfde filter niet dubbel in de clausule.</param>
    ''' <param name="bedragKolom">Numerieke kolom voor het bedragvenster (bedrag).
    ''' Leeg laten om het filter uit te schakelen.</param>
    ''' <param name="actiefKolom">Logische kolom voor de standaardvoorwaarde
    ''' "actief": enkel actieve rijen worden opgenomen. Een inactieve rij wordt toch
    ''' opgenomen wanneer de zoekterm niet leeg is en exact gelijk is aan een van de
    ''' nummerkolommen. Zet Lijstfilter.OokPassief om de hele
    ''' voorwaarde over te slaan. Leeg laten impliceert dat alle rijen volstaan.</param>
    ''' <param name="nummerKolom">Kolommen waarover de zoekterm (ook) een
    ''' passieve rij kan treffen, gescheiden door | (bv. "Nummer|Code").
    ''' De kolomwaarde wordt zonder omringende spaties exact met de zoekterm
    ''' vergeleken. Leeg laten laat enkel actieve rijen toe.</param>
    ''' <param name="zoekParameter">Naam van de parameter die de zoekterm
    ''' bevat.</param>
    Public Function Waar(extra As Lijstfilter,
                         velden As IDictionary(Of String, String),
                         datumKolom As String,
                         p As DynamicParameters,
                         voorvoegsel As String,
                         Optional zonderVeld As String = "",
                         Optional bedragKolom As String = "",
                         Optional actiefKolom As String = "",
                         Optional nummerKolom As String = "",
                         Optional zoekParameter As String = "tekst") As String
        ' This parameter is never added here; the caller must supply it under this name.
        Dim zoekTerm = $"@{zoekParameter}"
        ' Empty parts of the | list are dropped, so "" or "|" gives no number alternatives.
        Dim nummerVoorwaarden =
            String.Join(" OR ", nummerKolom.Split("|"c, StringSplitOptions.RemoveEmptyEntries).
                Select(Function(k) $"LTRIM(RTRIM({k})) = {zoekTerm}"))
        ' NULL counts as active. An inactive row passes only when the search term is non-empty and
        ' equals a trimmed number column. With no number columns, only active rows pass.
        ' OokPassief drops the condition; a missing filter keeps it.
        Dim sqlActief = If(actiefKolom <> "",
                    If(extra?.OokPassief, "",
                        $" AND (ISNULL({actiefKolom}, 1) <> 0{If(nummerVoorwaarden = "", ")", $" OR ({zoekTerm} <> N'' AND ({nummerVoorwaarden})))")}"), "")

        ' Without a filter, only the active condition can apply.
        Return If(extra Is Nothing,
                    sqlActief,
                    WaarFilters(extra, velden, datumKolom, p, voorvoegsel, zonderVeld, bedragKolom) & sqlActief)
    End Function

    Private Function WaarFilters(extra As Lijstfilter,
                        velden As IDictionary(Of String, String),
                        datumKolom As String,
                        p As DynamicParameters,
                        voorvoegsel As String,
                        zonderVeld As String,
                        bedragKolom As String) As String
        Dim voorwaarden As New List(Of String)
        Dim nr As Integer

        ' Excluded values reuse the included-value logic, wrapped in NOT.
        For Each deel In {(extra.Enkel, False), (extra.Zonder, True)}
            For Each paar In deel.Item1
                If paar.Value.Count = 0 OrElse
                    String.Equals(paar.Key, zonderVeld, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim expressie As String = Nothing
                ' Fields without an SQL expression are silently ignored.
                If Not velden.TryGetValue(paar.Key, expressie) Then Continue For

                ' One counter across both lists keeps names unique, e.g. f0, f1, f2.
                Dim naam = $"{voorvoegsel}{nr}"
                nr += 1
                ' All values go in as one array parameter, so the expression must accept a list
                ' (Dapper expands arrays for IN).
                p.Add(naam, paar.Value.ToArray())
                Dim voorwaarde = expressie.Replace("{p}", "@" & naam)
                voorwaarden.Add(If(deel.Item2, $"NOT ({voorwaarde})", $"({voorwaarde})"))
            Next
        Next

        If datumKolom <> "" Then
            Dim periode = extra.Datums(Date.Today)
            If periode.Item1 IsNot Nothing Then
                ' Fixed suffixes collide if two calls share the prefix on the same parameters.
                p.Add(voorvoegsel & "van", periode.Item1.Value)
                voorwaarden.Add($"{datumKolom} >= @{voorvoegsel}van")
            End If
            If periode.Item2 IsNot Nothing Then
                ' The end date is inclusive: end 31 March becomes < 1 April, so times on the 31st
                ' still match.
                p.Add(voorvoegsel & "tot", periode.Item2.Value.AddDays(1))
                voorwaarden.Add($"{datumKolom} < @{voorvoegsel}tot")
            End If
        End If
        If bedragKolom <> "" Then
            If extra.BedragVan IsNot Nothing Then
                p.Add(voorvoegsel & "bvan", extra.BedragVan.Value)
                voorwaarden.Add($"{bedragKolom} >= @{voorvoegsel}bvan")
            End If
            If extra.BedragTot IsNot Nothing Then
                p.Add(voorvoegsel & "btot", extra.BedragTot.Value)
                voorwaarden.Add($"{bedragKolom} <= @{voorvoegsel}btot")
            End If
        End If

        ' The leading " AND " lets the caller append this to an existing condition.
        Return If(voorwaarden.Count <> 0, " AND " & String.Join(" AND ", voorwaarden), "")
    End Function
End Module
End Namespace
