' Handles three profile actions in the imports screen: processing a profile's folder now, deleting
' the current profile, and showing the import log. MapNuAsync saves the profile first, runs an
' import over its folder, then fills _melding with a summary and _uitkomst with each result.
' VerwijderAsync asks for confirmation, deletes through the service, clears _huidig and reloads.
' LogboekAsync shows the log in a dialog, either for one profile or for all when the id is 0. A
' double-click on a row opens DetailsAsync, which reads that entry's JSON details into a per-row
' table.
Imports System.Text.Json
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Data
Imports PrivoNix.Data.Importeren
Imports PrivoNix.Afdrukken
Imports PrivoNix.Importeren

Partial Public Class ImportsView
    Inherits UserControl

#Region "Profielen: verwerken, verwijderen"

    ''' <summary>Verifieer, verwerk de map, toon wat er ingelezen/verwerkt werd in het scherm.</summary>
    Private Async Function MapNuAsync() As Task
        ' Eerst bewaren, zodat het lezen exact doet wat hier staat.
        If Not Await BewaarAsync(True) Then Return

        ' The profile is read only after a successful save. An empty Map stops here before any
        ' import runs.
        Dim profiel = _huidig
        If profiel.Map = "" Then
            _melding.Text = "Geef eerst de map."
            Return
        End If

        _melding.Text = "Bezig…"
        Try
            ' A new import executor is built for each run.
            Dim uitkomst = Await ImportUitvoeren.MaakImportUitvoerder(_diensten, False).MapAsync(profiel, 100)
            ' The old results are cleared only after the import returns. If it throws, the
            ' previous results stay on screen.
            _uitkomst.Children.Clear()
            ' The executor's own message comes first, followed by a space. Then comes either the
            ' no-files text or a count. For example, Bestanden=3 and MetFout=1 gives "3
            ' bestand(en) verwerkt, 1 met een fout (in de submap fout)."
            _melding.Text = If(uitkomst.Melding <> "", uitkomst.Melding & " ",
                "") &
              If(uitkomst.Bestanden = 0, Vt("Er stond geen bestand klaar (bestanden die nog geen 10 seconden oud zijn, wachten even)."),
                 VtF($"{uitkomst.Bestanden} bestand(en) verwerkt{If(uitkomst.MetFout > 0, VtF($", {uitkomst.MetFout} met een fout (in de submap fout)"), "")}."))
            ' Alle ingelezen bestanden in het scherm.
            For Each rij In uitkomst.Uitkomsten
                ' Each result is a pair, passed on as its two parts.
                ToonUitkomst(rij.Item1, rij.Item2, False)
            Next
        Catch ex As Exception
            _melding.Text = Vt("De map verwerken lukte niet: ") & ex.Message
        End Try
    End Function

    ''' <summary>Verwijder het huidige profiel (na bevestigen). Wat al ingelezen is en het logboek blijven.</summary>
    Private Async Function VerwijderAsync() As Task
        Dim profiel = _huidig
        ' Nothing is deleted when there is no profile or its Id is 0.
        If profiel Is Nothing OrElse profiel.Id = 0 Then Return

        Dim keuze = Await Dialoog.VraagAsync(Me, "Profiel verwijderen",
            VtF($"Het profiel '{profiel.Naam}' verwijderen? Wat al ingelezen is, blijft; het logboek ook."), New String() {"Annuleren", "Verwijderen"})
        ' The answer is an index into the button array, so only 1 ("Verwijderen") goes on. Any
        ' other answer cancels.
        If keuze <> 1 Then Return
        Try
            Await _diensten.Importprofielen.VerwijderAsync(profiel.Id)
            ' _huidig is cleared before reloading, so nothing still points at the deleted profile.
            _huidig = Nothing
            _editor.Content = Kaart.CreateTextBlock(VtF($"'{profiel.Naam}' is verwijderd."), "Muted")
            Await LaadAsync(0)
        Catch ex As Exception
            _melding.Text = Vt("Verwijderen lukte niet: ") & ex.Message
        End Try
    End Function

#End Region

