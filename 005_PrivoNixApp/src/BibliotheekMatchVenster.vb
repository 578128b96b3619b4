' Shows a modal dialog that matches stock items against the library catalogue and returns whether
' any items were updated. The user picks the scope (the passed-in chosen items or all stock) and
' which fields to copy. They can preview the cost-price changes, and must then confirm twice
' before MatchenMetBibliotheekAsync runs. The radio buttons feed one shared selectie function, so
' the preview and the final match always use the same scope. The result is True only when the
' match reports no error and updates at least one item.
Imports Avalonia.Controls
Imports Avalonia.Layout

Public Module BibliotheekMatchVenster

    ''' <summary>
    ''' Read-only wrapper around one Prijswijziging that turns its values into display strings for
    ''' the preview grid, whose columns bind to these property names.
    ''' </summary>
    Private Class Rij
        Public Property Wijziging As Voorraad.Prijswijziging
        Public ReadOnly Property Code As String
            Get
                Return Wijziging.Code
            End Get
        End Property
        Public ReadOnly Property Omschrijving As String
            Get
                Return Wijziging.Omschrijving
            End Get
        End Property
        Public ReadOnly Property Oud As String
            Get
                Return Fmt.Prijs(Wijziging.Oud)
            End Get
        End Property
        Public ReadOnly Property Nieuw As String
            Get
                Return Fmt.Prijs(Wijziging.Nieuw)
            End Get
        End Property
        Public ReadOnly Property InVoorraad As String
            Get
                ' Shows up to two decimals and drops trailing zeros, so 1234.5 becomes 1,234.5
                ' under an English culture and 3 stays 3.
                Return Wijziging.InVoorraad.ToString("#,##0.##")
            End Get
        End Property
        Public ReadOnly Property Verschil As String
            Get
                ' Zero and positive differences get an explicit "+" in front, and no sign is added
                ' here for negative values; for example +12.50 versus the plain formatted value of
                ' -4.
                Return If(Wijziging.WaardeVerschil >= 0, "+", "") & Fmt.Prijs(Wijziging.WaardeVerschil)
            End Get
        End Property
    End Class

    ''' <summary>Toont het dialoogvenster om de voorraad met de bibliotheek (catalogus) te matchen,
    ''' laat gebruikers kiezen welke gegevens ze willen overnemen. Geeft True als er artikels bijgewerkt zijn</summary>
    Public Async Function ToonAsync(vanaf As Control, d As Diensten, gekozen As List(Of (Integer, Integer))) As Task(Of Boolean)
        ' The count is fetched before the dialog is built, because both the "all items" label and
        ' the final confirmation text show it.
        Dim aantal = Await d.Voorraadbeheer.AantalVoorraadartikelsAsync()
        ' With an empty gekozen list this option is unchecked and disabled, and rbAlle starts
        ' checked instead. The shared GroupName keeps exactly one of the two selected.
        Dim rbAlleen As New RadioButton() With {.GroupName = "bereik", .Content = VertaalFuncties.VtF($"De gekozen artikels ({gekozen.Count})"),
                                                .IsChecked = gekozen.Count > 0, .IsEnabled = gekozen.Count > 0}
        Dim rbAlle As New RadioButton() With {.GroupName = "bereik", .Content = VertaalFuncties.VtF($"Alle artikels in voorraad ({aantal:#,##0})"),
                                                .IsChecked = gekozen.Count = 0}
        ' Helper that builds a checkbox with its label and initial state. Prices, description,
        ' unit and marking items as in stock start ticked; the other fields start unticked.
        Dim vinkje = Function(t As String, aan As Boolean)
                      Return New CheckBox() With {.Content = t, .IsChecked = aan}
                  End Function
        Dim cbPrijzen = vinkje("Prijzen (catalogusprijs, kostprijs, korting)", True)
        Dim cbOmschrijving = vinkje("Omschrijving", True)
        Dim cbEenheid = vinkje("Eenheid", True)
        Dim cbArtikelnummer = vinkje("Artikelnummer", False)
        Dim cbAlternatief = vinkje("Alternatief artikelnummer", False)
        Dim cbEan = vinkje("EAN-code", False)
        Dim cbCatalogus = vinkje("Catalogus", False)
        Dim cbGroep = vinkje("Groep", False)
        Dim cbFabrikant = vinkje("Fabrikant", False)
        Dim cbLeverancier = vinkje("Leverancier", False)
        Dim cbRefLeverancier = vinkje("Ref. leverancier", False)
        Dim cbBestel = vinkje("Bestelhoeveelheid (verpakking)", False)
        ' This option is kept out of the wrap panel below and added on its own line underneath the
        ' field checkboxes.
        Dim cbAfVoorraad = vinkje("Materialen in de bibliotheek aanvinken als ‘in voorraad’", True)
        Dim velden As New WrapPanel() With {.Orientation = Orientation.Horizontal}
        ' Each field checkbox gets a fixed minimum width so the wrap panel lines them up in
        ' columns.
        For Each cb In {cbPrijzen, cbOmschrijving, cbEenheid, cbArtikelnummer, cbAlternatief, cbEan, cbCatalogus, cbGroep, cbFabrikant,
                        cbLeverancier, cbRefLeverancier, cbBestel}
            cb.Margin = New Avalonia.Thickness(0, 0, 18, 4) : cb.MinWidth = 220
            velden.Children.Add(cb)
        Next
        ' Evaluated at each call rather than once, so the preview and the match use whichever
        ' radio button is checked at that moment. Nothing is passed when the scope is all stock.
        Dim selectie As Func(Of List(Of (Integer, Integer))) = Function() If(rbAlleen.IsChecked, gekozen, Nothing)
        Dim vorige As New TextBlock() With {.TextWrapping = Avalonia.Media.TextWrapping.Wrap, .FontWeight = Avalonia.Media.FontWeight.SemiBold}
        ' The grid stays hidden until a preview returns at least one change.
        Dim lijst As New DataGrid() With {.AutoGenerateColumns = False, .IsReadOnly = True, .Height = 260, .IsVisible = False}
        lijst.Columns.Add(Kolom.Tekst("Artikel", "Code", 120, 0, Nothing))
        lijst.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 220, Nothing, 3, True))
        lijst.Columns.Add(Kolom.Tekst("Kostprijs nu", "Oud", 100, 0, Nothing))
        lijst.Columns.Add(Kolom.Tekst("Wordt", "Nieuw", 100, 0, Nothing))
        lijst.Columns.Add(Kolom.Tekst("In voorraad", "InVoorraad", 90, 0, Nothing))
        lijst.Columns.Add(Kolom.Tekst("Waarde", "Verschil", 110, 0, Nothing))
        Dim btnPrijzen As New Button() With {.Content = "Prijsverschillen bekijken"} : btnPrijzen.Classes.Add("Secondary")
        AddHandler btnPrijzen.Click,
            Async Sub(s, e)
                ' The button is disabled while a preview runs, so clicks cannot start overlapping
                ' requests. It is re-enabled in Finally, so an error does not leave it dead.
                btnPrijzen.IsEnabled = False : vorige.Text = "Bezig…"
                Try
                    Dim prijswijzigingen = Await d.Voorraadbeheer.PrijswijzigingenAsync(selectie())
                    ' Only the first 500 changes are bound to the grid; the message below
                    ' describes these as the 500 largest differences.
                    lijst.ItemsSource = prijswijzigingen.Take(500).Select(Function(p) New Rij() With {.Wijziging = p}).ToList()
                    lijst.IsVisible = prijswijzigingen.Count > 0
                    ' The total covers every change, not just the 500 shown. For example, changes
                    ' of +30 and -50 give -20, so the text says the value goes down by the
                    ' formatted 20, because Math.Abs drops the sign.
                    Dim totaal = prijswijzigingen.Sum(Function(p) p.WaardeVerschil)
                    vorige.Text = If(prijswijzigingen.Count = 0, VertaalFuncties.Vt("Geen enkele kostprijs verandert."),
                        If(totaal >= 0, VertaalFuncties.VtF($"{prijswijzigingen.Count:#,##0} kostprijzen veranderen; de voorraadwaarde gaat omhoog met {Fmt.Prijs(Math.Abs(totaal))}."),
                           VertaalFuncties.VtF($"{prijswijzigingen.Count:#,##0} kostprijzen veranderen; de voorraadwaarde gaat omlaag met {Fmt.Prijs(Math.Abs(totaal))}.")) &
                        If(prijswijzigingen.Count > 500, VertaalFuncties.Vt(" De lijst toont de 500 grootste verschillen."), ""))
                Catch ex As Exception
                    vorige.Text = VertaalFuncties.Vt("Lukte niet: ") & ex.Message
                Finally
                    btnPrijzen.IsEnabled = True
                End Try
            End Sub
        Dim uitleg = Kaart.CreateTextBlock("Neemt de gekozen gegevens over van het artikel in de bibliotheek (catalogus). Met Prijzen komt de kostprijs van " &
             "de catalogus in de voorraad, bv. na het inlezen van een nieuwe prijslijst. Artikels met een geblokkeerde kostprijs worden overgeslagen, zoals in " &
             "TALTENIX.", "Muted")
        uitleg.TextWrapping = Avalonia.Media.TextWrapping.Wrap
        Dim inhoud As New StackPanel() With {.Spacing = 8}
        inhoud.Children.Add(uitleg)
        inhoud.Children.Add(Kaart.CreateTextBlock("Welke artikels", "FieldLabel"))
        inhoud.Children.Add(rbAlleen) : inhoud.Children.Add(rbAlle)
        inhoud.Children.Add(Kaart.CreateTextBlock("Overnemen uit de bibliotheek", "FieldLabel"))
        inhoud.Children.Add(velden)
        inhoud.Children.Add(cbAfVoorraad)
        inhoud.Children.Add(btnPrijzen) : inhoud.Children.Add(vorige) : inhoud.Children.Add(lijst)
        ' The dialog result is used as a button index, and only 1 ("Matchen") continues; any other
        ' value cancels without changes.
        Dim keus = Await Dialoog.ToonAsync(vanaf, "Matchen met bibliotheek", New ScrollViewer() With {.Content = inhoud, .MaxHeight = 680}, 920, "Annuleren", "Matchen")
        If keus <> 1 Then Return False
        ' GetValueOrDefault turns an unset (Nothing) checkbox state into False.
        Dim m As New Voorraad.Matchvelden() With {.Prijzen = cbPrijzen.IsChecked.GetValueOrDefault(), .Omschrijving = cbOmschrijving.IsChecked.GetValueOrDefault(),
            .Eenheid = cbEenheid.IsChecked.GetValueOrDefault(), .Artikelnummer = cbArtikelnummer.IsChecked.GetValueOrDefault(), .AlternatiefArtikelnummer = cbAlternatief.IsChecked.GetValueOrDefault(),
            .Ean = cbEan.IsChecked.GetValueOrDefault(), .Catalogus = cbCatalogus.IsChecked.GetValueOrDefault(), .Groep = cbGroep.IsChecked.GetValueOrDefault(), .Fabrikant = cbFabrikant.IsChecked.GetValueOrDefault(),
            .Leverancier = cbLeverancier.IsChecked.GetValueOrDefault(), .RefLeverancier = cbRefLeverancier.IsChecked.GetValueOrDefault(), .Bestelhoeveelheid = cbBestel.IsChecked.GetValueOrDefault(),
            .InVoorraadAanvinken = cbAfVoorraad.IsChecked.GetValueOrDefault()}
        ' When m.Iets is False, the user is told to tick something and no match runs.
        If Not m.Iets Then
            Await Dialoog.VraagAsync(vanaf, "Matchen met bibliotheek", "Vink aan wat je wil overnemen.", "OK")
            Return False
        End If
        ' The second confirmation names either the chosen count or the total stock count, matching
        ' the scope selectie will pass.
        Dim begin = If(rbAlleen.IsChecked, VertaalFuncties.VtF($"De gegevens van de {gekozen.Count} gekozen artikels gelijkzetten met de bibliotheek? Dit kan niet ongedaan gemaakt worden."),
                                           VertaalFuncties.VtF($"De gegevens van alle {aantal:#,##0} artikels in voorraad gelijkzetten met de bibliotheek? Dit kan niet ongedaan gemaakt worden."))
        If Await Dialoog.VraagAsync(vanaf, "Matchen?", begin, "Annuleren", "Matchen") <> 1 Then Return False
        Dim r As Voorraad.Matchresultaat
        ' An exception is folded into a Matchresultaat with Fout set, so the same result dialog
        ' reports both service errors and thrown ones.
        Try
            r = Await d.Voorraadbeheer.MatchenMetBibliotheekAsync(selectie(), m)
        Catch ex As Exception
            r = New Voorraad.Matchresultaat() With {.Fout = ex.Message}
        End Try
        ' A non-empty Fout is shown as a failure. Otherwise the updated count is shown, with the
        ' number of skipped blocked-price items appended only when it is above zero.
        Await Dialoog.VraagAsync(vanaf, "Matchen met bibliotheek",
            If(r.Fout <> "", VertaalFuncties.Vt("Lukte niet: ") & VertaalFuncties.Vt(r.Fout), VertaalFuncties.VtF($"{r.Bijgewerkt:#,##0} artikel(s) bijgewerkt.") & If(r.Geblokkeerd > 0, VertaalFuncties.VtF($" {r.Geblokkeerd} overgeslagen (kostprijs geblokkeerd)."), "")), "OK")
        ' A successful match that updated nothing still returns False.
        Return r.Fout = "" AndAlso r.Bijgewerkt > 0
    End Function

End Module
