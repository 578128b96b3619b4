' Builds the panel that lists a maintenance contract's visits, marks the sheet as changed, and
' copies the input fields back into the contract model. It also opens related sheets and saves
' first when needed. The _vullen and _gewijzigd flags are shared with the rest of the class: edits
' made while filling the fields are ignored, and EerstBewarenAsync saves only when Gewijzigd has
' set the flag. LeesVelden parses every numeric field before it writes anything, so a bad number
' leaves the model as it was.
Imports PrivoNix.Beheer
Imports PrivoNix.Onderhoud
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Media
Imports Avalonia.Threading

Partial Public Class OnderhoudFicheView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

    ' Alle invoervelden hieronder; de waarden worden uit de velden in het model verzameld bij bewaren.

    Private Function BeurtenPaneel() As Control
        ' The grid, the start index and the helper all use this one date-sorted copy, so an index
        ' found here points at the matching grid row.
        Dim beurtenLijst = _contract.Beurten.OrderBy(Function(b) b.Datum).ToList()
        Dim g = New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .MaxHeight = 360, .ItemsSource = beurtenLijst, .SelectionMode = DataGridSelectionMode.Single}
        g.Columns.Add(Kolom.Tekst("Gepland", "Datum", 120, 0, "{0:dd/MM/yyyy}"))
        g.Columns.Add(Kolom.Tekst("Werkbon", "Werkbon", 130, 0, Nothing))
        g.Columns.Add(Kolom.Badge(Of OnderhoudBeurt)("Toestand", Function(b) b.Toestand, 120))
        ' Scroll de lijst bij het openen naar de eerstvolgende open beurt, zodat je niet eerst zo ver moet scrollen.
        Dim eerstOpen = beurtenLijst.FindIndex(Function(r) r.Werkbon = "")
        ' An empty Werkbon counts as open. If the first two visits have a work order and the third
        ' has none, eerstOpen is 2; if every visit has one, it is -1.
        Dim beurten As New BeurtGridHelper With {.Grid = g, .SelectedIndex = eerstOpen, .Beurten = beurtenLijst, .Owner = Me}
        ' Posted at Background priority so the selection runs after the grid has laid out its
        ' rows; with -1 nothing is selected.
        If eerstOpen >= 0 Then Dispatcher.UIThread.Post(AddressOf beurten.SelectAndScroll, DispatcherPriority.Background)
        ' Double-click and the button share this delegate, and each checks first that a visit is
        ' selected, so an empty selection does nothing.
        Dim gaNaarWerkbon = New ResultFunc(Of Task)(AddressOf beurten.CreateWerkbonAsync)
        ' Dubbelklik op een rij opent de bijbehorende werkbon; alleen voor een beurt zonder werkbon bestaat nog niets:
        ' dan de werkbon maken uit het contract en meteen openen (dit laat de knop ‘Werkbon maken’ eveneens toe).
        AddHandler g.DoubleTapped, Async Sub(s, e)
                                       If TypeOf g.SelectedItem IsNot OnderhoudBeurt Then Exit Sub
                                       Await gaNaarWerkbon.Invoke()
                                   End Sub
        Dim balk = DirectCast(KalenderBalk(False), WrapPanel)
        Dim werkbonMaken = New Button With {.Content = "Werkbon maken", .Margin = New Thickness(0, 0, 8, 0)}
        werkbonMaken.Classes.Add("Primary")
        ToolTip.SetTip(werkbonMaken, "Een werkbon voor de gekozen beurt: klant, installatieadres en uit te voeren werk van het contract, met de componenten die mee moeten.")
        AddHandler werkbonMaken.Click, Async Sub(s, e)
                                       If TypeOf g.SelectedItem IsNot OnderhoudBeurt Then Exit Sub
                                       Await gaNaarWerkbon.Invoke()
                                   End Sub
        ' Inserting at 0 and 1 puts both buttons before the controls that KalenderBalk already
        ' placed in the bar.
        balk.Children.Insert(0, werkbonMaken)
        Dim loskoppelen = New Button With {.Content = "Werkbon loskoppelen", .Margin = New Thickness(0, 0, 8, 0)}
        loskoppelen.Classes.Add("Secondary")
        ToolTip.SetTip(loskoppelen, "De gekozen beurt weer zonder werkbon (de werkbon zelf blijft bestaan), zoals 'Doorboeking verwijderen' in TALTENIX.")
        AddHandler loskoppelen.Click, Sub(s, e)
                                          Dim b = TryCast(g.SelectedItem, OnderhoudBeurt)
                                          If b Is Nothing Then Exit Sub
                                          ' Only the link on the model object is cleared; the work
                                          ' order itself is untouched, and the change is saved
                                          ' later with the rest of the sheet.
                                          b.Werkbon = ""
                                          Gewijzigd()
                                      End Sub
        balk.Children.Insert(1, loskoppelen)
        ' The counts are taken once, when the panel is built.
        Dim uitleg = Kaart.CreateTextBlock(VertaalFuncties.VtF($"{beurtenLijst.Count} beurten · {beurtenLijst.Where(Function(r) r.Werkbon <> "").Count()} met werkbon · {beurtenLijst.Where(Function(r) r.Toestand = "Vervallen").Count()} vervallen. Dubbelklik opent de werkbon, of maakt er een voor een open beurt."), "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        uitleg.Margin = New Thickness(0, 6, 0, 0)
        Dim paneel = New StackPanel()
        paneel.Children.Add(balk)
        paneel.Children.Add(g)
        paneel.Children.Add(uitleg)
        Return paneel
    End Function

    Private Sub Gewijzigd()
        ' While the fields are being filled from the model, every field event would otherwise mark
        ' the sheet as changed.
        If _vullen Then Exit Sub
        _gewijzigd = True
        If _nietBewaard IsNot Nothing Then _nietBewaard.IsVisible = True
        _stappen.LegStraks()
    End Sub

    Private Sub Melding(t As String)
        _melding.Text = t
        ' An empty text hides the whole message frame.
        _meldingKader.IsVisible = t <> ""
    End Sub

    ''' <summary>Zet de getallen van de invoervelden in het model; geeft een foutmelding als een ervan geen getal is.</summary>
    Private Function LeesVelden() As String
        ' All five numbers are parsed first and the first error wins, in the order amount,
        ' invoices, visits, duration, distance; a blank field reads as 0.
        Dim bedrag As Double, perJaar As Double, beurten As Double, duurtijd As Double, afstand As Double
        Dim c = _contract
        For Each fout In {LeesVeld(_bedrag, "Bedrag per factuur", bedrag), LeesVeld(_facturenPerJaar, "Facturen per jaar", perJaar), LeesVeld(_beurtenPerJaar, "Beurten per jaar", beurten), LeesVeld(_duurtijd, "Duurtijd", duurtijd), LeesVeld(_afstand, "Afstand", afstand)}
            If fout <> "" Then Return fout
        Next
        c.LeveringsadresVolgnr = Waarde(_adres)
        c.ContactNaam = _contactNaam.Text?.Trim()
        c.ContactEmail = _contactEmail.Text?.Trim()
        c.ContactGsm = _contactGsm.Text?.Trim()
        c.BtwCode = Waarde(_btwCode)
        c.BtwType = Waarde(_btwType)
        c.Type = Waarde(_type)
        c.Soort = Waarde(_soort)
        c.Status = Waarde(_status)
        ' This must come before StartFacturatie and StartUitvoering, which fall back to c.Datum
        ' when no date is picked.
        c.Datum = If(_datum.SelectedDate, Date.Today)
        c.ProjectId = If(_project.Tekst, "").Trim()
        c.Omschrijving = If(_omschrijving.Text, "")
        c.Installatie = If(_installatie.Text, "")
        c.Medewerker1 = If(_medewerker1.Text, "").Trim()
        c.Medewerker2 = If(_medewerker2.Text, "").Trim()
        c.StartFacturatie = If(_startFacturatie.SelectedDate, c.Datum)
        c.FacturenPerJaar = perJaar
        ' For example, 12.3456 is stored as 12.35.
        c.Bedrag = Math.Round(bedrag, 2)
        c.FactuurOmschrijving = If(_factuurOmschrijving.Text, "").Trim()
        c.Eenheid = If(_eenheid.Text, "").Trim()
        c.Rekening = If(_rekening.Text, "").Trim()
        c.MetContractnummer = _metNummer.IsChecked.GetValueOrDefault()
        c.MetDatum = _metDatum.IsChecked.GetValueOrDefault()
        c.MetPeriode = _metPeriode.IsChecked.GetValueOrDefault()
        c.Indexeren = _indexeren.IsChecked.GetValueOrDefault()
        c.StartUitvoering = If(_startUitvoering.SelectedDate, c.Datum)
        c.BeurtenPerJaar = beurten
        ' CInt rounds halves to even, so 2.5 becomes 2 and 3.5 becomes 4.
        c.Duurtijd = CInt(duurtijd)
        c.Route = Waarde(_route)
        c.Afstand = afstand
        c.Actief = _actief.IsChecked.GetValueOrDefault()
        c.Geblokkeerd = _geblokkeerd.IsChecked.GetValueOrDefault()
        c.Statistiek = _statistiek.IsChecked.GetValueOrDefault()
        ' Unlike the other dates, this one stays Nothing when no date is chosen.
        c.Opgezegd = _opgezegd.SelectedDate
        c.RedenOpzegging = If(_reden.Text, "").Trim()
        Return ""
    End Function

    Private Shared Function LeesVeld(t As TextBox, naam As String, ByRef g As Double) As String
        ' g is reset first, so a blank field yields 0 with no error.
        g = 0
        If String.IsNullOrWhiteSpace(t.Text) Then Return ""
        Return If(Fichevelden.LeesGetal(t.Text, g), "", VertaalFuncties.VtF($"{VertaalFuncties.Vt(naam)} is geen getal."))
    End Function

    Private Function BuildCandidate(o As Object) As Control
        ' The cast throws InvalidCastException if the item is not an ElementKandidaat.
        Return Kandidaat(DirectCast(o, ElementKandidaat), _diensten.KostprijzenVerborgen)
    End Function

    Private Sub OpenRelatie(s As Object, e As Avalonia.Interactivity.RoutedEventArgs)
        _diensten.GaMetTerug(Function() New RelatieFicheView(_diensten, _contract.RelatieId, "", ""), Me)
    End Sub

    Private Sub OpenProject(s As Object, e As Avalonia.Interactivity.RoutedEventArgs)
        ' ProjectId is taken from the model, which LeesVelden updates, so a project typed but not
        ' yet read into the model is not used here.
        _diensten.GaMetTerug(Function() New ProjectFicheView(_diensten, _contract.ProjectId, Nothing), Me)
    End Sub

    Private Sub OnChanged()
        ' Field handlers go through here so they share the same changed logic.
        Gewijzigd()
    End Sub

    Private Async Function EerstBewarenAsync() As Task(Of Boolean)
        ' When nothing changed, this returns True without saving; otherwise it returns the result
        ' of BewaarAsync.
        If Not _gewijzigd Then Return True
        Return Await BewaarAsync()
    End Function
End Class