#Region "Logboek"

    ''' <summary>Het logboek van één profiel: wat erin ging, wat ervan werd gezet, met wat erin stond. Een rij is dubbel te klikken voor wat er met die rij gebeurde.</summary>
    Private Async Function LogboekAsync(profielId As Integer) As Task
        Dim tabel As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .Height = 520}
        tabel.Columns.Add(Kolom.Tekst("Tijd", "Tijd", 120, 0, "{0:dd/MM HH:mm:ss}"))
        ' Id 0 means the log of all profiles, so only then is a Profiel column needed.
        If profielId = 0 Then tabel.Columns.Add(Kolom.Tekst("Profiel", "Profiel", 150, 0, Nothing))
        tabel.Columns.Add(Kolom.Lang("Bestand", "Bestand", 160, Nothing, 1, True))
        tabel.Columns.Add(Kolom.Tekst("Hoe", "BronTekst", 95, 0, Nothing))
        tabel.Columns.Add(Kolom.Badge(Of PrivoNix.Importeren.ImportLogRegel)("Uitkomst", Function(r) r.UitkomstTekst, 100))
        tabel.Columns.Add(Kolom.Tekst("Nieuw", "Nieuw", 64, 0, Nothing))
        tabel.Columns.Add(Kolom.Tekst("Bijgew.", "Bijgewerkt", 70, 0, Nothing))
        tabel.Columns.Add(Kolom.Tekst("Fout", "Fouten", 56, 0, Nothing))
        tabel.Columns.Add(Kolom.Lang("Melding", "Melding", 200, Nothing, 2, True))
        tabel.Columns.Add(Kolom.Tekst("Door", "Door", 100, 0, Nothing))
        tabel.Columns.Add(Kolom.Tekst("Pc", "Pc", 100, 0, Nothing))
        Try
            ' At most 500 entries are requested. If loading fails, only the message is set and no
            ' dialog opens.
            tabel.ItemsSource = Await _diensten.Importprofielen.LogboekAsync(profielId, 500)
        Catch ex As Exception
            _melding.Text = Vt("Logboek laden lukte niet: ") & ex.Message
            Return
        End Try
        ' The handler reads SelectedItem, so it relies on the double-tapped row having become the
        ' selection.
        AddHandler tabel.DoubleTapped,
            Async Sub(s, e)
                Dim regel = TryCast(tabel.SelectedItem, PrivoNix.Importeren.ImportLogRegel)
                If regel IsNot Nothing Then Await DetailsAsync(regel)
            End Sub

        Dim inhoud As New StackPanel With {.Spacing = 8}
        inhoud.Children.Add(Kaart.CreateTextBlock("Elk bestand dat ingelezen werd (uit de map of met de hand). Dubbelklik voor wat er met elke rij gebeurde.", "Muted"))
        inhoud.Children.Add(tabel)
        Dim btnExcel As New Button With {.Content = "Excel"}
        btnExcel.Classes.Add("Secondary")
        ' The export works from the grid itself, so it uses the columns built above.
        AddHandler btnExcel.Click, Async Sub(s2, e2) Await TabelExport.ExporteerAsync(tabel, Nothing, "Logboek imports")
        inhoud.Children.Add(btnExcel)

        ' If the id is not in _profielen, the ?. gives Nothing and the title is just "Logboek: ".
        Dim titel = If(profielId = 0, "Logboek: alle imports",
            Vt("Logboek: ") & _profielen.FirstOrDefault(Function(p) p.Id = profielId)?.Naam)
        Await Dialoog.ToonAsync(Me, titel, inhoud, 1240, "Sluiten")
    End Function

    ''' <summary>De details van één regel: de melding in klare taal, met — als er iets inzit — per rij wat er ermee gebeurde.</summary>
    Private Async Function DetailsAsync(regel As PrivoNix.Importeren.ImportLogRegel) As Task
        ' De details staan in het logboek (JSON); per rij wat ermee gebeurde.
        Dim rijen As New List(Of LogRij)()
        Try
            ' A Nothing Details is read as "[]", and a JSON null becomes an empty list. Invalid
            ' JSON is caught and leaves the list empty, so the dialog then shows only the message.
            rijen = If(JsonSerializer.Deserialize(Of List(Of LogRij))(If(regel.Details, "[]")),
                New List(Of LogRij)())
        Catch ex As JsonException
        End Try
        Dim inhoud As New StackPanel With {.Spacing = 8}
        Dim melding = Kaart.CreateTextBlock(regel.Melding, "Body")
        melding.TextWrapping = TextWrapping.Wrap
        inhoud.Children.Add(melding)

        ' The row table is added only when the details held at least one row.
        If rijen.Count > 0 Then
            Dim tabel As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .Height = 440,
                                            .ItemsSource = rijen}
            tabel.Columns.Add(Kolom.Tekst("Rij", "Nummer", 60, 0, Nothing))
            tabel.Columns.Add(Kolom.Tekst("Sleutel", "Sleutel", 130, 0, Nothing))
            tabel.Columns.Add(Kolom.Badge(Of LogRij)("Uitkomst", Function(r) r.ActieTekst, 120))
            tabel.Columns.Add(Kolom.Lang("Wat", "Wat", 200, Nothing, 1, True))
            tabel.Columns.Add(Kolom.Lang("Opmerking", "Melding", 240, Nothing, 2, True))
            inhoud.Children.Add(tabel)
        End If

        ' The title names the file and the full date and time of the entry.
        Await Dialoog.ToonAsync(Me, $"{regel.Bestand} ({regel.Tijd:dd/MM/yyyy HH:mm})", inhoud, 1100, "Sluiten")
    End Function

    ''' <summary>
    ''' The log button always opens the log of all profiles.
    ''' </summary>
    Private Async Sub OnLogClicked(s As Object, e As RoutedEventArgs)
        Await LogboekAsync(0)
    End Sub

#End Region

End Class
