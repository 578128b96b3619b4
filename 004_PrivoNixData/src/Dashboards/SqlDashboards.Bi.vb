Option Strict On
Option Explicit On

Imports System.Threading
Imports PrivoNix.Dashboards
Imports System.Text.Json
Imports Microsoft.Data.SqlClient


Namespace Dashboards

    Partial Public Class SqlDashboards : Implements IDashboards


#Region "BI"


        ''' <summary><see cref="IDashboards.BiAsync"/></summary>
        Public Async Function BiAsync(Optional opnieuw As Boolean = False) As Task(Of BiToestand) Implements IDashboards.BiAsync
            ' State, including failures and warnings, is reused for 30 minutes; opnieuw forces a
            ' fresh lookup.
            If Not opnieuw AndAlso _bi IsNot Nothing AndAlso (DateTime.Now - _biOp).TotalMinutes < 30 Then
                Return _bi
            End If

            Dim toestand As New BiToestand
            Dim ingesteld As String = ""

            ' 1) Wat is de config-sleutel?
            Try
                If _instellingen IsNot Nothing Then
                    ingesteld = (Await _instellingen.ErpWaardeAsync(BiSleutel)).Trim()
                End If
            Catch ex As SqlException
                ' An unreadable setting counts as not configured, which leads to the automatic
                ' search. Only SQL errors are absorbed here.
                ingesteld = ""
            End Try

            ' 2) Welke TALTENIX-database is de verbonden database?
            Dim taltenix As String = ""
            Try
                ' If the connection string cannot be parsed, the name stays empty and the
                ' comparisons below treat it as a different database.
                taltenix = New SqlConnectionStringBuilder(_db.ConnectionString).InitialCatalog
            Catch
            End Try

            ' 3) Ontdek de BI-database.
            Try

                ' Zoeken als er niets is ingesteld of als opnieuw gezocht moet worden.
                If opnieuw OrElse ingesteld = "" Then
                    ' With opnieuw and a configured name, all databases are searched, and step 4
                    ' then picks the configured one from that list.
                    toestand.Kandidaten = Await ZoekBiDatabasesAsync(taltenix, opnieuw)

                ElseIf ingesteld = "-" Then
                    ' expliciet uit: niets zoeken, niets tonen

                Else
                    ' Alleen de ingestelde database bekijken.
                    Dim kandidaat As BiDatabase = Await BiInfoAsync(ingesteld)
                    If kandidaat IsNot Nothing Then
                        toestand.Kandidaten.Add(kandidaat)
                    End If

                End If

            Catch ex As SqlException
                ' This message can be overwritten by the warnings set in step 4.
                toestand.Melding = VertaalFuncties.Vt("Zoeken naar TALTENIX Inzicht lukte niet: ") & ex.Message
            End Try

            ' 4) Nu de bron bepalen

            If ingesteld = "-" Then

                ' BI property is op uit gezet.
                toestand.Bron = "uit"

            ElseIf ingesteld <> "" Then

                ' Er wordt een specifieke BI database gezocht.
                Dim doel As BiDatabase = toestand.Kandidaten.FirstOrDefault(Function(b) b.Naam = ingesteld)

                ' The name match is case-sensitive, unlike the database comparisons below.
                If doel Is Nothing Then

                    ' De ingestelde database bestaat niet.
                    toestand.Bron = "geen"
                    toestand.Melding =
                        VertaalFuncties.VtF($"De ingestelde BI-database {ingesteld} is niet gevonden (of heeft geen bi.Info).")

                Else

                    ' De ingestelde database bestaat.
                    toestand.Bron = "ingesteld"
                    toestand.Database = doel.Naam

                    ' Een bewaarde BI-database kan bij een andere TALTENIX-database horen dan de
                    ' verbonden; dan lees je de verkeerde gegevens.
                    If Not String.Equals(doel.TaltenixDatabase, taltenix, StringComparison.OrdinalIgnoreCase) Then
                        toestand.Melding =
                        VertaalFuncties.VtF($"Let op: {doel.Naam} leest op TALTENIX-database {doel.TaltenixDatabase}, niet op {taltenix}.")
                    End If

                End If
            Else

                ' Niets ingesteld: kies automatisch uit de kandidaten van de verbonden
                ' TALTENIX-database.

                Dim kandidaten As List(Of BiDatabase) =
                    toestand.Kandidaten _
                    .Where(Function(b) String.Equals(b.TaltenixDatabase, taltenix, StringComparison.OrdinalIgnoreCase)) _
                    .OrderByDescending(Function(x) StringComparer.OrdinalIgnoreCase.Equals(x.TaltenixDatabase, taltenix)) _
                    .ThenBy(Function(x) x.Naam) _
                    .ToList()

                ' Candidates whose AfkomstigVan is the connected database come first, then by
                ' name. For example, connected to A: X (from A) goes before B (from C), even
                ' though B sorts first by name.
                If kandidaten.Count > 0 Then

                    ' Er is een kandidaat. Hij wordt impliciet gekozen.
                    toestand.Bron = "automatisch"
                    toestand.Database = kandidaten(0).Naam

                    ' The first one is still used; the message only asks for an explicit choice.
                    If kandidaten.Count > 1 Then
                        toestand.Melding =
                            VertaalFuncties.VtF($"Er zijn {kandidaten.Count} BI-databases voor {taltenix}: {String.Join(", ", kandidaten.Select(Function(x) x.Naam))}. Kies er één.")
                    End If

                Else

                    ' Er zijn helemaal geen kandidaten beschikbaar.
                    toestand.Bron = "geen"

                End If

            End If

            _bi = toestand
            _biOp = DateTime.Now

            Return toestand

        End Function


        ''' <summary><see cref="IDashboards.BewaarBiAsync"/></summary>
        Public Async Function BewaarBiAsync(database As String) As Task Implements IDashboards.BewaarBiAsync

            If _instellingen Is Nothing Then
                Throw New InvalidOperationException("Geen instellingen om in te bewaren.")
            End If

            ' Bewaar de naam van de BI database.
            ' Leeg laat automatisch kiezen, "-" zet BI uit.
            Await _instellingen.BewaarErpWaardeAsync(BiSleutel, If(database, "").Trim())

            ' Spoel toestand zodat de volgende BiAsync herzoekt.
            Await _biSlot.WaitAsync()
            Try
                _bi = Nothing
                ' Clearing the BI catalogue makes the next DatasetsAsync reload it against the new
                ' choice.
                _biDefs = Nothing
            Finally
                _biSlot.Release()
            End Try
            WisCache()

        End Function


