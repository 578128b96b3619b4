' Runs the steps after a work order is saved and manages its photo panel. After saving, stock
' actions are applied, then automatic reservation and status flags are set when the options allow,
' and each outcome or error is added to one message string that is returned. Loading photos first
' builds one tile per photo, then fetches and decodes each image in turn. It compares
' _huidigNummer with a captured number and _fotosVan to spot when the shown work order changes
' while a load is running. Opening writes the photo to a temp file for the shell, and deleting
' asks for confirmation and then forces a reload.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Media.Imaging
Imports PrivoNix.Data
Imports PrivoNix.Documenten


Partial Public Class WerkbonBron
    Inherits DocumentBron

    ''' <param name="nummer">Nummer van door te voeren mutaties</param>
    ''' <returns>Meldingen bij wijzigingen</returns>
    Public Overrides Async Function NaBewarenAsync(nummer As String) As Task(Of String)
        ' The stock-action messages come first, and later steps only append to them, so a failed
        ' reservation or status step does not lose them.
        Dim meldingen As String = Await Voorraadactie.NaBewarenAsync(Diensten, _afboeken, VoorraadDocument.werkbon, nummer)
        ' Reservation runs only when this option is on. Its errors are caught here so that the
        ' status step below still runs.
        If Documentopties.Lees(WerkbonBron.WerkbonOpties, "AutomaticReserveOrder") Then
            Try
                Dim resultaat As (ingevuld As Integer, teBestellen As Integer) = Await Diensten.Voorraad.AutomatischReserverenAsync(nummer, _lijnenBij)
                If resultaat.ingevuld > 0 Then
                    ' Each piece starts with a space so appended messages stay apart. For example,
                    ' ingevuld = 1 uses "lijn" and 3 uses "lijnen".
                    meldingen &= VtF($" {resultaat.ingevuld} {Vt(If(resultaat.ingevuld = 1, "lijn", "lijnen"), "aantal")} gereserveerd.")
                End If
                If resultaat.teBestellen > 0 Then
                    meldingen &= VtF($" {resultaat.teBestellen} {Vt(If(resultaat.teBestellen = 1, "lijn", "lijnen"), "aantal")} op ‘te bestellen’ (niet genoeg vrij in voorraad).")
                End If
            Catch ex As Exception
                meldingen &= Vt(" Automatisch reserveren lukte niet: ") & ex.Message
            End Try
        End If
        ' Automatische in-orderstatus
        Try
            ' Both option values are passed as read, and the returned text is appended unchanged.
            Dim fouten As String = Await Diensten.Documentacties.WerkbonVlaggenAsync(nummer, Documentopties.Lees(WerkbonBron.WerkbonOpties, "AutomaticInOrder"), Documentopties.Lees(WerkbonBron.WerkbonOpties, "AutomaticToBeExecuted"))
            meldingen &= fouten
        Catch ex As Exception
            meldingen &= Vt(" Automatische werkbonstatus zetten lukte niet: ") & ex.Message
        End Try
        Return meldingen
    End Function

