' Builds dashboard dataset definitions from the views in the bi schema of a BI database, resolves
' a dataset key to its definition, and computes a tile result through a shared cache.
' BiDatasetsAsync reads the catalog of view columns and turns each column into a field or measure
' according to its SQL type, then chooses a default date, grouping, period and an optional "mine"
' filter. DefAsync sends keys starting with "bi:" to the BI catalogue and all other keys to the
' regular catalogue, reloading that catalogue before it gives up. BerekenAsync checks rights,
' resolves the definition, then reuses or replaces a cached task for each cache key; failed
' results are removed so the next call computes again.
Imports System.Threading
Imports PrivoNix.Contract
Imports PrivoNix.Dashboards
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Dashboards

    Partial Public Class SqlDashboards

        ''' <summary>Elk view in het schema bi van de BI-database als eigen
        ''' dataset: datums en tekst als velden, getallen als maten.</summary>
        Private Async Function BiDatasetsAsync(database As String, annuleer As CancellationToken) As Task(Of List(Of DatasetDef))
            Dim kolommen As List(Of BiKolom)
            Using verbinding = Me.BiVerbinding(database)
                Await verbinding.OpenAsync(annuleer)
                Dim sql As String = vbLf & "SELECT v.name AS ViewNaam, c.name AS Kolom, t.name AS Soort" & vbLf &
                    "FROM sys.views AS v INNER JOIN sys.columns AS c ON c.object_id = v.object_id INNER JOIN sys.types AS t ON t.user_type_id = c.user_type_id" & vbLf &
                    "WHERE v.schema_id = SCHEMA_ID(N'bi') ORDER BY v.name, c.column_id"
                ' The query is buffered, so all rows are read before the connection closes. ORDER
                ' BY keeps each view's columns in column_id order, and GroupBy keeps that order,
                ' which decides the "first text column" below.
                kolommen = (Await verbinding.QueryAsync(Of BiKolom)(New CommandDefinition(sql, Nothing, Nothing, Nothing, Nothing, CommandFlags.Buffered, annuleer))).ToList()
            End Using

            Dim defs As New List(Of DatasetDef)
            For Each groep In kolommen.GroupBy(Function(k) k.ViewNaam)
                If Not NietTonen.Contains(groep.Key) Then
                    ' The view name is bracketed by Haakjes before it becomes the query source;
                    ' these datasets get a 180-second timeout.
                    Dim def As New DatasetDef With {.Bron = "bi." & Haakjes(groep.Key), .Database = database, .Timeout = 180}
                    ' A view counts as heavy when it is listed in ZwareViews or has already been
                    ' recorded in TraagGebleken.
                    def.Info = New DashboardDataset With {
                        .Sleutel = "bi:" & groep.Key,
                        .Naam = Leesbaar(groep.Key),
                        .Groep = "TALTENIX Inzicht",
                        .Bron = "bi",
                        .Uitleg = VertaalFuncties.VtF($"De view bi.{groep.Key} van TALTENIX Inzicht (database {database}). Enkel lezen."),
                        .Zwaar = ZwareViews.Contains(groep.Key) OrElse TraagGebleken.ContainsKey(groep.Key)
                    }
                    ' Every BI dataset gets this row-count measure, which is set as the default
                    ' measure further down.
                    def.Maat("aantal", "Aantal rijen", "COUNT(*)", "getal", "", True, False)

                    'De eerste tekstkolom die geen sleutel is, wordt de standaardgroep.
                    Dim groepVeld As String = ""
                    For Each kolom In groep
                        Dim expressie As String = "f." & Haakjes(kolom.Kolom)
                        ' Technical means the name ends in "ID" (case-sensitive) or "Volgorde"
                        ' (any case), so "KlantID" is technical but "Klantid" is not. Technical
                        ' numbers get neither a field nor a measure. Technical text still becomes
                        ' a field but can never be the default group.
                        Dim technisch As Boolean = kolom.Kolom.EndsWith("ID", StringComparison.Ordinal) OrElse kolom.Kolom.EndsWith("Volgorde", StringComparison.OrdinalIgnoreCase)
                        If Datumtypes.Contains(kolom.Soort) Then
                            def.Veld(kolom.Kolom, Leesbaar(kolom.Kolom), expressie, "datum", "", "")
                        ElseIf Getaltypes.Contains(kolom.Soort) Then
                            If Not technisch Then
                                If Tijdnamen.Contains(kolom.Kolom) Then
                                    def.Veld(kolom.Kolom, Leesbaar(kolom.Kolom), expressie, "getal", "", "")
                                Else
                                    Dim formaat As String = RaadFormaat(kolom.Kolom)
                                    ' A column whose guessed format is "procent" gets only the
                                    ' average measure and no sum. Casting to float makes AVG over
                                    ' an integer column return fractions instead of an integer
                                    ' result.
                                    If formaat <> "procent" Then
                                        def.Maat("som:" & kolom.Kolom, Leesbaar(kolom.Kolom) & " (som)", String.Format("SUM(CAST({0} AS float))", expressie), formaat, "", True, False)
                                    End If
                                    def.Maat("gem:" & kolom.Kolom, Leesbaar(kolom.Kolom) & " (gemiddelde)", String.Format("AVG(CAST({0} AS float))", expressie), formaat, "", False, False)
                                End If
                            End If
                        Else
                            def.Veld(kolom.Kolom, Leesbaar(kolom.Kolom), expressie, "tekst", "", "")
                            If groepVeld = "" AndAlso Not technisch Then
                                groepVeld = kolom.Kolom
                            End If
                        End If
                    Next

                    Dim datumvelden As List(Of DatasetVeld) = def.Info.Datumvelden
                    ' The date field is the one with key "Datum", otherwise "Maand", otherwise
                    ' none. Keys are matched case-insensitively and only among date fields.
                    def.Info.Datum = If(datumvelden.FirstOrDefault(Function(v) v.Sleutel.Equals("Datum", StringComparison.OrdinalIgnoreCase))?.Sleutel,
                                        If(datumvelden.FirstOrDefault(Function(v) v.Sleutel.Equals("Maand", StringComparison.OrdinalIgnoreCase))?.Sleutel, ""))
                    def.Info.StandaardMaat = "aantal"
                    ' For example, a view with columns Naam (text) and Datum (date) groups by
                    ' Naam. A view with only Datum groups by month, and one with neither has no
                    ' default group.
                    def.Info.StandaardGroep = If(groepVeld <> "", groepVeld, If(def.Info.Datum <> "", "tijd:maand", ""))
                    def.Info.StandaardPeriode = If(def.Info.Datum <> "", "12maanden", "altijd")

                    Dim rollen As String() = New String() {"Projectleider", "Medewerker", "Offertemaker"}
                    ' Only the first role in array order that exists as a column sets the filter,
                    ' so a view with both Projectleider and Medewerker filters on Projectleider.
                    For Each rol As String In rollen
                        If groep.Any(Function(k) k.Kolom.Equals(rol, StringComparison.OrdinalIgnoreCase)) Then
                            def.Server = String.Format("f.{0} = @mijn", Haakjes(rol))
                            def.Info.MijnMogelijk = True
                            def.Info.MijnTekst = VertaalFuncties.VtF($"Enkel waar ik de {rol.ToLowerInvariant()} ben")
                            Exit For
                        End If
                    Next

                    defs.Add(def)
                End If
            Next

            Return defs
        End Function

        ''' <summary>De definitie bij een sleutel; leest de catalogus opnieuw
        ''' als de sleutel (nog) niet gekend is.</summary>
        Private Async Function DefAsync(sleutel As String, annuleer As CancellationToken) As Task(Of DatasetDef)
            Dim def As DatasetDef = Nothing
            ' A null key is treated as empty. BI keys are matched case-insensitively, and after
            ' one catalogue load they get no second attempt.
            If If(sleutel, "").StartsWith("bi:", StringComparison.OrdinalIgnoreCase) Then
                Await Me.LaadBiCatalogusAsync(annuleer, False)
                ' The field is read once, so the null check and the lookup use the same
                ' dictionary.
                Dim biDefs = Me._biDefs
                Return If(biDefs IsNot Nothing AndAlso biDefs.TryGetValue(sleutel, def), def, Nothing)
            End If

            ' Other keys are tried from memory, then after a load with False, then after a load
            ' with True. Nothing is returned only when all three lookups miss.
            If Me._defs.TryGetValue(If(sleutel, ""), def) Then Return def
            Await Me.LaadCatalogusAsync(annuleer, False)
            If Me._defs.TryGetValue(If(sleutel, ""), def) Then Return def
            Await Me.LaadCatalogusAsync(annuleer, True)
            Return If(Me._defs.TryGetValue(If(sleutel, ""), def), def, Nothing)
        End Function

        Public Async Function BerekenAsync(instelling As TegelInstelling, context As TegelContext, Optional vernieuwen As Boolean = False, Optional ookZwaar As Boolean = False, Optional annuleer As CancellationToken = Nothing) As Task(Of TegelResultaat) Implements IDashboards.BerekenAsync
            If instelling Is Nothing Then
                Return New TegelResultaat With {.Melding = "Geen instelling."}
            End If
            If context Is Nothing Then
                context = New TegelContext()
            End If
            ' When costs are hidden at database level, a new context with KostVerborgen set
            ' replaces the caller's context. The cache key below is built from this context.
            If Me._db.KostprijzenVerborgen AndAlso Not context.KostVerborgen Then
                context = New TegelContext With {
                    .GebruikerNaam = context.GebruikerNaam,
                    .GebruikerLogin = context.GebruikerLogin,
                    .MagKost = context.MagKost,
                    .KostVerborgen = True,
                    .IsBeheerder = context.IsBeheerder,
                    .ForceerMijn = context.ForceerMijn,
                    .Vandaag = context.Vandaag
                }
            End If
            ' The rights check runs before any database work.
            If Not DashboardRechten.MagInzicht(instelling.Dataset, context.IsBeheerder) Then
                Return New TegelResultaat With {.Melding = "De cijfers van TALTENIX Inzicht zijn enkel voor beheerders."}
            End If

            Dim def As DatasetDef
            Try
                ' Only SqlException is turned into a message; other exceptions reach the caller.
                def = Await Me.DefAsync(instelling.Dataset, annuleer)
            Catch ex As SqlException
                Return New TegelResultaat With {.Melding = VertaalFuncties.Vt("De gegevens lezen lukte niet: ") & ex.Message}
            End Try

            If def Is Nothing Then
                Dim dataset As String = If(instelling.Dataset, "")
                ' The message is chosen by key prefix, which is compared case-sensitively here,
                ' unlike in DefAsync.
                Return New TegelResultaat With {.Melding = If(dataset.StartsWith("bi:"), "TALTENIX Inzicht (de BI-database) is niet gevonden of staat uit.",
                                                           If(dataset.StartsWith("eigen:"), "Deze eigen tabel bestaat niet meer.", "Kies welke gegevens deze tegel toont."))}
            End If

            ' Substring(3) removes the three-character "bi:" prefix so the key can be matched
            ' against the view names in TraagGebleken.
            Dim zwaar As Boolean = def.Info.Zwaar OrElse (def.Database <> "" AndAlso TraagGebleken.ContainsKey(def.Info.Sleutel.Substring(3)))
            Dim sleutel As String = CacheSleutel(instelling, context)
            Dim item As CacheItem = Nothing
            ' The cache is used unless a refresh is both requested and allowed. A heavy dataset is
            ' refreshed only when ookZwaar is also true; otherwise its cached result is served.
            If Not (vernieuwen AndAlso (Not zwaar OrElse ookZwaar)) AndAlso Me._cache.TryGetValue(sleutel, item) Then
                ' Light entries stay valid for 60 seconds, so a 75-second-old entry is recomputed.
                ' Heavy entries have no age limit.
                If zwaar OrElse (Date.Now - item.Tijd).TotalSeconds < 60 Then
                    ' This is read before awaiting, so UitCache is true only when the result was
                    ' already finished. Joining a task that is still running counts as a fresh
                    ' result.
                    Dim uitCache As Boolean = item.Taak.IsCompleted
                    Try
                        ' WaitAsync lets this caller stop waiting without cancelling the shared
                        ' task.
                        Dim vorig As TegelResultaat = Await item.Taak.WaitAsync(annuleer)
                        If vorig.Melding = "" Then
                            ' The copy keeps the change to UitCache off the cached object that
                            ' other callers share.
                            Dim kopie As TegelResultaat = vorig.Kopie()
                            kopie.UitCache = uitCache
                            Return kopie
                        End If
                    Catch ex As OperationCanceledException When annuleer.IsCancellationRequested
                        ' Only the caller's own cancellation propagates. Any other failure of the
                        ' cached task is swallowed and leads to a new computation.
                        Throw
                    Catch
                    End Try
                End If
            End If

            Dim nieuw As New CacheItem With {.Tijd = Date.Now}
            ' The settings are copied, and the task is not given the caller's token, so it keeps
            ' running and stays usable for other callers after this one cancels.
            nieuw.Taak = Me.RekenVeiligAsync(def, instelling.Kopie(), context)
            Me._cache(sleutel) = nieuw
            Dim resultaat As TegelResultaat = Await nieuw.Taak.WaitAsync(annuleer)
            If resultaat.Melding <> "" Then
                ' The pair overload removes the key only while it still maps to this item, so a
                ' newer entry stored by a concurrent call survives.
                Me._cache.TryRemove(New KeyValuePair(Of String, CacheItem)(sleutel, nieuw))
            End If
            Return resultaat
        End Function

    End Class

End Namespace