#End Region


#Region "Datasets"

        ''' <summary><see cref="IDashboards.DatasetsAsync"/></summary>
        Public Async Function DatasetsAsync(
                                isBeheerder As Boolean,
                                Optional metBi As Boolean = True,
                                Optional annuleer As CancellationToken = Nothing) _
                            As Task(Of List(Of DashboardDataset)) Implements IDashboards.DatasetsAsync

            Await LaadCatalogusAsync(annuleer, False)

            Dim lijst As List(Of DashboardDataset) = _defs.Values.Select(Function(d) d.Info).ToList()

            ' Datasets van de BI database erbij (alleen catalogus; preview komt later).
            ' Alleen voor beheerders.
            If metBi AndAlso isBeheerder Then
                Await LaadBiCatalogusAsync(annuleer, False)
                Dim biDefs As Dictionary(Of String, DatasetDef) = _biDefs
                If biDefs IsNot Nothing Then
                    lijst.AddRange(biDefs.Values.Select(Function(d) d.Info))
                End If
            End If

            Return lijst

        End Function

        Private Async Function LaadBiCatalogusAsync(annuleer As CancellationToken,
                                Optional forceer As Boolean = False) As Task
            ' Checked once without the lock so cached callers skip the wait, and again inside it
            ' so callers who queued while another loaded reuse that result instead of loading
            ' twice.
            If Not forceer AndAlso _biDefs IsNot Nothing AndAlso
               (DateTime.Now - _biDefsOp).TotalMinutes < 10 Then
                Return
            End If

            ' The Try starts only after the wait succeeds, so a cancelled wait throws without
            ' calling Release.
            Await _biSlot.WaitAsync(annuleer)
            Try
                If Not forceer AndAlso _biDefs IsNot Nothing AndAlso
                   (DateTime.Now - _biDefsOp).TotalMinutes < 10 Then
                    Return
                End If

                Dim defs As New Dictionary(Of String, DatasetDef)(StringComparer.OrdinalIgnoreCase)
                Try
                    ' May return BI state cached for up to 30 minutes, so a database change can
                    ' take that long to show here.
                    Dim toestand As BiToestand = Await BiAsync(False)
                    If toestand.Database <> "" Then
                        For Each def As DatasetDef In Await BiDatasetsAsync(toestand.Database, annuleer)
                            ' Keys compare case-insensitively; a later definition with the same
                            ' key replaces the earlier one.
                            defs(def.Info.Sleutel) = def
                        Next
                    End If
                Catch ex As SqlException
                    ' BI niet bereikbaar of database weg.
                End Try

                ' Cached even when empty: if the BI database is off, missing or unreachable, BI
                ' datasets stay absent for 10 minutes unless forceer is set.
                _biDefs = defs
                _biDefsOp = DateTime.Now
            Finally
                _biSlot.Release()
            End Try
        End Function


#End Region

    End Class

End Namespace
