' Handles the actions of the import screen: choosing a folder to watch, saving the edited import
' profile, previewing a sample file and importing a chosen file by hand. Each action takes its
' profile from the editor, or from the last saved one, and hands it to a fresh runner from
' ImportUitvoeren. Results go to ToonUitkomst. Every failure is caught and shown as text in
' _melding rather than rethrown. A manual import first saves the profile silently, then reads the
' file once to count its rows before it asks for confirmation.
Imports Avalonia.Controls
Imports Avalonia.Media
Imports Avalonia.Platform.Storage
Imports PrivoNix.Importeren

Partial Public Class ImportsView
    Inherits UserControl

    ''' <summary>
    ''' Opens a single-folder picker and copies its local path into the folder field. Nothing
    ''' changes when there is no host window, nothing is picked or the folder has no local path.
    ''' </summary>
    Private Async Function KiesMapAsync() As Task
        Dim topLevel As TopLevel = TopLevel.GetTopLevel(Me)
        If topLevel Is Nothing Then Exit Function

        Dim mappen = Await topLevel.StorageProvider.OpenFolderPickerAsync(
            New Avalonia.Platform.Storage.FolderPickerOpenOptions() With {.Title = "Map om in te lezen", .AllowMultiple = False})
        ' TryGetLocalPath can yield null for storage items that are not local, hence the
        ' IsNullOrEmpty check below.
        Dim pad As String = If(mappen IsNot Nothing AndAlso mappen.Count > 0,
                               mappen(0).TryGetLocalPath(), Nothing)
        If Not String.IsNullOrEmpty(pad) Then
            _map.Text = pad
        End If
    End Function

    ''' <summary>Bewaart het profiel uit het scherm; de map wordt elke
    ''' ronde van de automatisaties op nieuwe bestanden bekeken.</summary>
    Private Async Function BewaarAsync(Optional stil As Boolean = False) As Task(Of Boolean)
        ' Returns True only when storing succeeded. The stil flag hides the success message but
        ' never the error messages, so failures still show when InlezenAsync calls this silently.
        Dim profiel As ImportProfiel = UitEditor()
        Try
            Dim bewaard As ImportProfiel = Await _diensten.Importprofielen.BewaarAsync(profiel)
            _huidig = bewaard
            ' Reloads by the Id of the profile the store returned, not the one taken from the
            ' editor.
            Await LaadAsync(bewaard.Id)  ' alle editors bij elkaar houden
            If Not stil Then
                _melding.Text = VertaalFuncties.Vt("Bewaard.") & If(bewaard.Actief,
                    VertaalFuncties.VtF($" De map wordt elke {bewaard.ElkeMinuten} minuten bekeken in de ronde van de automatisaties."), "")
            End If
            Return True
        Catch ex As InvalidOperationException
            _melding.Text = ex.Message
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Bewaren lukte niet: ") & ex.Message
        End Try
        Return False
    End Function

    '  #### Voorbeeld ####

    Private Async Function VoorbeeldAsync() As Task
        ' Kies eerst een voorbeeldbestand.
        If _records.Count = 0 AndAlso _voorbeeldPad = "" Then
            _melding.Text = "Kies eerst een voorbeeldbestand."
            Exit Function
        End If

        Dim profiel As ImportProfiel = UitEditor()

        ' Checks the profile against the fields of its target, given by Doel and EigenTabel. A
        ' non-empty result is the error text and stops the preview.
        Dim fout As String = Importeren.ImportRegels.Controle(profiel, VeldenVan(profiel.Doel, profiel.EigenTabel))
        If fout <> "" Then
            _melding.Text = fout
            Exit Function
        End If

        _melding.Text = "Bezig…"
        Try
            ' Re-reads the sample file each time, so the preview follows the current column
            ' settings, and passes 200 as the row limit. The title notes any cut: 350 records with
            ' 200 preview rows gives "the first 200 of 350".
            _records = ImportUitvoeren.MaakImportUitvoerder(_diensten, False).LeesBestand(profiel, _voorbeeldPad)
            Dim uitkomst = Await ImportUitvoeren.MaakImportUitvoerder(_diensten, False).VoorbeeldAsync(profiel, _records, 200)
            _melding.Text = ""
            ToonUitkomst(VertaalFuncties.VtF($"Voorbeeld ({IO.Path.GetFileName(_voorbeeldPad)}{If(_records.Count > uitkomst.Rijen.Count, VertaalFuncties.VtF($", de eerste {uitkomst.Rijen.Count} van {_records.Count} rijen"), "")})"), uitkomst, True)
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Het voorbeeld lukte niet: ") & ex.Message
        End Try
    End Function

    '  ##### INLEZEN #####

    Private Async Function InlezenAsync() As Task
        Dim topLevel As TopLevel = TopLevel.GetTopLevel(Me)
        If topLevel Is Nothing Then Exit Function

        Dim bestanden = Await topLevel.StorageProvider.OpenFilePickerAsync(
            New Avalonia.Platform.Storage.FilePickerOpenOptions() With {.Title = "Bestand inlezen", .AllowMultiple = False,
                .FileTypeFilter = {
                    New Avalonia.Platform.Storage.FilePickerFileType("JSON, CSV of Excel") With {
                        .Patterns = {"*.json", "*.ndjson", "*.csv", "*.txt", "*.xlsx", "*.xls"}},
                    Avalonia.Platform.Storage.FilePickerFileTypes.All}})
        Dim bronPad As String = If(bestanden IsNot Nothing AndAlso bestanden.Count > 0,
                                   bestanden(0).TryGetLocalPath(), Nothing)
        If String.IsNullOrEmpty(bronPad) Then Exit Function

        ' Stores the column choices from the editor first and stops on failure. On success,
        ' _huidig holds the stored profile that is used below.
        If Not Await BewaarAsync(True) Then Exit Function  ' kolom-keuzes uit het scherm opslaan

        Dim profiel As ImportProfiel = _huidig
        Dim aantal As Integer
        Try
            ' This read only counts rows for the confirmation question. BestandAsync receives the
            ' path, not these records.
            aantal = ImportUitvoeren.MaakImportUitvoerder(_diensten, False).LeesBestand(profiel, bronPad).Count
        Catch ex As Exception
            _melding.Text = VertaalFuncties.VtF($"{IO.Path.GetFileName(bronPad)}: lezen lukte niet: {ex.Message}")
            Exit Function
        End Try

        ' In één keer doorvoeren als de invoer foutvrij nagekeken is; anders wordt niets bewaard.
        Dim keuze = Await Dialoog.VraagAsync(Me, "Bestand inlezen",
            VertaalFuncties.VtF($"{aantal} rij(en) uit {IO.Path.GetFileName(bronPad)} inlezen als {DoelTekst(profiel).ToLower(Nl)}?") &
            If(profiel.EerstNakijken, VertaalFuncties.Vt(" Eerst wordt alles nagekeken: bij één fout wordt niets ingelezen."),
                                      VertaalFuncties.Vt(" Rijen met een fout worden overgeslagen, de rest wordt ingelezen.")),
            "Annuleren", "Inlezen")
        ' Only the answer with index 1, the "Inlezen" button, continues. Any other answer stops
        ' without importing.
        If keuze <> 1 Then Exit Function

        _melding.Text = "Bezig…"
        Try
            ' Runs the import with the saved profile, and its outcome is shown through the same
            ' ToonUitkomst as the preview.
            Dim uitkomst = Await ImportUitvoeren.MaakImportUitvoerder(_diensten, False).BestandAsync(profiel, bronPad, "hand", "")
            _melding.Text = ""
            ToonUitkomst(VertaalFuncties.VtF($"Ingelezen: {IO.Path.GetFileName(bronPad)}"), uitkomst, True)
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Inlezen lukte niet: ") & ex.Message
        End Try
    End Function

End Class
