' Looks up articles for document lines in SQL Server through Dapper: price columns for batches of
' article ids, the default pricing rule for a relation or project, several searches, and the lists
' and details used when a line is added or changed. Every search follows the same path. A search
' method builds an INSERT into the temporary table #kandidaat. VoerUitAsync wraps that INSERT with
' the table creation and the shared details query, reads Artikel rows and translates units.
' Prijzen then fills in the computed price of each article. The public methods open and dispose
' their own connection, while the Friend Shared overloads work on a caller's open connection and
' optional transaction. The PrijsKolommen and AfspraakApply fragments are spliced into both the
' price query and the details query, so both expect the aliases m and g and an @afspraak
' parameter.
Imports Dapper
Imports PrivoNix.Documenten

Namespace Documenten
Public Class SqlArtikelen
    Implements IArtikelen

    ''' <summary>
    ''' Gives the connections and the schema prefix used for the code table. Each public method
    ''' opens its own connection from it and disposes it before returning.
    ''' </summary>
    Private ReadOnly _db As TaltenixDatabase

    Public Sub New(db As TaltenixDatabase)
        _db = db
    End Sub


    Private Shared Function AfspraakVan(p As Prijsbepaling) As String
        Return If(p Is Nothing OrElse Not p.AfspraakGeldt, "", p.Afspraak.Trim())
    End Function

    ''' <summary>
    ''' Adds the m.id column to the price columns so PrijsRij can be the dictionary key in
    ''' PrijzenAsync. The rows are still handed out as ArtikelPrijzen.
    ''' </summary>
    Private Class PrijsRij
        Inherits ArtikelPrijzen
        Property Id As Integer
    End Class

    ''' <summary>
    ''' Changes each article in place and returns the same list instance. Prijsregels.Bereken
    ''' supplies the price, standard price, discount and explanation for each article.
    ''' </summary>
    Private Shared Function Prijzen(lijst As List(Of Artikel), p As Prijsbepaling) As List(Of Artikel)
        For Each artikel As Artikel In lijst
            With Prijsregels.Bereken(p, artikel)
                artikel.Prijs = .Prijs
                artikel.Standaardprijs = .Standaardprijs
                artikel.Korting = .Korting
                ' The earlier price is only mentioned when it exists and differs from the new
                ' price by more than half a cent. For example, a last price of 12.50 against
                ' 12.504 differs by 0.004 and adds nothing. Against 12.60 it appends " · vorige
                ' keer 12.50 (date)". The amount is formatted with the current culture's decimal
                ' separator.
                Dim vorige As String =
                    If(Not artikel.LaatstePrijs.HasValue OrElse Not (Math.Abs(artikel.LaatstePrijs.Value - .Prijs) > 0.005),
                        "", $" · vorige keer {artikel.LaatstePrijs.Value.ToString("0.00")} ({artikel.LaatsteDatum:dd/MM/yyyy})")
                artikel.Prijsbron = .Uitleg & vorige
            End With
        Next
        Return lijst
    End Function

