' Builds and runs the worksheet's settings dialog, with a column list on the left and, on the
' right, colours per line type, margin threshold, font size and action-menu placement. Column rows
' are drawn from one shared list, and each row receives a redraw callback so that its controls can
' reorder or toggle entries and refresh the whole list. Edits stay in local copies until the
' dialog returns. The second button replaces the settings with defaults, the third checks the
' edits and copies them into _inst, and both then save and rebuild the columns, menu and table;
' any other result returns without saving.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Data
Imports System.Globalization

Partial Public Class OfferteView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

    Partial Private Class Werkblad
        Inherits Window

        ''' <summary>
        ''' Buttons map by position to the result: 1 restores the defaults, 2 applies the edits, and
        ''' anything else, including "Annuleren", ends the method early.
        ''' </summary>
        Private Async Function KolommenEnKleurenAsync() As Task
            ' Called before _inst.Kolommen is read below, so the list starts from whatever this
            ' call leaves in the settings.
            LeesKolommenUitTabel()

            Dim bewaard = _inst.Kolommen.ToDictionary(Function(k) k.Sleutel)
            Dim alles = _inst.Kolommen.Select(Function(k) New KolomRegel(k)).Where(Function(k) k IsNot Nothing).ToList
            ' Saved columns come first in their saved order, then every known column not yet
            ' saved. ToDictionary throws if two saved columns share a Sleutel.
            alles.AddRange((From d In Werkbladkolommen.Alle Where Not bewaard.ContainsKey(d.Sleutel)).Select(Function(d) New KolomRegel(d)))

            Dim kolommen As New StackPanel With {.Spacing = 2}
            ' Declared as Nothing first so the lambda can refer to itself; each row gets this
            ' callback and the shared list, so a change made in one row can redraw every row in
            ' the new order.
            Dim vernieuwKolommen As Action = Nothing
            vernieuwKolommen =
                Sub()
                    kolommen.Children.Clear()
                    For Each regel As KolomRegel In alles
                        kolommen.Children.Add(regel.RegelDeel(vernieuwKolommen, alles))
                    Next
                End Sub
            ' Fills the panel once before the dialog is shown; later redraws come only through the
            ' rows.
            vernieuwKolommen()

            Dim kolomPaneel As New StackPanel With {.Spacing = 6}
            kolomPaneel.Children.Add(Kaart.CreateTextBlock("Kolommen", "SectionTitle"))
            Dim uitleg = Kaart.CreateTextBlock("Vink aan wat je wil zien, zet het met ▲ ▼ in volgorde en kies een kleur. ✎ = je kan erin typen. Breedte en volgorde kan je ook in de tabel zelf slepen.", "Muted")
            uitleg.TextWrapping = TextWrapping.Wrap
            kolomPaneel.Children.Add(uitleg)
            ' The height cap makes a long column list scroll inside the dialog instead of growing
            ' it.
            kolomPaneel.Children.Add(New ScrollViewer With {.Content = kolommen, .MaxHeight = 470})

            ' Colours are edited on this scratch object, so cancelling or resetting discards them;
            ' only the apply branch copies them back.
            Dim kleuren As New WerkbladInstelling With {
                .KleurTitel = _inst.KleurTitel,
                .KleurSubtitel = _inst.KleurSubtitel,
                .KleurPost = _inst.KleurPost,
                .KleurElement = _inst.KleurElement,
                .KleurTekst = _inst.KleurTekst
            }
            Dim kleurPaneel As New StackPanel With {.Spacing = 8, .Margin = New Thickness(24, 0, 0, 0), .Width = 290}
            kleurPaneel.Children.Add(Kaart.CreateTextBlock("Kleur per soort lijn", "SectionTitle"))
            ' Each tuple holds a label, the current colour and a setter into the scratch copy; the
            ' CType gives the lambdas a concrete delegate type so the array's element type can be
            ' inferred.
            For Each soortKleur In {("Titel", kleuren.KleurTitel, CType(Sub(w) kleuren.KleurTitel = w, Action(Of String))),
                            ("Subtitel", kleuren.KleurSubtitel, CType(Sub(w) kleuren.KleurSubtitel = w, Action(Of String))),
                            ("Post", kleuren.KleurPost, CType(Sub(w) kleuren.KleurPost = w, Action(Of String))),
                            ("Element", kleuren.KleurElement, CType(Sub(w) kleuren.KleurElement = w, Action(Of String))),
                            ("Tekst", kleuren.KleurTekst, CType(Sub(w) kleuren.KleurTekst = w, Action(Of String)))}
                Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
                rij.Children.Add(New TextBlock With {.Text = soortKleur.Item1, .VerticalAlignment = VerticalAlignment.Center})
                Dim kleurKnop = Kleurkeuze(soortKleur.Item2, soortKleur.Item3)
                Grid.SetColumn(kleurKnop, 1)
                rij.Children.Add(kleurKnop)
                kleurPaneel.Children.Add(rij)
            Next
            ' Shows at most two decimals in the current culture, e.g. 12.5 appears as "12,5" under
            ' a Dutch culture.
            Dim drempel As New TextBox With {.Text = _inst.MargeDrempel.ToString("0.##", CultureInfo.CurrentCulture), .Width = 70, .HorizontalContentAlignment = HorizontalAlignment.Right}
            ' Hidden when the offer has GeenKost set, though its value is still read on apply.
            Dim margePaneel As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .Margin = New Thickness(0, 10, 0, 0), .IsVisible = Not _offerte.GeenKost}
            margePaneel.Children.Add(New TextBlock With {.Text = "Marge in het rood onder", .VerticalAlignment = VerticalAlignment.Center})
            margePaneel.Children.Add(drempel)
            margePaneel.Children.Add(New TextBlock With {.Text = "%", .VerticalAlignment = VerticalAlignment.Center})
            kleurPaneel.Children.Add(margePaneel)

            Dim letters As (String, Double)() = {("Klein", 12), ("Normaal", 13), ("Groot", 15), ("Extra groot", 17)}
            ' FindIndex returns -1 when the stored size matches none of the four, e.g. 14, and
            ' Math.Max turns that into 0, "Klein".
            Dim letterKeuze As New ComboBox With {.ItemsSource = letters.Select(Function(a) a.Item1).ToList, .MinWidth = 140, .SelectedIndex = Math.Max(0, Array.FindIndex(letters, Function(c) c.Item2 = _inst.Lettergrootte))}
            kleurPaneel.Children.Add(Kaart.CreateTextBlock("Lettergrootte", "FieldLabel"))
            kleurPaneel.Children.Add(letterKeuze)

            Dim kant As New ComboBox With {.ItemsSource = New String() {"Menu links", "Menu rechts"}, .SelectedIndex = If(_inst.MenuRechts, 1, 0), .MinWidth = 140}
            Dim smal As New CheckBox With {.Content = "Smal menu (enkel de tekens)", .IsChecked = _inst.MenuSmal}
            kleurPaneel.Children.Add(Kaart.CreateTextBlock("Menu met acties", "FieldLabel"))
            kleurPaneel.Children.Add(kant)
            kleurPaneel.Children.Add(smal)

            Dim raster As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
            raster.Children.Add(kolomPaneel)
            Grid.SetColumn(kleurPaneel, 1)
            raster.Children.Add(kleurPaneel)
            Dim keuze = Await Dialoog.ToonAsync(Me.Inhoud, "Kolommen en kleuren", raster, 900, "Annuleren", "Standaard terugzetten", "Toepassen")
            If keuze = 1 Then
                ' The whole settings object is replaced, but the window and Bib position, size and
                ' maximised state are carried over so a reset does not move the windows.
                Dim std As WerkbladInstelling = Werkbladkolommen.Standaard()
                std.VensterX = _inst.VensterX
                std.VensterY = _inst.VensterY
                std.VensterBreedte = _inst.VensterBreedte
                std.VensterHoogte = _inst.VensterHoogte
                std.Gemaximaliseerd = _inst.Gemaximaliseerd
                std.BibX = _inst.BibX
                std.BibY = _inst.BibY
                std.BibBreedte = _inst.BibBreedte
                std.BibHoogte = _inst.BibHoogte
                _inst = std

            ElseIf keuze = 2 Then
                Dim zichtbaar = alles.Where(Function(k) k.Zichtbaar).ToList
                ' With no allowed visible column the method returns after the message, so nothing
                ' is saved and all edits from this dialog are lost.
                If Not zichtbaar.Any(AddressOf IsColumnAllowed) Then
                    Await Dialoog.VraagAsync(Me.Inhoud, "Kolommen en kleuren", "Kies minstens één kolom.", "OK")
                    Return
                End If
                ' Only visible rows are stored, in their on-screen order; hidden columns drop out
                ' and come back at the end of the list next time through the AddRange above.
                _inst.Kolommen = zichtbaar.Select(Function(k) k.Keuze).ToList
                _inst.KleurTitel = kleuren.KleurTitel
                _inst.KleurSubtitel = kleuren.KleurSubtitel
                _inst.KleurPost = kleuren.KleurPost
                _inst.KleurElement = kleuren.KleurElement
                _inst.KleurTekst = kleuren.KleurTekst
                Dim drempelWaarde As Double
                ' Text that cannot be parsed keeps the old threshold, and negatives are clamped,
                ' e.g. "-5" becomes 0.
                If OfferteRij.LeesGetal(drempel.Text, drempelWaarde) Then _inst.MargeDrempel = Math.Max(0, drempelWaarde)
                ' Math.Max guards against a SelectedIndex of -1 when nothing is selected.
                _inst.Lettergrootte = letters(Math.Max(0, letterKeuze.SelectedIndex)).Item2
                _inst.MenuRechts = (kant.SelectedIndex = 1)
                _inst.MenuSmal = (smal.IsChecked.GetValueOrDefault)
            Else
                Return
            End If
            ' Reached by both the reset and the apply branch, so defaults are saved and shown the
            ' same way as edits.
            Werkbladkolommen.Bewaar(_inst)
            BouwKolommen()
            BouwMenu()
            ' Clearing the source first makes the reassignment of the same collection count as a
            ' change, so the table regenerates its rows for the rebuilt columns.
            _tabel.ItemsSource = Nothing
            _tabel.ItemsSource = _offerte._rijen
            Spiegel(_offerte._grid, _tabel)
            Vernieuw()
        End Function
    End Class

End Class
