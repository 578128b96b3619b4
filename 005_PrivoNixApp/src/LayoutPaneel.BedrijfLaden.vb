' Loads the main layout for one document kind, its recent documents and the companies, then lets
' the user switch company or toggle a company's own layout. _hoofd holds the main layout, and
' _stijl is the working layout that the panel edits. _laden stays set while a load runs, so the
' selection and checkbox handlers return early. _gewijzigd tracks unsaved edits and is cleared
' after each load. Each load ends with Zet, ToonContext and ToonGegevensAsync, followed by
' Vernieuw(0).
Imports Avalonia.Controls
Imports Avalonia.Markup.Xaml
Imports Avalonia.Platform.Storage
Imports PrivoNix.Afdrukken
Imports PrivoNix.Data
Imports PrivoNix.Contract

Partial Public Class LayoutPaneel
    Inherits UserControl

    ' Laadt de hoofdlay-out, de recente documenten en de bedrijven.
    Private Async Function LaadAsync() As Task
        Try
            _hoofd = Await _diensten.Huisstijlen.LeesAsync(_soort.Sleutel)
            ' Editing a copy keeps _hoofd unchanged, so it can still be copied again as the
            ' fallback for companies without their own layout.
            _stijl = _hoofd.Kopie()

            Dim kieslijst = Await _diensten.Huisstijlen.RecenteDocumentenAsync(_soort.Sleutel, 15, -1)
            _recent.ItemsSource = kieslijst
            ' Prefills the number with the first recent document's number, or leaves it empty when
            ' the list is empty.
            _nummer.Text = If(kieslijst.FirstOrDefault()?.Nummer, "")

            _bedrijven = Await _diensten.Huisstijlen.BedrijvenAsync()
            ' The set of companies with their own layout is fetched only when there is more than
            ' one company.
            If _bedrijven.Count > 1 Then
                _eigenBedrijven = New HashSet(Of Integer)(Await _diensten.Huisstijlen.EigenBedrijvenAsync(_soort.Sleutel))
            End If
        Catch ex As Exception
            ' The whole panel content is replaced by the error text, and the early return skips
            ' building and leaves _laden as it was.
            Content = Kaart.CreateTextBlock(VertaalFuncties.Vt("Laden lukte niet: ") & ex.Message, New String() {"Muted"})
            Return
        End Try

        Bouw()
        Zet()
        ToonContext()
        Await ToonGegevensAsync()

        _laden = False
        _gewijzigd = False
        Vernieuw(0)
    End Function

    ' Een ander bedrijf gekozen in de keuzelijst.
    Private Async Function WisselBedrijfAsync() As Task
        If _vullen OrElse _laden Then Return
        ' Index 0 of the choice list means the main layout with no company, and index i maps to
        ' _bedrijven(i - 1). For example, SelectedIndex 2 gives _bedrijven(1).Id, and any
        ' out-of-range index gives 0.
        Dim nieuw As Integer = If(_bedrijfKeuze.SelectedIndex > 0 AndAlso _bedrijfKeuze.SelectedIndex <= _bedrijven.Count,
                                  _bedrijven(_bedrijfKeuze.SelectedIndex - 1).Id, 0)
        If nieuw = _bedrijfId Then Return

        If _gewijzigd AndAlso _mag Then
            Dim antwoord As Integer = Await Dialoog.VraagAsync(Me,
                "Nog niet bewaard", "Wat je hier wijzigde, is nog niet bewaard. " &
                "Toch een ander bedrijf kiezen? Dan gaan die wijzigingen verloren.",
                New String() {"Annuleren", "Ander bedrijf"})
            ' Only button 1 ("Ander bedrijf") continues. Any other answer refills the choice list
            ' so it shows the current company again.
            If antwoord <> 1 Then
                VulBedrijfKeuze()
                Return
            End If
        End If

        Await LaadBedrijfAsync(nieuw)
    End Function

    ' Laadt een bedrijf: eigen lay-out of terugval op de hoofdlay-out.
    Private Async Function LaadBedrijfAsync(id As Integer) As Task
        _laden = True

        Try
            _bedrijfId = id

            ' A stored layout is read under the company-specific key only for companies in
            ' _eigenBedrijven; every other company starts from a fresh copy of _hoofd.
            If id > 0 AndAlso _eigenBedrijven.Contains(id) Then
                _stijl = Await _diensten.Huisstijlen.LeesAsync(Layoutsoorten.Sleutel(_soort.Sleutel, id))
            Else
                _stijl = _hoofd.Kopie()
            End If
            _eigenVoorBedrijf.IsChecked = (id > 0 AndAlso _eigenBedrijven.Contains(id))

            Dim kieslijst = Await _diensten.Huisstijlen.RecenteDocumentenAsync(
                _soort.Sleutel, 15, If(id = 0, -1, id))
            _recent.ItemsSource = kieslijst
            _nummer.Text = If(kieslijst.FirstOrDefault()?.Nummer, "")

            Zet()
            ToonContext()
            Await ToonGegevensAsync()

            _melding.Text = If(id > 0 AndAlso kieslijst.Count = 0,
                VertaalFuncties.VtF($"Er is nog geen {WoordT()} van {Bedrijfsnaam(id)}: typ rechts een nummer voor het voorbeeld."), "")
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Laden lukte niet: ") & ex.Message
        Finally
            _laden = False
        End Try

        ' This runs even after a failed load, so the changed flag is cleared and the view is
        ' refreshed either way.
        _gewijzigd = False
        Vernieuw(0)
    End Function

    ' Het vinkje "Eigen lay-out" dat raakte: voor het gekozen bedrijf eigen,
    ' namelijk een kopie van de hoofdlay-out, of terug naar de hoofdlay-out.
    Private Async Function EigenVoorBedrijfGewijzigdAsync() As Task
        ' Company 0 is the main layout itself, so it cannot get its own layout.
        If _laden OrElse _bedrijfId = 0 Then Return
        _laden = True

        Try
            If _eigenVoorBedrijf.IsChecked Then
                ' An existing stored layout is reused; otherwise a new one is built from _hoofd
                ' for this company.
                _stijl = If(_eigenBedrijven.Contains(_bedrijfId),
                            Await _diensten.Huisstijlen.LeesAsync(HuidigeSleutel()),
                            Layoutsoorten.NieuwVoorBedrijf(_hoofd, _bedrijfId))
            Else
                _stijl = _hoofd.Kopie()
            End If
            Zet()
            ToonContext()
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Laden lukte niet: ") & ex.Message
            ' On failure the return skips Gewijzigd, but Finally still clears _laden.
            Return
        Finally
            _laden = False
        End Try

        Gewijzigd()
        Dim bedrijf As String = Bedrijfsnaam(_bedrijfId)
        _melding.Text = If(_eigenVoorBedrijf.IsChecked,
            VertaalFuncties.VtF($"{bedrijf} krijgt een eigen lay-out (een kopie van de hoofdlay-out). Pas ze aan en druk op Bewaren."),
            If(_eigenBedrijven.Contains(_bedrijfId),
               VertaalFuncties.VtF($"Druk op Bewaren om de eigen lay-out van {bedrijf} weg te doen; dan volgt {bedrijf} weer de hoofdlay-out."), ""))
    End Function

End Class
