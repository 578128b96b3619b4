' Lets the user put the quote's descriptions into another language, and builds the block toolbar
' for the line grid. The language dialog works like this: if a different language is chosen, it
' sets the header language and translates units. It then fetches article descriptions for the
' distinct articles on lines and resources, applies them through Offerteacties.ZetTaal and reports
' the counts in _melding. The toolbar buttons run async actions whose failures reach the same
' message line through VangFout. Everything works on the shared _offerte, _rijen and _melding
' state.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Documenten
Imports PrivoNix.Offertes
Imports PrivoNix.Relaties

Partial Public Class OfferteView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

    Private Async Function TaalOmschrijvingenAsync() As Task
        Dim huidig As Integer
        ' Without move rights or a loaded quote the dialog never opens.
        If Not _magVerplaatsen OrElse _offerte Is Nothing Then Return
        Dim keuzes As List(Of Keuze) = Documenttaal.Talen()
        huidig = Documenttaal.OfNederlands(_offerte.Taal)
        Dim taalKeus As New ComboBox With {
            .ItemsSource = keuzes.Select(Function(x) TaalKeuze(x.Tekst)).ToList(),
            .MinWidth = 240,
            .SelectedIndex = Math.Max(0, keuzes.FindIndex(Function(k) k.Waarde = huidig))
        }
        Dim inhoud As New StackPanel With {.Spacing = 8}
        inhoud.Children.Add(Kaart.CreateTextBlock("De omschrijving van de posten en van de middelen van elementen wordt die van het artikel in de gekozen taal. Posten zonder artikel, titels en tekstlijnen blijven zoals ze zijn. Heeft een artikel geen omschrijving in die taal, dan blijft zijn omschrijving staan.", {"Muted"}))
        inhoud.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"De offerte staat in het {VertaalFuncties.Vt(Documenttaal.Naam(huidig), "taal")}. Kies je een andere taal, dan staat de offerte daarna in die taal (ook de eenheden, de afdruk en nieuwe posten)."), {"Muted"}))
        inhoud.Children.Add(Kaart.CreateTextBlock("Taal", {"FieldLabel"}))
        inhoud.Children.Add(taalKeus)
        inhoud.Children.Add(Kaart.CreateTextBlock("Ctrl+Z maakt het ongedaan; bewaard wordt pas als je bewaart.", {"Muted"}))
        For Each tekst As TextBlock In inhoud.Children.OfType(Of TextBlock)()
            tekst.TextWrapping = TextWrapping.Wrap
        Next
        Dim antwoord = Await Dialoog.ToonAsync(Vanaf, "Taal van de omschrijvingen", inhoud, 560, {"Annuleren", "Omschrijvingen aanpassen"})
        ' Result 1 is the second button, "Omschrijvingen aanpassen"; cancelling or closing changes
        ' nothing.
        If antwoord <> 1 Then Return
        ' Math.Max guards against a SelectedIndex of -1 when nothing is selected.
        Dim gekozen As Integer = keuzes(Math.Max(0, taalKeus.SelectedIndex)).Waarde
        If gekozen <> huidig Then
            ' The header language is set before the units are translated from the old language
            ' (huidig) to the new one (gekozen).
            ZetKopTaal(gekozen)
            Await VertaalEenhedenAsync(huidig, gekozen)
        End If
        ' This runs even when the language is unchanged, so descriptions are re-applied in the
        ' current language.
        Await ZetOmschrijvingenInTaalAsync(gekozen)
    End Function

    Private Async Function ZetOmschrijvingenInTaalAsync(taal As Integer) As Task
        Dim omschrijvingen As Dictionary(Of String, String)
        If _offerte Is Nothing Then Return
        Dim taalNaam = VertaalFuncties.Vt(Documenttaal.Naam(taal), "taal")
        Dim lijnen = _rijen.Select(Function(x) x.Lijn).ToList()
        ' Collects (ArtType, ArtId) pairs from lines and quote resources, with only types 1 to 5
        ' and positive ids. Distinct means an article used on three lines is fetched once.
        Dim artikelen = lijnen.Where(Function(l) l.ArtType >= 1 AndAlso l.ArtType <= 5 AndAlso l.ArtId > 0).Select(Function(l) (l.ArtType, l.ArtId)) _
            .Concat(_offerte.Middelen.Where(Function(m) m.ArtType >= 1 AndAlso m.ArtType <= 5 AndAlso m.ArtId > 0).Select(Function(m) (m.ArtType, m.ArtId))) _
            .Distinct().ToList()
        ' With no article to look up, no service call is made.
        If artikelen.Count = 0 Then
            _melding.Text = "Geen posten of middelen met een artikel: er is niets te vertalen."
            Return
        End If
        ' If fetching fails, the error is shown and the quote is left untouched.
        Try
            _melding.Text = "Omschrijvingen ophalen…"
            omschrijvingen = Await _diensten.Offertes.OmschrijvingenAsync(artikelen, taal)
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Omschrijvingen ophalen lukte niet: ") & ex.Message
            Return
        End Try
        If _rijen.Any() Then
            ' Item1 and Item2 are the changed post and resource counts reported below, and Item3
            ' holds the ids marked as changed; the DescrMax255 option is passed along.
            Dim resultaat = Offerteacties.ZetTaal(_rijen.Select(Function(x) x.Lijn).ToList(), _offerte.Middelen, omschrijvingen, OfferteOpties.Lees("DescrMax255"))
            ' The description keys have the form "type:id", so type 2 with id 15 is looked up as
            ' "2:15". Every article without such a key counts as having no description.
            Dim zonder As Integer = artikelen.Where(Function(a) Not omschrijvingen.ContainsKey($"{a.Item1}:{a.Item2}")).Count()
            ' When nothing changed, no element is marked and NaActie is skipped.
            If resultaat.Item1 + resultaat.Item2 = 0 Then
                _melding.Text = VertaalFuncties.VtF($"Niets veranderd: de omschrijvingen staan al in het {taalNaam}") &
                    If(zonder > 0, VertaalFuncties.VtF($" ({zonder} artikel{VerkoopTaal.PluralSuffix(zonder, "s")} zonder omschrijving in het {taalNaam})."), ".")
            Else
                ' Changed ids are recorded on the quote before NaActie runs.
                For Each id In resultaat.Item3
                    _offerte.GewijzigdeElementen.Add(id)
                Next
                NaActie()
                _melding.Text = VertaalFuncties.VtF($"Omschrijvingen in het {taalNaam}: {resultaat.Item1} post{VerkoopTaal.PluralSuffix(resultaat.Item1, "en")} en {resultaat.Item2} middel{VerkoopTaal.PluralSuffix(resultaat.Item2, "en")}") &
                    If(zonder > 0, VertaalFuncties.VtF($"; {zonder} artikel{VerkoopTaal.PluralSuffix(zonder, "s")} zonder omschrijving in het {taalNaam} bleven staan"), "") &
                    VertaalFuncties.Vt(". Ctrl+Z maakt het ongedaan. Niet bewaard.")
            End If
        End If
    End Function

    ' Een mislukte blokactie komt in de meldingsregel (op de UI-thread).
    Private Sub VangFout(t As Task)
        ' The continuation may run off the UI thread, hence the Post. GetBaseException unwraps the
        ' AggregateException of a faulted task.
        If t.IsFaulted Then Avalonia.Threading.Dispatcher.UIThread.Post(Sub() _melding.Text = t.Exception.GetBaseException().Message)
    End Sub

    Private Sub VoegBlokknoppenToe(paneel As Panel, magToevoegen As Boolean, magWeg As Boolean)
        ' The permissions are kept in fields as well as captured by each button's click handler.
        _magToevoegen = magToevoegen
        _magWeg = magWeg
        Dim blokkenKnop =
            Function(tekst As String, uitleg As String, magHet As Boolean, actie As Func(Of Task)) As Button
                Dim knop As New Button With {.Content = tekst}
                ToolTip.SetTip(knop, uitleg)
                AddHandler knop.Click, Sub()
                                           ' The button stays visible without permission; the
                                           ' click is just ignored.
                                           If Not magHet Then Return
                                           Try
                                               ' Exceptions thrown before the task is returned land
                                               ' in the Catch, and faults of the task itself go to
                                               ' VangFout.
                                               Call actie().ContinueWith(AddressOf VangFout)
                                           Catch ex As Exception
                                               _melding.Text = ex.Message
                                           End Try
                                       End Sub
                paneel.Children.Add(knop)
                Return knop
            End Function
        blokkenKnop("Knippen", "De gekozen lijnen knippen (Ctrl+X). Een titel neemt alles eronder mee.", magWeg, AddressOf KnipAsync)
        ' Copying is always allowed, since it does not alter the quote.
        blokkenKnop("Kopiëren", "De gekozen lijnen kopiëren (Ctrl+C), ook om in een andere offerte te plakken. Een titel neemt alles eronder mee. Meteen eronder dupliceren: Ctrl+D.", True, AddressOf KopieerAsync)
        blokkenKnop("Plakken", "Plakken onder de gekozen lijn (Ctrl+V), met hernummering.", magToevoegen, AddressOf PlakAsync)
        ' Bloklijst: lijnen als bloklijst bewaren, of een bloklijst invoegen.
        Dim bloklijstKnop As New Button With {.Content = "Bloklijst ▾"}
        bloklijstKnop.Classes.Add("Secondary")
        ToolTip.SetTip(bloklijstKnop, "Lijnen bewaren als bloklijst, of een bloklijst invoegen.")
        bloklijstKnop.Flyout = BlokMenu()
        paneel.Children.Add(bloklijstKnop)
        ' Een meetstaat (bv. van een aanbesteding) in Excel of CSV inlezen, met herkenning
        ' van de kolommen; daarna de namen van de meettypes opnieuw ophalen.
        blokkenKnop("Meetstaat importeren…", "Een meetstaat uit Excel of CSV (bv. van een aanbesteding), met herkenning van de kolommen. Komt onder de gekozen lijn.", magToevoegen,
                    Async Function()
                        Await ImporteerMeetstaatAsync()
                        Try
                            Dim keuzes = Await _diensten.Offertes.KeuzesAsync()
                            ' GroupBy keeps the first name per measurement type, so duplicate ids
                            ' cannot make ToDictionary throw. Meld(Nothing) is then called on
                            ' every row.
                            OfferteRij.MeettypeNamen = keuzes.Meettypes.GroupBy(Function(m) m.Item1).ToDictionary(Function(g) g.Key, Function(g) g.First().Item2)
                            For Each rij In _rijen
                                rij.Meld(Nothing)
                            Next
                        Catch
                            ' Lukt het ophalen niet, dan blijven de namen zoals ze waren.
                        End Try
                    End Function)
        ' Shortcuts and the context menu are attached after the buttons exist.
        KoppelTabeltoetsen()
        _grid.ContextMenu = RechtsklikMenu()
    End Sub
End Class