#Region "Prijzen"
    ''' <summary>
    ''' Holds the three sales prices, the group surcharge factor and the five group reductions, with
    ''' NULL read as 0. The fragment needs material aliased as m and the group table as g. Because g
    ''' is left-joined, an article without a group gets zeros.
    ''' </summary>
    Friend Const PrijsKolommen As String = "
    ISNULL(m.sales_price_1, 0) AS Verkoopprijs1, ISNULL(m.sales_price_2, 0) AS Verkoopprijs2, ISNULL(m.sales_price_3, 0) AS Verkoopprijs3,
    ISNULL(g.factor_material, 0) AS GroepToeslag, ISNULL(g.reduction_1, 0) AS GroepKorting1, ISNULL(g.reduction_2, 0) AS GroepKorting2,
    ISNULL(g.reduction_3, 0) AS GroepKorting3, ISNULL(g.reduction_4, 0) AS GroepKorting4, ISNULL(g.reduction_5, 0) AS GroepKorting5"

    Friend Const AfspraakApply As String = "
OUTER APPLY (SELECT TOP (1) ISNULL(pl.unit_price, 0) AS Prijs FROM TALTENIX.sales_estimate_line AS pl
             WHERE @afspraak <> N'' AND pl.invoice_id = @afspraak AND pl.art_type = 1 AND pl.art_id = m.id ORDER BY pl.seq_nr) AS pa"

    ''' <summary>
    ''' Haalt de prijs-kolommen van meerdere artikelen in één keer op.
    ''' Retourneert alleen de nog bestaande artikelen.
    ''' </summary>
    Public Async Function PrijzenAsync(ids As IEnumerable(Of Integer), Optional afspraak As String = "") As Task(Of Dictionary(Of Integer, ArtikelPrijzen)) Implements IArtikelen.PrijzenAsync
        ' Id 0 is dropped and duplicates are removed. When nothing remains, the method returns an
        ' empty dictionary without opening a connection.
        Dim kandidaten As List(Of Integer) = ids.Where(Function(i) i <> 0).Distinct().ToList()
        If kandidaten.Count = 0 Then Return New Dictionary(Of Integer, ArtikelPrijzen)()

        Using conn = Await _db.OpenAsync()
            Return Await PrijzenAsync(conn, Nothing, kandidaten, afspraak)
        End Using
    End Function

    ''' <summary>Versie op een open verbinding, eventueel binnen een transactie; per 1000 artikelen tegelijk.</summary>
    Friend Shared Async Function PrijzenAsync(conn As Microsoft.Data.SqlClient.SqlConnection,
                                              tx As Microsoft.Data.SqlClient.SqlTransaction,
                                              lijst As List(Of Integer), afspraak As String) As Task(Of Dictionary(Of Integer, ArtikelPrijzen))
        ' Ids that no longer exist in material get no key. An empty list skips the loop and
        ' returns an empty dictionary.
        Dim huidig As New Dictionary(Of Integer, ArtikelPrijzen)()
        ' Dapper expands `IN @deel` into one parameter per id, so the ids are sent 1000 at a time.
        ' For example, 2500 ids give batches starting at 0, 1000 and 2000, with 1000, 1000 and 500
        ' ids. A Nothing afspraak is sent as an empty string.
        For start = 0 To lijst.Count - 1 Step 1000
            Dim deel As List(Of Integer) = lijst.Skip(start).Take(1000).ToList()
            Dim rijen = Await conn.QueryAsync(Of PrijsRij)(
                $"
SELECT m.id AS Id, ISNULL(m.catalog_price, 0) AS Catalogusprijs, ISNULL(m.costprice, 0) AS Kostprijs, {PrijsKolommen}, pa.Prijs AS Afspraakprijs
FROM TALTENIX.material AS m LEFT JOIN TALTENIX.[group] AS g ON g.id = m.group_id{AfspraakApply}
WHERE m.id IN @deel", New With {.deel = deel, .afspraak = If(afspraak, "").Trim()}, tx)
            For Each rij In rijen
                ' Assigning through the indexer instead of Add means a repeated id in the list
                ' overwrites its entry instead of throwing.
                huidig(rij.Id) = rij
            Next
        Next
        Return huidig
    End Function
#End Region

#Region "Standaardprijsbepaling"
    ''' <summary>
    ''' Bepaalt de standaardprijsbepaling voor een document van een relatie: die van het project
    ''' (bron = "van het project") of anders die van de klant (bron = "van de klant"), aangevuld
    ''' met de afspraak voor het document.
    ''' </summary>
    Public Async Function StandaardPrijsbepalingAsync(relatieId As Integer, Optional projectId As String = "") As Task(Of Prijsbepaling) Implements IArtikelen.StandaardPrijsbepalingAsync
        Using conn = Await _db.OpenAsync()
            Return Await StandaardPrijsbepalingAsync(conn, Nothing, relatieId, projectId)
        End Using
    End Function

    Friend Shared Async Function StandaardPrijsbepalingAsync(conn As Microsoft.Data.SqlClient.SqlConnection,
                                                             tx As Microsoft.Data.SqlClient.SqlTransaction,
                                                             relatieId As Integer, projectId As String) As Task(Of Prijsbepaling)
        ' ZonderAfspraakAsync returns a new Prijsbepaling, and only after that is the document
        ' agreement for the relation filled in. Doing it in this order means the agreement is
        ' always the one looked up here.
        Dim prijsbepaling = Await ZonderAfspraakAsync(conn, tx, relatieId, projectId)
        prijsbepaling.Afspraak = Await SqlPrijsafspraken.AfspraakVoorDocumentAsync(conn, tx, relatieId, "")
        Return prijsbepaling
    End Function

    ''' <summary>
    ''' De standaardprijsbepaling van een relatie - of van een project van die relatie -, als een
    ''' bepaling zonder afspraak. Zonder project- of klantwaarden: de standaard.
    ''' </summary>
    Friend Shared Async Function ZonderAfspraakAsync(conn As Microsoft.Data.SqlClient.SqlConnection,
                                                     tx As Microsoft.Data.SqlClient.SqlTransaction,
                                                     relatieId As Integer, projectId As String) As Task(Of Prijsbepaling)
        ' Concatenating with "" turns Nothing into "", so a missing or empty project id both skip
        ' the project lookup.
        If projectId & "" <> "" Then
            ' The value tuple is filled by column position. When the project has no row, the
            ' default tuple has DefaultVoorProject 0, so none of the project branches match and
            ' the code falls through to the customer. When a row exists, the SELECT sets that
            ' column to the literal 1.
            Dim standaardwaarden = Await conn.QueryFirstOrDefaultAsync(Of (Wijze As Integer, CatalogusPrijs As Boolean, FactorMateriaal As Double,
                                                 FactorArbeid As Double, FactorMaterieel As Double, FactorOnderaanneming As Double,
                                                 DefaultVoorProject As Integer, OverschrijfbaarVoorProject As Boolean))(
                "
SELECT ISNULL(pricetype, 0), CAST(ISNULL(addition_cp, 0) AS bit), ISNULL(addition_factor_material, 0), ISNULL(addition_factor_labor, 0),
       ISNULL(addition_factor_equipment, 0), ISNULL(addition_factor_subcontract, 0), 1, CAST(ISNULL(addition_group, 0) AS bit)
FROM TALTENIX.followup_cost_standardvalues WHERE project_id = @projectId",
                New With {.projectId = projectId}, tx)
            ' The project flags are checked in a fixed priority. A catalogue-price flag comes
            ' first and gives LijnGebruikenMaar with the four factors. The group flag comes next
            ' and gives PrijsVolgensType. A nonzero pricetype comes last. For example, both flags
            ' at 0 with pricetype 2 gives PrijsVolgensKlant with Prijstype 2.
            If standaardwaarden.DefaultVoorProject = 1 AndAlso standaardwaarden.CatalogusPrijs Then
                Return New Prijsbepaling With {.Wijze = PrijsWijze.LijnGebruikenMaar,
                                               .FactorMateriaal = standaardwaarden.FactorMateriaal, .FactorArbeid = standaardwaarden.FactorArbeid,
                                               .FactorMaterieel = standaardwaarden.FactorMaterieel, .FactorOnderaanneming = standaardwaarden.FactorOnderaanneming,
                                               .Bron = "van het project"}
            ElseIf standaardwaarden.DefaultVoorProject = 1 AndAlso standaardwaarden.OverschrijfbaarVoorProject Then
                Return New Prijsbepaling With {.Wijze = PrijsWijze.PrijsVolgensType, .Bron = "van het project"}
            ElseIf standaardwaarden.DefaultVoorProject = 1 AndAlso standaardwaarden.Wijze <> 0 Then
                Return New Prijsbepaling With {.Wijze = PrijsWijze.PrijsVolgensKlant, .Prijstype = standaardwaarden.Wijze, .Bron = "van het project"}
            End If
        End If

        ' Relation id 0, or a relation that is not found (it reads as (0, 0)), leads to the
        ' standard rule.
        If relatieId <> 0 Then
            Dim relatieGegevens = Await conn.QueryFirstOrDefaultAsync(Of (Prijstype As Integer, Kortingsgroep As Integer))(
                "SELECT ISNULL(price_type, 0), ISNULL(reduction_group, 0) FROM TALTENIX.relation WHERE id = @relatieId",
                New With {.relatieId = relatieId}, tx)
            If relatieGegevens.Prijstype > 0 OrElse relatieGegevens.Kortingsgroep > 0 Then
                Return New Prijsbepaling With {.Wijze = PrijsWijze.PrijsVolgensKlant, .Prijstype = relatieGegevens.Prijstype,
                                               .Kortingsgroep = relatieGegevens.Kortingsgroep, .Bron = "van de klant"}
            End If
        End If
        ' This is reached when there is no project rule and the relation has neither a price type
        ' nor a discount group.
        Return New Prijsbepaling With {.Wijze = PrijsWijze.PrijsVolgensStandaard, .Bron = "standaard"}
    End Function
#End Region

#Region "Zoeken"
    Private Const DetailsSql As String = "
WITH prijzen AS (
    SELECT x.art_id, x.Prijs, x.Datum, ROW_NUMBER() OVER (PARTITION BY x.art_id ORDER BY x.Datum DESC) AS rn
    FROM (
        SELECT l.art_id, l.unit_price AS Prijs, d.[date] AS Datum
        FROM TALTENIX.delivery AS d INNER JOIN TALTENIX.delivery_line AS l ON l.invoice_id = d.id
        WHERE @relatie <> 0 AND d.relation_id = @relatie AND l.art_id IN (SELECT id FROM #kandidaat) AND ISNULL(l.unit_price, 0) <> 0
        UNION ALL
        SELECT l.art_id, l.unit_price, f.[date]
        FROM TALTENIX.invoice AS f INNER JOIN TALTENIX.invoice_line AS l ON l.invoice_id = f.id AND l.type = f.type
        WHERE @relatie <> 0 AND f.relation_id = @relatie AND f.[date] >= DATEADD(year, -3, GETDATE())
          AND l.art_id IN (SELECT id FROM #kandidaat) AND ISNULL(l.unit_price, 0) <> 0
    ) AS x)
SELECT
    m.id AS Id, COALESCE(NULLIF(m.call_id, N''), NULLIF(m.ref, N''), N'') AS Artikelcode,
    {omschrijving} AS Omschrijving, ISNULL(m.unit, N'') AS Eenheid,
    ISNULL(m.catalog_price, 0) AS Catalogusprijs, ISNULL(m.costprice, 0) AS Kostprijs,
    ISNULL(m.recupel_excl, 0) + ISNULL(m.auvibel, 0) + ISNULL(m.bebat, 0) AS Bijdragen,
    ISNULL(m.recupel_excl, 0) AS Recupel, ISNULL(m.auvibel, 0) AS Auvibel, ISNULL(m.bebat, 0) AS Bebat,
    LTRIM(RTRIM(ISNULL(m.account_sales, N''))) AS Rekening, ISNULL(m.project_stage, 0) AS Fase,
    ISNULL(m.vat_code, 0) AS BtwCode, ISNULL(m.sell_quantity, 0) AS Verkoophoeveelheid,
    " & PrijsKolommen & ",
    lp.Prijs AS LaatstePrijs, CAST(lp.Datum AS date) AS LaatsteDatum,
    k.Keer AS KeerGebruikt, pa.Prijs AS Afspraakprijs
FROM #kandidaat AS k
INNER JOIN TALTENIX.material AS m ON m.id = k.id
LEFT JOIN TALTENIX.[group] AS g ON g.id = m.group_id
LEFT JOIN prijzen AS lp ON lp.art_id = m.id AND lp.rn = 1" & AfspraakApply & "
ORDER BY k.Volgorde, CASE WHEN lp.Prijs IS NOT NULL THEN 0 ELSE 1 END, m.call_id;"

    ''' <summary>
    ''' Snelle zoektocht op code: zonder tekst de meest geleverde artikelen van het voorbije jaar,
    ''' anders de treffers op call_id, call_id2 en ref. Retourneert prijzen en toont de prijsbron.
    ''' </summary>
    Public Async Function ZoekSnelAsync(tekst As String, relatieId As Integer, maximum As Integer,
                                        Optional annuleer As Threading.CancellationToken = Nothing,
                                        Optional prijsbepaling As Prijsbepaling = Nothing,
                                        Optional taal As Integer = 0) As Task(Of List(Of Artikel)) Implements IArtikelen.ZoekSnelAsync
        ' Trims the text, and a Nothing text becomes an empty string.
        Dim begin As String = (tekst & "").Trim()
        Dim kandidaten As String
        If begin = "" Then
            ' With no text, the candidates are the articles with the most delivery lines in the
            ' past year, for the relation or for all relations when it is 0. Setting Volgorde to
            ' -Keer makes the ascending sort put the most used first: 12 deliveries (-12) sort
            ' before 5 (-5).
            kandidaten = "
INSERT INTO #kandidaat (id, Keer, Volgorde)
SELECT TOP (@maximum) l.art_id, COUNT(*), 0
FROM TALTENIX.delivery AS d INNER JOIN TALTENIX.delivery_line AS l ON l.invoice_id = d.id
WHERE ISNULL(l.art_id, 0) <> 0 AND d.[date] >= DATEADD(year, -1, GETDATE()) AND (@relatie = 0 OR d.relation_id = @relatie)
GROUP BY l.art_id ORDER BY COUNT(*) DESC;
UPDATE #kandidaat SET Volgorde = -Keer;"
        Else
            ' Matches the text as a prefix of three code columns, and each subquery is capped at
            ' @maximum. GROUP BY keeps one row per id, as the PRIMARY KEY on #kandidaat requires,
            ' with the best rank. For example, a match on both call_id2 and ref gets Volgorde 2.
            kandidaten = "
INSERT INTO #kandidaat (id, Keer, Volgorde)
SELECT TOP (@maximum) id, 0, MIN(v) FROM (
    SELECT TOP (@maximum) id, 1 AS v FROM TALTENIX.material WHERE call_id LIKE @begin
    UNION ALL SELECT TOP (@maximum) id, 2 FROM TALTENIX.material WHERE call_id2 LIKE @begin
    UNION ALL SELECT TOP (@maximum) id, 3 FROM TALTENIX.material WHERE ref LIKE @begin
) AS x GROUP BY id ORDER BY MIN(v);"
        End If
        ' Appending % makes the search a prefix LIKE. Any % or _ typed in the text still acts as a
        ' wildcard.
        Return Prijzen(Await VoerUitAsync(kandidaten, New With {.maximum = maximum, .relatie = relatieId, .begin = begin & "%",
                                                                .afspraak = AfspraakVan(prijsbepaling)}, 30, annuleer, taal), prijsbepaling)
    End Function

    ''' <summary>
    ''' Zoektocht op omschrijving: elk woord van de tekst (minstens 2 tekens, hoogstens 5 woorden)
    ''' moet in de omschrijving voorkomen. Retourneert prijzen en toont de prijsbron.
    ''' </summary>
    Public Async Function ZoekInOmschrijvingAsync(tekst As String, relatieId As Integer, maximum As Integer,
                                                  Optional annuleer As Threading.CancellationToken = Nothing,
                                                  Optional prijsbepaling As Prijsbepaling = Nothing,
                                                  Optional taal As Integer = 0) As Task(Of List(Of Artikel)) Implements IArtikelen.ZoekInOmschrijvingAsync
        ' The text is split on spaces only, and words shorter than two characters are dropped
        ' before the first five are taken. For example, "a rode kabel 3 x" searches for "rode" and
        ' "kabel".
        Dim woorden As List(Of String) = (tekst & "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Where(Function(s) s.Length >= 2).Take(5).ToList()
        ' Een lege of te korte tekst zoekt niets.
        If woorden.Count = 0 Then Return New List(Of Artikel)()
        Dim parameters As New DynamicParameters(New With {.maximum = maximum, .relatie = relatieId, .afspraak = AfspraakVan(prijsbepaling)})

        Dim voorwaarden As New List(Of String)
        ' Each word becomes @w0 to @w4, wrapped in % on both sides. The conditions are joined with
        ' AND, so an article must contain every word.
        For i = 0 To woorden.Count - 1 Step 1
            parameters.Add($"w{i}", "%" & woorden(i) & "%")
            voorwaarden.Add(WoordInOmschrijving($"@w{i}", taal))
        Next
        ' Every hit gets the same Volgorde of 10, so the details query orders them only by earlier
        ' price and then by call_id.
        Dim kandidaten As String = $"
INSERT INTO #kandidaat (id, Keer, Volgorde)
SELECT TOP (@maximum) id, 0, 10 FROM TALTENIX.material WHERE {String.Join(" AND ", voorwaarden)};"
        ' The timeout is 90 seconds here, against 30 for the code search, because a LIKE with a
        ' leading % cannot use an index on the description.
        Return Prijzen(Await VoerUitAsync(kandidaten, parameters, 90, annuleer, taal), prijsbepaling)
    End Function

    ''' <summary>
    ''' Zoekt artikelen in de bibliotheek, eventueel beperkt tot een catalogus of groep. Treffers op
    ''' de code (call_id) komen eerst, dan die op de tweede code (call_id2), en met inOmschrijving
    ''' ook die op de woorden van de omschrijving. Retourneert prijzen en toont de prijsbron.
    ''' </summary>
    Public Async Function BibliotheekAsync(catalogusId As Integer, groepId As Integer, tekst As String, relatieId As Integer, maximum As Integer,
                                           inOmschrijving As Boolean,
                                           Optional annuleer As Threading.CancellationToken = Nothing,
                                           Optional prijsbepaling As Prijsbepaling = Nothing,
                                           Optional taal As Integer = 0) As Task(Of List(Of Artikel)) Implements IArtikelen.BibliotheekAsync
        Dim begin As String = (tekst & "").Trim()
        ' With no catalogue, no group and no text there is nothing to narrow the library, so the
        ' method returns an empty list without a query.
        If catalogusId = 0 AndAlso groepId = 0 AndAlso begin = "" Then Return New List(Of Artikel)()
        Dim parameters As New DynamicParameters(New With {.maximum = maximum, .relatie = relatieId, .cat = catalogusId, .groep = groepId,
                                                          .begin = begin & "%", .afspraak = AfspraakVan(prijsbepaling)})
        ' A catalogue or group value of 0 disables that filter. The same filter is repeated in
        ' every subquery below.
        Dim filters As String = " AND (@cat = 0 OR catalog_id = @cat) AND (@groep = 0 OR group_id = @groep)"

        Dim kandidaten As String
        If begin = "" Then
            ' Geen tekst: de bibliotheek op code opvragen.
            kandidaten = $"
INSERT INTO #kandidaat (id, Keer, Volgorde)
SELECT TOP (@maximum) id, 0, 0 FROM TALTENIX.material WHERE 1 = 1{filters} ORDER BY call_id;"
        Else
            ' Unlike ZoekInOmschrijvingAsync, words are not filtered on length here, so a
            ' one-character word also becomes a condition.
            Dim woorden As List(Of String) = begin.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Take(5).ToList()
            Dim voorwaarden As New List(Of String)
            For i = 0 To woorden.Count - 1 Step 1
                parameters.Add($"w{i}", "%" & woorden(i) & "%")
                voorwaarden.Add(WoordInOmschrijving($"@w{i}", taal))
            Next
            ' Code prefix hits rank 1, second-code prefix hits rank 2, and, only with
            ' inOmschrijving, description hits rank 3. GROUP BY keeps each id once at its best
            ' rank.
            kandidaten = $"
INSERT INTO #kandidaat (id, Keer, Volgorde)
SELECT TOP (@maximum) id, 0, MIN(v) FROM (
    SELECT TOP (@maximum) id, 1 AS v FROM TALTENIX.material WHERE call_id LIKE @begin{filters}
    UNION ALL SELECT TOP (@maximum) id, 2 FROM TALTENIX.material WHERE call_id2 LIKE @begin{filters}
    {If(inOmschrijving, $"UNION ALL SELECT TOP (@maximum) id, 3 FROM TALTENIX.material WHERE {String.Join(" AND ", voorwaarden)}{filters}", "")}
) AS x GROUP BY id ORDER BY MIN(v);"
        End If
        Return Prijzen(Await VoerUitAsync(kandidaten, parameters, 90, annuleer, taal), prijsbepaling)
    End Function

    ' Elke zoektocht vult een tijdelijke tabel met de kandidaat-id's, verrijkt die met prijs-,
    ' eenheid- en gebruiksinformatie en leest rechtstreeks Artikel in.
    Private Async Function VoerUitAsync(kandidaten As String, parameters As Object, timeout As Integer, annuleer As Threading.CancellationToken, taal As Integer) As Task(Of List(Of Artikel))
        ' #kandidaat exists only in this connection's session, so the creation, the search INSERT
        ' and the details SELECT are sent as one batch. Its primary key is why every search groups
        ' by id.
        Dim sql As String = "CREATE TABLE #kandidaat (id int PRIMARY KEY, Keer int, Volgorde int);" & kandidaten & Details(taal)
        Using conn = Await _db.OpenAsync(annuleer)
            ' The INSERT and UPDATE return no result set, so Dapper maps the rows of the final
            ' details SELECT.
            Dim lijst As List(Of Artikel) = (Await conn.QueryAsync(Of Artikel)(New CommandDefinition(sql, parameters, commandTimeout:=timeout, cancellationToken:=annuleer))).ToList()
            ' In een andere taal dan het Nederlands worden de eenheden vertaald.
            If Documenttaal.OfNederlands(taal) <> 1 AndAlso lijst.Count > 0 Then
                ' The unit translations are loaded once per search and only when there are rows to
                ' translate.
                Dim eenheden As List(Of Eenheidvertaling) = Await EenhedenAsync(conn, _db.SchemaPrefix)
                For Each artikel As Artikel In lijst
                    artikel.Eenheid = Documenttaal.VertaalEenheid(artikel.Eenheid, 1, taal, eenheden)
                Next
            End If
            Return lijst
        End Using
    End Function

    ''' <summary>
    ''' For Dutch, the query reads descr_l1. For other languages, it reads the language column from
    ''' Documenttaal.Kolom, and falls back to descr_l1 when that column is blank after trimming.
    ''' </summary>
    Private Shared Function Details(taal As Integer) As String
        Dim kolom As String = "m." & Documenttaal.Kolom(taal)
        Dim omschrijving As String = If(Documenttaal.OfNederlands(taal) = 1, "ISNULL(m.descr_l1, N'')",
            $"CASE WHEN LTRIM(RTRIM(ISNULL({kolom}, N''))) <> N'' THEN {kolom} ELSE ISNULL(m.descr_l1, N'') END")
        Return DetailsSql.Replace("{omschrijving}", omschrijving)
    End Function

    ''' <summary>
    ''' De recuperatie- en heffingsgegevens, de rekening en de fase van een artikel, voor bij de
    ''' toevoeging of wijziging van een lijn: rechtstreeks uit de materialenfiche.
    ''' </summary>
    Public Async Function LijndetailAsync(id As Integer) As Task(Of Artikel) Implements IArtikelen.LijndetailAsync
        ' A nonpositive id returns Nothing without a query, and an unknown id also yields Nothing.
        If id <= 0 Then Return Nothing
        Using conn = Await _db.OpenAsync()
            Return Await conn.QueryFirstOrDefaultAsync(Of Artikel)(
                "
SELECT m.id AS Id, ISNULL(m.recupel_excl, 0) AS Recupel, ISNULL(m.auvibel, 0) AS Auvibel, ISNULL(m.bebat, 0) AS Bebat,
       ISNULL(m.recupel_excl, 0) + ISNULL(m.auvibel, 0) + ISNULL(m.bebat, 0) AS Bijdragen,
       LTRIM(RTRIM(ISNULL(m.account_sales, N''))) AS Rekening, ISNULL(m.project_stage, 0) AS Fase
FROM TALTENIX.material AS m WHERE m.id = @id", New With {.id = id})
        End Using
    End Function

    ''' <summary>
    ''' De verkooprekeningen (code 16) en de projectfasen (code 29, met omschrijving in twee talen),
    ''' om bij de toevoeging of wijziging van een lijn uit te kiezen.
    ''' </summary>
    Public Async Function LijnKeuzesAsync() As Task(Of LijnKeuzes) Implements IArtikelen.LijnKeuzesAsync
        Dim keuzes As New LijnKeuzes()
        Using conn = Await _db.OpenAsync()
            ' The two result sets must be read in the order of their SELECTs. Accounts are the
            ' distinct, non-blank trimmed names of code 16. Phases come from code 29 and skip rows
            ' without descr_l1, and the second description falls back to descr_l1 when it is NULL
            ' or empty.
            Using raster = Await conn.QueryMultipleAsync($"
SELECT DISTINCT LTRIM(RTRIM(descr_l1)) FROM {_db.SchemaPrefix}code WHERE code = 16 AND LTRIM(RTRIM(ISNULL(descr_l1, N''))) <> N'' ORDER BY 1;
SELECT value, LTRIM(RTRIM(ISNULL(descr_l1, N''))), LTRIM(RTRIM(ISNULL(NULLIF(descr_l2, N''), descr_l1))) FROM {_db.SchemaPrefix}code WHERE code = 29 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value;")

                keuzes.Rekeningen = (Await raster.ReadAsync(Of String)()).ToList()
                keuzes.Fasen = (Await raster.ReadAsync(Of (Integer, String, String))()).Select(Function(x) (x.Item1, x.Item2, x.Item3)).ToList()
            End Using
        End Using
        Return keuzes
    End Function

    ''' <summary>
    ''' De naam van de leverancier en de groep (code en omschrijving) van artikelen, per artikel-id.
    ''' </summary>
    Public Async Function LijnInfoAsync(ids As IEnumerable(Of Integer)) As Task(Of Dictionary(Of Integer, (String, String))) Implements IArtikelen.LijnInfoAsync
        ' Nonpositive ids are removed and duplicates collapsed. Ids that are not found in material
        ' get no key in the result.
        Dim lijst As List(Of Integer) = ids.Where(Function(i) i > 0).Distinct().ToList()
        Dim resultaat As New Dictionary(Of Integer, (String, String))()
        If lijst.Count = 0 Then Return resultaat
        Using conn = Await _db.OpenAsync()
            ' The group text is the group code, two spaces and the description, trimmed, so a
            ' group without a code shows only its description. An article without a supplier gets
            ' an empty name.
            For Each rij In Await conn.QueryAsync(Of (Id As Integer, Naam As String, Groep As String))(
                         "
SELECT m.id, ISNULL(l.name, N''), LTRIM(RTRIM(ISNULL(g.call_id, N'') + N'  ' + ISNULL(g.descr_l1, N'')))
FROM TALTENIX.material AS m
LEFT JOIN TALTENIX.relation AS l ON l.id = m.supplier_id
LEFT JOIN TALTENIX.[group] AS g ON g.id = m.group_id
WHERE m.id IN @lijst", New With {.lijst = lijst})
                resultaat(rij.Id) = (rij.Naam, rij.Groep)
            Next
        End Using
        Return resultaat
    End Function

    ''' <summary>
    ''' De meeteenheden van de materiaalfiche met hun vertaling in de documenttalen (L1..L4 uit code 1).
    ''' </summary>
    Public Async Function EenhedenAsync() As Task(Of List(Of Eenheidvertaling)) Implements IArtikelen.EenhedenAsync
        Using conn = Await _db.OpenAsync()
            Return Await EenhedenAsync(conn, _db.SchemaPrefix)
        End Using
    End Function

    ''' <summary>Geladen op een open verbinding, eventueel binnen een transactie, met het voorvoegsel van de codetabel.</summary>
    Friend Shared Async Function EenhedenAsync(conn As Microsoft.Data.SqlClient.SqlConnection, sys As String, Optional tx As Microsoft.Data.SqlClient.SqlTransaction = Nothing) As Task(Of List(Of Eenheidvertaling))
        ' sys is the prefix of the code table. Unit values are cast to int, missing translations
        ' become empty strings, and the rows are ordered by value.
        Dim lijst = Await conn.QueryAsync(Of Eenheidvertaling)($"
SELECT CAST(value AS int) AS Waarde, ISNULL(descr_l1, N'') AS L1, ISNULL(descr_l2, N'') AS L2, ISNULL(descr_l3, N'') AS L3, ISNULL(descr_l4, N'') AS L4
FROM {sys}code WHERE code = 1 ORDER BY value", transaction:=tx)
        Return lijst.ToList()
    End Function

    ''' <summary>
    ''' Voorwaarde dat een zoekterm in de Nederlandse omschrijving of in die van de documenttaal voorkomt.
    ''' </summary>
    Private Shared Function WoordInOmschrijving(parameter As String, taal As Integer) As String
        ' For a non-Dutch language, each term may match either column. The parentheses keep each
        ' OR together when the conditions are joined with AND, for example "(descr_l1 LIKE @w0 OR
        ' x LIKE @w0) AND (descr_l1 LIKE @w1 OR x LIKE @w1)".
        If Documenttaal.OfNederlands(taal) = 1 Then
            Return $"descr_l1 LIKE {parameter}"
        End If
        Return $"(descr_l1 LIKE {parameter} OR {Documenttaal.Kolom(taal)} LIKE {parameter})"
    End Function

#End Region

End Class
End Namespace
