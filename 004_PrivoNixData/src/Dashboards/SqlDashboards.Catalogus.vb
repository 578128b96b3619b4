' Builds and caches the dashboard dataset catalogue, combining the built-in definitions with one
' definition per custom table that has a matching view. A rebuild runs at most once per 120
' seconds unless forced, and a lock with a second time check lets only one caller rebuild at a
' time. The finished dictionary replaces the previous one as a whole.
Imports System.Threading
Imports PrivoNix.Contract
Imports PrivoNix.Dashboards
Imports PrivoNix.Eigen
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Dashboards

   Partial Public Class SqlDashboards
      Implements Erp.Dashboards.IDashboards

      ''' <summary>
      '''    Bouwt de catalogus op: de ingebouwde bronnen
      '''    plus elke eigen tabel als eigen dashboardbron.
      ''' </summary>
      Private Async Function LaadCatalogusAsync(ByVal annuleer As CancellationToken,
                                                Optional ByVal forceer As Boolean = False) As Task
         ' Fast path without the lock: if the last build is under 120 seconds old and no rebuild
         ' is forced, the cached catalogue stays.
         If Not forceer AndAlso (DateTime.Now - _catalogusOp).TotalSeconds < 120 Then Return
         Await _catalogusSlot.WaitAsync(annuleer)
         Try
            ' Checked again after taking the lock, because another caller may have finished a
            ' rebuild while this one was waiting.
            If Not forceer AndAlso (DateTime.Now - _catalogusOp).TotalSeconds < 120 Then Return
            ' The built-in definitions are built only once and reused on every later refresh.
            If _erp Is Nothing Then _erp = DashboardCatalogus.Erp(_db, _projecten)
            ' A new list is used so that adding the custom definitions does not change _erp
            ' itself.
            Dim defs As New List(Of DatasetDef)(_erp)
            ' Only a SqlException is swallowed; any other error propagates and leaves _defs and
            ' the timestamp unchanged.
            Try
               defs.AddRange(Await EigenDatasetsAsync(annuleer))
            Catch ex As SqlException
               ' Geen eigen tabellen: de catalogus blijft compleet.
            End Try
            ' Keys match case-insensitively; if two definitions share a key, the later one in the
            ' list wins.
            Dim nieuw As New Dictionary(Of String, DatasetDef)(StringComparer.OrdinalIgnoreCase)
            For Each def As DatasetDef In defs
               nieuw(def.Info.Sleutel) = def
            Next
            ' The timestamp is set only after a successful build, so a failed attempt is retried
            ' on the next call.
            _defs = nieuw
            _catalogusOp = DateTime.Now
         Finally
            ' Released in Finally so that an early Return or an exception never leaves the lock
            ' held.
            _catalogusSlot.Release()
         End Try
      End Function


      ''' <summary>
      '''    Bouwt voor elke eigen tabel een datasetdefinitie.
      '''    Alleen een tabel met een aangemaakte view
      '''    krijgt een dataset.
      ''' </summary>
      Private Async Function EigenDatasetsAsync(ByVal annuleer As CancellationToken) As Task(Of List(Of DatasetDef))
         Dim defs As New List(Of DatasetDef)
         ' Without a custom-table service there are no custom datasets.
         If _eigen Is Nothing Then Return defs
         Dim tabellen As List(Of EigenTabel) = Await _eigen.TabellenAsync(False, annuleer)
         If tabellen.Count = 0 Then Return defs
         Dim views As HashSet(Of String)
         Using db = Await _db.OpenAsync(annuleer)
            ' A single query fetches all candidate view names; the LIKE pattern uses [_] so the
            ' underscores match literally.
            views = New HashSet(Of String)(Await db.QueryAsync(Of String)(
               New CommandDefinition(
               "SELECT name FROM sys.views " &
               "WHERE schema_id = SCHEMA_ID(N'TALTENIX') AND name LIKE N'erp[_]eigen[_]v[_]%'",
               cancellationToken:=annuleer)), StringComparer.OrdinalIgnoreCase)
         End Using
         For Each eigen As EigenTabel In tabellen
            ' A table is skipped if its key fails the validity check, since the key is placed
            ' inside a bracketed SQL identifier, or if it has no view.
            If Not EigenRegels.IsGeldigeSleutel(eigen.Sleutel) OrElse
               Not views.Contains("erp_eigen_v_" & eigen.Sleutel) Then Continue For
            Dim def As New DatasetDef With {.Bron = $"TALTENIX.[erp_eigen_v_{eigen.Sleutel}]"}
            def.Info = New DashboardDataset With {
               .Sleutel = "eigen:" & eigen.Sleutel,
               .Naam = eigen.Naam,
               .Groep = "Eigen tabellen",
               .Bron = "eigen",
               .Uitleg = If(eigen.Omschrijving <> "", eigen.Omschrijving,
                            VertaalFuncties.VtF($"De eigen tabel {eigen.Naam}.")),
               .Datum = "aangemaakt",
               .StandaardMaat = "aantal",
               .StandaardPeriode = "altijd",
               .Openen = New DatasetOpenen With {.ModuleSleutel = "eigen:" & eigen.Sleutel}
            }
            ' Each table starts with the EigenVast names reserved, so field columns never reuse
            ' them.
            Dim gebruikt As New HashSet(Of String)(EigenVast, StringComparer.OrdinalIgnoreCase)
            Dim veldNaam As Func(Of String, String) =
               Function(veldSleutel As String) As String
                  ' Example: if "status" is already taken, the column becomes "status_2", then
                  ' "status_3", until the name is free.
                  Dim kolom As String = veldSleutel
                  Dim volgnummer As Integer = 2
                  While Not gebruikt.Add(kolom)
                     kolom = veldSleutel & "_" & volgnummer
                     volgnummer += 1
                  End While
                  Return "f.[" & kolom & "]"
               End Function
            def.Veld("aangemaakt", "Aangemaakt op", "f.[aangemaakt]", "datum")
            def.Veld("aangemaakt_door", "Aangemaakt door", "f.[aangemaakt_door]", "tekst")
            If eigen.Koppeling = "relatie" Then
               def.Veld("relatie", "Klant of leverancier", "f.[relatie]", "tekst")
            End If
            If eigen.Koppeling = "project" Then
               def.Veld("project", "Project", "f.[project]", "tekst")
            End If
            ' Every custom dataset gets a row count measure.
            def.Maat("aantal", "Aantal rijen", "COUNT(*)", "getal", , True)
            ' De eerste keuzekolom wordt de standaardgroepering,
            ' anders de relatie of de maand.
            Dim standaard As String = ""
            For Each veld As EigenVeld In eigen.Velden.Where(Function(x) EigenRegels.IsGeldigeSleutel(x.Sleutel))
               Dim naam As String = veldNaam(veld.Sleutel)
               Dim sleutel As String = "veld:" & veld.Sleutel
               Select Case veld.Soort
                  ' Number and amount fields become sum and average measures rather than fields;
                  ' amounts use the euro unit.
                  Case "getal", "bedrag"
                     Dim eenheid As String = If(veld.Soort = "bedrag", "euro", "getal")
                     def.Maat("som:" & veld.Sleutel, veld.Label & " (som)",
                         $"SUM({naam})", eenheid, , True)
                     def.Maat("gem:" & veld.Sleutel, veld.Label & " (gemiddelde)",
                         $"AVG({naam})", eenheid)
                  Case "datum"
                     def.Veld(sleutel, veld.Label, naam, "datum")
                  Case "janee"
                     def.Veld(sleutel, veld.Label,
                        $"CASE WHEN {naam} = 1 THEN N'Ja' ELSE N'Nee' END", "tekst")
                  Case "klant"
                     ' A customer field shows the column named after its key plus "_naam", and
                     ' that name is reserved too.
                     Dim weergave As String = veldNaam(veld.Sleutel & "_naam")
                     def.Veld(sleutel, veld.Label, weergave, "tekst")
                  Case "lang"
                     ' Lange vrije tekst wordt niet als veld aangeboden.
                  Case Else
                     def.Veld(sleutel, veld.Label, naam, "tekst")
                     ' Only the first choice field becomes the default grouping.
                     If standaard = "" AndAlso veld.Soort = "keuze" Then standaard = sleutel
               End Select
            Next
            ' Otherwise the default is the relation field, when the table is linked to relations,
            ' and otherwise grouping by month.
            def.Info.StandaardGroep = If(standaard <> "", standaard,
               If(def.Info.Veld("relatie") IsNot Nothing, "relatie", "tijd:maand"))
            defs.Add(def)
         Next
         Return defs
      End Function

   End Class

End Namespace