#Region "Foto's"

    ''' <summary>
    ''' Toont de foto's van de huidige werkbon. Meldt wanneer het
    ''' nog geen werkbon is (nummer is ‘leeg’).
    ''' </summary>
    Private Async Function LaadFotosAsync(Optional opnieuw As Boolean = False) As Task
        ' The panel has not been built yet, so there is nothing to fill.
        If _fotos Is Nothing Then
            Return
        ElseIf _huidigNummer = "" Then
            ' Documenten zonder nummer kunnen geen foto's hebben.
            _fotos.Children.Clear()
            _fotoMelding.Text = "Bewaar de werkbon eerst; daarna kan je foto's toevoegen."
            _fotoToevoegen.IsEnabled = False
            ' Clearing _fotosVan makes sure the photos load once the work order has a number.
            _fotosVan = ""
            Return
        ElseIf Not opnieuw AndAlso _fotosVan = _huidigNummer Then
            ' De foto's van dit nummer staan er al.
            Return
        End If

        ' Onthoud voor welk nummer de foto's geladen worden
        Dim dieNummer = _huidigNummer
        ' This is set before any await, so a second call for the same number during a load returns
        ' early instead of starting another load.
        _fotosVan = dieNummer
        ' Photos can be added only when saving is allowed.
        _fotoToevoegen.IsEnabled = _magBewaren
        _fotos.Children.Clear()
        _fotoMelding.Text = "Foto's laden…"
        Try
            Dim fotos As List(Of WerkbonFoto) = Await Diensten.Werkbonnen.FotosAsync(dieNummer)
            ' If another work order became current during the await, the result is dropped so its
            ' photos don't appear in the wrong panel.
            If dieNummer <> _huidigNummer Then Return

            _aantalFotos = fotos.Count
            TitelsBijwerken?.Invoke()
            _fotoMelding.Text = If(fotos.Count = 0,
                "Nog geen foto's bij deze werkbon. Sleep ze hierheen of klik op ‘Foto's toevoegen…’.",
                "Klik op een foto om ze te openen.")

            ' The tiles are placed right away so the layout shows at once, and the images are
            ' filled in afterwards.
            Dim tegels As New List(Of (foto As WerkbonFoto, beeld As Image, hok As Border))
            For Each f In fotos
                Dim tegel = FotoTegel(dieNummer, f)
                _fotos.Children.Add(tegel.Item1)
                tegels.Add((f, tegel.Item2, tegel.Item3))
            Next

            ' De foto's ophalen en decoderen; dat kan enige tijd duren.
            For Each tegelInfo In tegels
                ' This is checked again before each photo because every fetch is awaited.
                If dieNummer <> _huidigNummer Then Return
                Try
                    ' A fetch or decode error affects only this tile, and the loop goes on. For
                    ' example, "scan.pdf" shows the text "PDF".
                    Dim data = Await Diensten.Werkbonnen.FotoAsync(dieNummer, tegelInfo.foto.Volgnr)
                    Using stroom As New IO.MemoryStream(data)
                        ' Avalonia schaalt mooier, en laadt snel genoeg,
                        ' met DecodeToWidth dan wanneer je de hele foto
                        ' decodeert en bij het tonen downscaled.
                        tegelInfo.beeld.Source = Bitmap.DecodeToWidth(stroom, 300, BitmapInterpolationMode.HighQuality)
                    End Using
                Catch ex As Exception
                    ' Geen voorbeeld; toon de extensie.
                    tegelInfo.hok.Child = New TextBlock With {
                        .Text = IO.Path.GetExtension(tegelInfo.foto.Bestandsnaam).TrimStart("."c).ToUpperInvariant,
                        .FontSize = 18,
                        .FontWeight = FontWeight.SemiBold,
                        .HorizontalAlignment = HorizontalAlignment.Center,
                        .VerticalAlignment = VerticalAlignment.Center
                    }
                End Try
            Next
        Catch ex As Exception
            ' This catches a failed fetch of the list, or a switch during the tiles. Tiles already
            ' added stay in place.
            _fotoMelding.Text = Vt("Foto's laden lukte niet: ") & ex.Message
        End Try
    End Function

    Private Async Function OpenFotoAsync(nummer As String, f As WerkbonFoto) As Task
        Try
            Dim data = Await Diensten.Werkbonnen.FotoAsync(nummer, f.Volgnr)
            ' If no data comes back, it returns without any message.
            If data Is Nothing Then Return
            Dim map = IO.Path.Combine(IO.Path.GetTempPath(), "PrivoNix", "Werkbonfotos")
            IO.Directory.CreateDirectory(map)
            ' Each invalid file-name character becomes "_", so the name can safely be joined into
            ' a path.
            Dim veiligeNaam As String = New String(f.Bestandsnaam.Select(Function(c) If(IO.Path.GetInvalidFileNameChars().Contains(c), "_"c, c)).ToArray)
            ' Adding the number and Volgnr keeps photos with the same file name apart. An existing
            ' file with that path is overwritten.
            Dim pad = IO.Path.Combine(map, $"{nummer}-{f.Volgnr}-{veiligeNaam}")
            Await IO.File.WriteAllBytesAsync(pad, data)
            ' UseShellExecute lets the operating system open the file in its associated program.
            Process.Start(New ProcessStartInfo(pad) With {.UseShellExecute = True})
        Catch ex As Exception
            _fotoMelding.Text = Vt("Openen lukte niet: ") & ex.Message
        End Try
    End Function

    Private Async Function VerwijderFotoAsync(vanaf As Control, nummer As String, f As WerkbonFoto) As Task
        ' Button index 1 is "Verwijderen". Any other answer, including closing the dialog, leaves
        ' the photo alone.
        If Await Dialoog.VraagAsync(vanaf, "Foto verwijderen?", VtF($"{f.Bestandsnaam} gaat weg bij werkbon {nummer} (ook in TALTENIX). Dat kan niet ongedaan gemaakt worden."), New String() {"Annuleren", "Verwijderen"}) = 1 Then
            Try
                Await Diensten.Werkbonnen.FotoVerwijderenAsync(nummer, f.Volgnr)
            Catch ex As Exception
                _fotoMelding.Text = Vt("Verwijderen lukte niet: ") & ex.Message
                ' Returning here keeps the error visible, because a reload would overwrite the
                ' message.
                Return
            End Try
            ' opnieuw is needed here because _fotosVan still equals this number, and without it
            ' the load would return early.
            Await LaadFotosAsync(opnieuw:=True)
        End If
    End Function
#End Region
End Class
