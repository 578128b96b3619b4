' Builds the whole quote screen in code from the loaded _offerte, the lock result and the user's
' rights, and places the finished tree in Content. It has three parts. The header holds the back,
' title and save row, the action buttons and any read-only notice. The middle holds the line
' buttons, the article search and the lines grid, with the detail pane beside them. A message
' strip sits at the bottom. Rights decide what is enabled, while the grid's selection and row
' loading drive the detail pane and row styling through handlers added here.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Input
Imports Avalonia.Interactivity

Partial Public Class OfferteView
    Inherits UserControl

    ''' <summary>
    ''' bewerk decides whether anything may change: save, convert, approve and every line right all
    ''' require it. slot is the lock outcome; Nothing means no lock result was given, and then it
    ''' produces no notice of its own.
    ''' </summary>
    Private Sub Bouw(bewerk As Boolean, slot As Offertes.Vergrendeling)
        ' Kop: terug, titel met status en ondertitel, de knoppenrij en
        ' rechts bewaren.
        Dim terugKnop As New Button With {.Content = Lijstschermen.TerugTekst(_terugNaar),
            .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(0, 0, 12, 0)}
        terugKnop.Classes.Add("Terug")
        AddHandler terugKnop.Click, Async Sub(s, e) Await TerugAsync(Nothing)
        Dim titelRij As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 10}
        titelRij.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"Offerte {_offerte.Id}"), "PageTitle"))
        ' When no status matches, FirstOrDefault returns the default tuple, so Item2 is Nothing.
        ' VB string comparison treats Nothing as equal to "", so in that case no badge is added.
        Dim statuslabel = _keuzes.Statussen.FirstOrDefault(Function(s) s.Item1 = _offerte.StatusCode).Item2
        If statuslabel <> "" Then
            Dim badge = Kaart.Badge(PrivoNix.Offertes.Offerteuitkomst.Van(statuslabel))
            badge.VerticalAlignment = VerticalAlignment.Center
            ToolTip.SetTip(badge, statuslabel)
            titelRij.Children.Add(badge)
        End If
        ' Each part is built separately and any blank one is dropped before joining, so missing
        ' data never leaves a doubled " · ". For example, customer "A" with number "12", no
        ' project and no change date gives "A (12) · address · aangemaakt door X".
        Dim subtitel = Kaart.CreateTextBlock(String.Join(" · ", {_offerte.Klant & If(_offerte.KlantNummer <> "", $" ({_offerte.KlantNummer})", ""), _offerte.Adres,
            If(_offerte.ProjectId <> "", VertaalFuncties.Vt("project ") & _offerte.ProjectId, ""),
            VertaalFuncties.VtF($"aangemaakt door {_offerte.AangemaaktDoor}"),
            If(_offerte.GewijzigdOp Is Nothing, "", VertaalFuncties.VtF($"gewijzigd {_offerte.GewijzigdOp.Value:dd/MM/yyyy HH:mm} door {_offerte.GewijzigdDoor}"))
        }.Where(Function(x) x.Trim() <> "")), "PageSubtitle")
        subtitel.TextWrapping = Avalonia.Media.TextWrapping.Wrap
        Dim blok As New StackPanel() With {.Spacing = 3}
        blok.Children.Add(titelRij)
        blok.Children.Add(subtitel)

        ' The save button is kept in a field so its enabled state can be reached after the build;
        ' it starts disabled for read-only views.
        _bewaar = New Button With {.Content = "Bewaren (Ctrl+S)", .IsEnabled = bewerk,
            .VerticalAlignment = VerticalAlignment.Top}
        _bewaar.Classes.Add("Primary")
        AddHandler _bewaar.Click, Async Sub(s, e) Await BewaarAsync()

        Dim totalenrij As New WrapPanel() With {.ItemSpacing = 8, .LineSpacing = 8, .Margin = New Thickness(0, 12, 0, 0)}
        ' The scope captures the _offerte of this build, so the customer and project buttons act
        ' on that quote even if the field is replaced later.
        Dim scope As New BouwScope With {.Offerte = _offerte, .Owner = Me}
        ' A KlantId of 0 means there is no linked customer record, so no customer button is shown.
        If _offerte.KlantId <> 0 Then
            Dim klantKnop As New Button With {.Content = "Klant ⧉"}
            klantKnop.Classes.Add("Secondary")
            ToolTip.SetTip(klantKnop, "De klantenfiche in een nieuw venster (bv. als de klant belt). De offerte blijft open.")
            AddHandler klantKnop.Click, AddressOf scope.OpenRelatie
            totalenrij.Children.Add(klantKnop)
        End If
        If _offerte.ProjectId <> "" Then
            Dim projectKnop As New Button With {.Content = "Project"}
            projectKnop.Classes.Add("Secondary")
            AddHandler projectKnop.Click, AddressOf scope.OpenProject
            totalenrij.Children.Add(projectKnop)
        End If
        ' Conversion is offered only when the quote has no project yet and may be edited;
        ' otherwise the Project button above covers it.
        If _offerte.ProjectId = "" AndAlso bewerk Then
            Dim omzettenKnop As New Button With {.Content = "Omzetten naar project"}
            omzettenKnop.Classes.Add("Secondary")
            ToolTip.SetTip(omzettenKnop, "Zoals TALTENIX: een nieuw project met de gegevens van deze offerte, met de offerte als basisofferte.")
            AddHandler omzettenKnop.Click, Async Sub(s, e) Await NaarProjectAsync()
            totalenrij.Children.Add(omzettenKnop)
        End If
        ' The approve flow needs both edit mode and the Toevoegen right on 36.
        If bewerk AndAlso _diensten.Mag(36, Aanmelding.Toegang.Toevoegen) Then
            Dim goedgekeurdKnop As New Button With {.Content = "Goedgekeurd…"}
            goedgekeurdKnop.Classes.Add("Secondary")
            ToolTip.SetTip(goedgekeurdKnop, "De klant keurde de offerte goed: één scherm met alles wat er dan moet gebeuren (dossier, project, orderbevestiging, werkvoorbereiding, reserveren, bestellen, mail aan de klant), met de voorraad per artikel.")
            AddHandler goedgekeurdKnop.Click, Async Sub(s, e) Await GoedgekeurdAsync()
            totalenrij.Children.Add(goedgekeurdKnop)
        End If
        ' The PDF and send buttons are stored in fields, unlike the signing button, so their state
        ' can be changed after the build.
        _pdf = New Button With {.Content = "PDF"}
        _pdf.Classes.Add("Secondary")
        ToolTip.SetTip(_pdf, "De offerte met de lay-out van TALTENIX (ESTIMATE.RPT), zoals bewaard.")
        AddHandler _pdf.Click, Async Sub(s, e) Await PdfAsync()
        totalenrij.Children.Add(_pdf)
        totalenrij.Children.Add(AfdrukoptiesKnop())
        _versturen = New Button With {.Content = "Versturen…"}
        _versturen.Classes.Add("Secondary")
        ToolTip.SetTip(_versturen, "Per e-mail met de PDF als bijlage, met de mailtekst van de offertes in TALTENIX.")
        AddHandler _versturen.Click, Async Sub(s, e) Await VersturenAsync()
        totalenrij.Children.Add(_versturen)
        Dim tekenKnop As New Button With {.Content = "Laten tekenen…"}
        tekenKnop.Classes.Add("Secondary")
        ToolTip.SetTip(tekenKnop, "De klant digitaal laten tekenen: een mail met een link waar hij de offerte bekijkt en tekent (of weigert). Het resultaat komt hier en bij Mijn werk.")
        AddHandler tekenKnop.Click, Async Sub(s, e) Await LatenTekenenAsync()
        totalenrij.Children.Add(tekenKnop)

        ' De kop: links terug, in het midden de titel, rechts bewaren.
        Dim kopraster As New Grid With {.Margin = New Thickness(0, 0, 0, 8),
            .ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto"),
            .RowDefinitions = New RowDefinitions("Auto,Auto")}
        kopraster.Children.Add(terugKnop)
        Grid.SetColumn(blok, 1)
        kopraster.Children.Add(blok)
        Grid.SetColumn(_bewaar, 2)
        kopraster.Children.Add(_bewaar)
        Grid.SetRow(totalenrij, 1)
        Grid.SetColumn(totalenrij, 1)
        Grid.SetColumnSpan(totalenrij, 2)
        kopraster.Children.Add(totalenrij)

        Dim nieuweKop As New StackPanel() With {.Spacing = 8}

        nieuweKop.Children.Add(kopraster)
        ' The signing bar sits inside a ContentControl field, so its content can be swapped
        ' without rebuilding the header.
        _tekenbalk = New ContentControl() With {.Content = Ondertekenen.Balk(_diensten, Afdrukken.DocumentSoort.Offerte, _id, Nothing)}
        nieuweKop.Children.Add(_tekenbalk)
        ' Only one reason is shown, checked in order: no right first, then the quote's own lock,
        ' then a lock held elsewhere. A user without rights on a locked quote sees only the first
        ' message.
        Dim vergrendelReden = If(Not _mag, "Je hebt in TALTENIX geen recht om offertes te wijzigen: enkel bekijken.",
            If(_offerte.Vergrendeld, "Deze offerte is vergrendeld in TALTENIX: enkel bekijken.",
            If(slot IsNot Nothing AndAlso Not slot.Gelukt,
                VertaalFuncties.VtF($"In gebruik door {slot.Door} (TALTENIX of de ERP): enkel bekijken."), "")))
        If vergrendelReden <> "" Then
            Dim meldBand As New Border() With {.Background = Thema.Borstel("#FDF3DC"), .CornerRadius = New CornerRadius(6), .Padding = New Thickness(12, 8)}
            Dim bandPaneel As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 12}
            bandPaneel.Children.Add(New TextBlock() With {.Text = vergrendelReden, .VerticalAlignment = VerticalAlignment.Center,
                                                          .Foreground = Thema.Borstel("#7A5300")})
            ' Takeover is offered only when the lock failed and is held under the same user. The
            ' click navigates to a fresh OfferteView for the same _id with True as the third
            ' argument.
            If slot IsNot Nothing AndAlso Not slot.Gelukt AndAlso slot.ZelfdeGebruiker Then
                ' Eigen slot (TALTENIX of een andere pc onder dezelfde naam):
                ' overnemen zoals in TALTENIX.
                Dim overnemenKnop As New Button With {.Content = "Toch openen (het is je eigen naam)"}
                overnemenKnop.Classes.Add("Secondary")
                ToolTip.SetTip(overnemenKnop, "Zoals TALTENIX: staat de offerte op je eigen naam open (bv. niet netjes afgesloten, of een andere pc), dan kan je ze overnemen.")
                AddHandler overnemenKnop.Click, Sub(s, e) _diensten.Ga(New OfferteView(_diensten, _id, True))
                bandPaneel.Children.Add(overnemenKnop)
            End If
            meldBand.Child = bandPaneel
            nieuweKop.Children.Add(meldBand)
        End If
        nieuweKop.Children.Add(KopKaart(bewerk))
        ' _totalen, _grid and _melding are fields placed into a new tree on each build. Avalonia
        ' allows a control only one parent, so they pass through Ouder.Los or Kaart.Detach on the
        ' way in.
        nieuweKop.Children.Add(Ouder.Los(_totalen))

        ' De lijnenknoppen volgen de rechten op de lijnen: toevoegen,
        ' wijzigen en verwijderen.
        Dim magToevoegen = bewerk AndAlso _diensten.MagDetail(32, Aanmelding.Toegang.Toevoegen)
        Dim magWijzigen = bewerk AndAlso _diensten.MagDetail(32, Aanmelding.Toegang.Wijzigen)
        Dim magVerwijderen = bewerk AndAlso _diensten.MagDetail(32, Aanmelding.Toegang.Verwijderen)
        _magVerplaatsen = magWijzigen

        Dim linieRij As New WrapPanel() With {.Orientation = Orientation.Horizontal, .ItemSpacing = 6, .LineSpacing = 6, .Margin = New Thickness(0, 4, 0, 6), .IsVisible = True}
        ' Each tuple is label, kind code and tooltip. The kind is copied to a local so each click
        ' handler passes its own code to VoegToe.
        For Each d In {("+ Titel", "T", "Een titel onder de gekozen lijn (Ctrl+Shift+T)"), ("+ Subtitel", "S", "Een subtitel onder de gekozen lijn (Ctrl+Shift+S)"), ("+ Post", "P", "Een lege post onder de gekozen lijn (Ctrl+Shift+P)"), ("+ Tekst", "X", "Een tekstlijn onder de gekozen lijn (Ctrl+T)")}
            Dim b As New Button With {.Content = d.Item1, .IsEnabled = magToevoegen}
            b.Classes.Add("Secondary")
            ToolTip.SetTip(b, d.Item3)
            Dim soort = d.Item2
            AddHandler b.Click, Sub(s, e) VoegToe(soort)
            linieRij.Children.Add(b)
        Next
        ' The second value is the direction: -1 moves the chosen line up, +1 moves it down.
        For Each h In {("↑", -1), ("↓", 1)}
            Dim pijlKnop As New Button With {.Content = h.Item1, .MinWidth = 36, .IsEnabled = magWijzigen}
            pijlKnop.Classes.Add("Secondary")
            Dim kant = h.Item2
            ToolTip.SetTip(pijlKnop, If(kant < 0, "Lijn omhoog (Alt+↑)", "Lijn omlaag (Alt+↓)"))
            AddHandler pijlKnop.Click, Sub(s, e) Verplaats(kant)
            linieRij.Children.Add(pijlKnop)
        Next
        Dim zoeker = ArtikelZoeker(magToevoegen)
        ' First, as it sets _magToevoegen, which BibliotheekKnop reads.
        VoegBlokknoppenToe(linieRij, magToevoegen, magVerwijderen)
        ' Werkbladknop vooraan, daarachter de analyse, de stappen en de
        ' bibliotheek.
        Dim lijnblokken As New List(Of Control) From {WerkbladKnop()}


        ' With GeenKost set, both the analysis button and the Marge column are left out.
        If Not GeenKost Then
            lijnblokken.Add(AnalyseKnop())
        End If

        lijnblokken.Add(StapKnoppen())
        lijnblokken.Add(BibliotheekKnop())
        For i = 0 To lijnblokken.Count - 1
            linieRij.Children.Insert(i, lijnblokken(i))
        Next


        ' Actions, options and delete are appended after the block buttons, so they end the row.
        linieRij.Children.Add(ActiesKnop(magWijzigen))


        linieRij.Children.Add(OptiesKnop())

        Dim verwijderKnop As New Button With {.Content = "Verwijderen", .IsEnabled = magVerwijderen}
        verwijderKnop.Classes.Add("Secondary")
        ToolTip.SetTip(verwijderKnop, "De gekozen lijnen verwijderen (Delete). Terugzetten: Ctrl+Z.")
        AddHandler verwijderKnop.Click, Async Sub(s, e) Await VerwijderAsync()
        linieRij.Children.Add(verwijderKnop)
        linieRij.Children.Add(New TextBlock() With {.Text = "Aantal en eenheidsprijs pas je aan in de tabel; de berekening rechts.",
            .VerticalAlignment = VerticalAlignment.Center, .Foreground = Thema.Borstel("#5F6773"), .Margin = New Thickness(10, 0, 0, 0)})

        ' The columns are cleared first so a repeated build does not stack duplicate columns on
        ' the reused grid.
        _grid.Columns.Clear()
        _grid.IsReadOnly = Not magWijzigen
        _grid.Columns.Add(New DataGridTextColumn() With {.Header = "Pos.", .Binding = New Avalonia.Data.Binding("Positie"), .Width = New DataGridLength(95), .IsReadOnly = True})
        _grid.Columns.Add(OmschrijvingKolom())
        _grid.Columns.Add(New DataGridTextColumn() With {.Header = "Aard", .Binding = New Avalonia.Data.Binding("Aard"), .Width = New DataGridLength(50), .IsReadOnly = True})
        _grid.Columns.Add(Kolom.Bewerkbaar("Aantal", "Aantal", 70))
        _grid.Columns.Add(New DataGridTextColumn() With {.Header = "Eenh.", .Binding = New Avalonia.Data.Binding("Eenheid"), .Width = New DataGridLength(50), .IsReadOnly = True})
        _grid.Columns.Add(Kolom.Bewerkbaar("Eenh.prijs", "Eenheidsprijs", 95))
        _grid.Columns.Add(Kolom.Tekst("Totaal", "Totaal", 120))
        If Not GeenKost Then
            _grid.Columns.Add(Kolom.Tekst("Marge", "Marge", 58))
        End If
        ' The OK column is given an empty callback, so toggling it triggers no extra action here.
        _grid.Columns.Add(Kolom.Vink("OK", "Goedgekeurd", Sub()
                                                          End Sub, 44))
        ' Skip(3) passes over Pos., the description column and Aard. Any later text column that is
        ' not already read-only follows the change right.
        For Each k In _grid.Columns.Skip(3)
            If TypeOf k Is DataGridTextColumn AndAlso Not CType(k, DataGridTextColumn).IsReadOnly Then k.IsReadOnly = Not magWijzigen
        Next
        _grid.ItemsSource = _rijen
        ' Every branch sets background, weight and foreground, so a row reused by the grid for
        ' another item never keeps the previous item's styling. Title rows and "S" subtitle rows
        ' get their own brushes. Elements turn semi-bold only when the ShowElementsBold option is
        ' set, and rows where TeltNiet is true get the muted foreground.
        AddHandler _grid.LoadingRow, Sub(s, e)
                                         ' Items that are not an OfferteRij keep the grid's
                                         ' default styling.
                                         Dim rij = TryCast(e.Row.DataContext, OfferteRij)
                                         If rij IsNot Nothing Then
                                             e.Row.Background = If(rij.Lijn.IsTitel, Thema.Borstel("#EEF3F8"), If(rij.Lijn.Titel = "S", Thema.Borstel("#F6F8FA"), Avalonia.Media.Brushes.Transparent))
                                             e.Row.FontWeight = If(rij.Lijn.IsTitel OrElse rij.Lijn.Titel = "S" OrElse (rij.Lijn.IsElement AndAlso OfferteOpties.Lees("ShowElementsBold")), Avalonia.Media.FontWeight.SemiBold, Avalonia.Media.FontWeight.Normal)
                                             e.Row.Foreground = Thema.Borstel(If(rij.TeltNiet, "#9AA3AE", "#1F2933"))
                                         End If
                                     End Sub
        ' The detail pane follows the selection, so each selection change rebuilds it through
        ' ToonDetail.
        AddHandler _grid.SelectionChanged, Sub(s, e) ToonDetail()
        ' The grid only accepts library drops when lines may be added.
        If magToevoegen Then MaakBibliotheekDoel(_grid)
        AddHandler _grid.DoubleTapped, Sub(s, e) OpenAnalyse()

        ' The button row and search take their natural height; the grid gets the remaining space.
        Dim tabel As New Grid() With {.RowDefinitions = New RowDefinitions("Auto,Auto,*")}
        tabel.Children.Add(linieRij)
        Grid.SetRow(zoeker, 1)
        tabel.Children.Add(zoeker)
        Grid.SetRow(_grid, 2)
        tabel.Children.Add(Ouder.Los(_grid))

        ' Horizontal scrolling is disabled so the detail content is held to the pane's width.
        Dim rechtsPaneel = New Border() With {.Margin = New Thickness(12, 0, 0, 0), .Child = New ScrollViewer() With {
            .Content = _detail, .HorizontalScrollBarVisibility = Avalonia.Controls.Primitives.ScrollBarVisibility.Disabled}}
        rechtsPaneel.Classes.Add("Card")
        ' The table takes all width left over after the detail pane's fixed 340 units.
        Dim midden = New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,340")}
        midden.Children.Add(tabel)
        Grid.SetColumn(rechtsPaneel, 1)
        midden.Children.Add(rechtsPaneel)

        ' The header and message strip size to content; the middle row fills the rest of the view.
        Dim geheel = New Grid() With {.RowDefinitions = New RowDefinitions("Auto,*,Auto")}
        geheel.Children.Add(nieuweKop)
        Grid.SetRow(midden, 1)
        geheel.Children.Add(midden)
        _melding.Margin = New Thickness(0, 6, 0, 0)
        Grid.SetRow(_melding, 2)
        geheel.Children.Add(Kaart.Detach(_melding))
        ' Content is replaced as a whole, then ToonDetail fills the new detail pane for the
        ' current selection, which may be none.
        Content = geheel
        ToonDetail()
    End Sub


End Class
