' Edits label designs. A user control loads the stored designs from the Etiketten service and lets
' the user pick one. It edits a working copy of that design's paper format, general settings and
' positioned elements (field, fixed text, barcode, QR code) on a zoomed millimetre canvas. The
' input boxes write straight into the working copy through change handlers, and the shared _vullen
' flag silences those handlers whenever the code fills the boxes itself. Unsaved state is found by
' comparing a JSON serialization of the working copy with a snapshot taken when a design is shown.
' Saving, deleting, a one-sheet proof PDF and a sample-article search go through the service and
' then redraw the canvas or reload the selector.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding
Imports PrivoNix.Afdrukken
Imports PrivoNix.Etiketten

Public Class EtiketOntwerper
    Inherits UserControl

    ''' <summary>
    ''' Snap grid in millimetres for dragging and resizing on the canvas, applied by Snap. It
    ''' matches the default 0.5 step of the boxes built by Maat.
    ''' </summary>
    Const Rooster As Double = 0.5
    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Computed once in the constructor. It enables the design buttons and inputs and decides
    ''' whether the chosen element gets a drag handle.
    ''' </summary>
    Private ReadOnly _mag As Boolean
    ''' <summary>
    ''' In-memory list behind the selector. It is replaced whole each time the list is reloaded from
    ''' the service, so a new design added by NieuwAsync lives only here until it is saved.
    ''' </summary>
    Private _ontwerpen As New List(Of EtiketOntwerp)
    ''' <summary>
    ''' Working copy of the shown design. Every input writes into it, and BewaarAsync sends it to
    ''' the service.
    ''' </summary>
    Private _o As EtiketOntwerp
    ''' <summary>
    ''' Element whose properties are shown and that gets the drag handle on the canvas. Nothing
    ''' hides the properties panel.
    ''' </summary>
    Private _gekozen As EtiketElement
    ''' <summary>
    ''' Set while the code itself fills controls, so the SelectionChanged, ValueChanged and
    ''' TextChanged handlers ignore those changes instead of writing them back or marking the design
    ''' changed. Each setter sets it to True, fills the controls, then sets it back to False.
    ''' </summary>
    Private _vullen As Boolean
    ''' <summary>
    ''' Unsaved flag, recomputed by Gewijzigd, forced on by NieuwAsync and cleared by ToonKeuze.
    ''' WisselAsync and NieuwAsync check it before they discard the working copy.
    ''' </summary>
    Private _gewijzigd As Boolean
    ''' <summary>
    ''' Index in the selector of the design shown in the editor, as set by ToonKeuze.
    ''' </summary>
    Private _getoond As Integer
    ''' <summary>
    ''' JSON snapshot of _o taken in ToonKeuze. Gewijzigd compares against it, so undoing an edit by
    ''' hand clears the unsaved message again. NieuwAsync empties it so a new design counts as
    ''' changed until it is saved.
    ''' </summary>
    Private _bewaard As String = ""
    ''' <summary>
    ''' Article whose values fill the canvas preview and the proof PDF. It starts as the built-in
    ''' sample, and ZoekVoorbeeldAsync replaces it.
    ''' </summary>
    Private _voorbeeld As EtiketArtikel = VoorbeeldArtikel()
    Private ReadOnly _keuze As New ComboBox With {.MinWidth = 300}
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _naam As New TextBox With {.MaxLength = 100}
    Private ReadOnly _formaat As New ComboBox With {.HorizontalAlignment = HorizontalAlignment.Stretch}
    Private ReadOnly _printer As New CheckBox With {.Content = "Etikettenprinter: één etiket per pagina"}
    Private ReadOnly _etiketBreedte As NumericUpDown = Maat(10, 300), _etiketHoogte As NumericUpDown = Maat(8, 300)
    Private ReadOnly _kolommen As NumericUpDown = Maat(1, 20, 1), _rijen As NumericUpDown = Maat(1, 40, 1)
    Private ReadOnly _margeBoven As NumericUpDown = Maat(0, 100), _margeLinks As NumericUpDown = Maat(0, 100)
    Private ReadOnly _tussenKolommen As NumericUpDown = Maat(0, 50), _tussenRijen As NumericUpDown = Maat(0, 50)
    Private ReadOnly _paginaBreedte As NumericUpDown = Maat(50, 420), _paginaHoogte As NumericUpDown = Maat(50, 600)
    Private ReadOnly _velVak As New StackPanel With {.Spacing = 6}
    Private ReadOnly _formaatFout As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _lettertype As New ComboBox With {
        .ItemsSource = New String() {"Segoe UI", "Arial", "Calibri", "Verdana", "Tahoma", "Consolas"},
        .MinWidth = 160}
    Private ReadOnly _prijs As New ComboBox With {
        .ItemsSource = New String() {"Adviesprijs (catalogus)", "Verkoopprijs 1", "Verkoopprijs 2", "Verkoopprijs 3"},
        .MinWidth = 200}
    Private ReadOnly _rand As New CheckBox With {.Content = "Dunne rand rond elk etiket (om op gewoon papier te proberen)"}
    Private ReadOnly _doek As New Canvas With {.Background = Brushes.White, .ClipToBounds = True}
    Private ReadOnly _elementen As New ListBox With {.SelectionMode = SelectionMode.Single, .MaxHeight = 280}
    Private ReadOnly _artikelZoek As New TextBox With {.Watermark = "artikelnummer of EAN voor het voorbeeld", .Width = 260}
    ''' <summary>
    ''' Screen pixels per millimetre on the canvas. Teken recomputes it from the label size, and all
    ''' pointer maths uses it to turn pixel offsets into millimetres.
    ''' </summary>
    Private _zoom As Double = 6
    Private ReadOnly _eigenschappen As New StackPanel With {.Spacing = 8}
    Private ReadOnly _soortTekst As TextBlock = Kaart.CreateTextBlock("", "SectionTitle")
    Private ReadOnly _veld As New ComboBox With {.HorizontalAlignment = HorizontalAlignment.Stretch}
    Private ReadOnly _tekst As New TextBox With {.AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap, .MinHeight = 50,
                                                 .Watermark = "Vaste tekst; {prijs_incl} of {code} wordt ingevuld"}
    Private ReadOnly _x As NumericUpDown = Maat(0, 300), _y As NumericUpDown = Maat(0, 300)
    Private ReadOnly _breedte As NumericUpDown = Maat(1, 300), _hoogte As NumericUpDown = Maat(1, 300)
    Private ReadOnly _grootte As NumericUpDown = Maat(4, 72)
    Private ReadOnly _vet As New CheckBox With {.Content = "Vet"}
    Private ReadOnly _uitlijning As New ComboBox With {
        .ItemsSource = New String() {"Links", "Midden", "Rechts"},
        .MinWidth = 110}
    Private ReadOnly _metTekst As New CheckBox With {.Content = "De code ook leesbaar eronder"}
    ''' <summary>
    ''' ToonEigenschappen shows or hides these rows according to the kind of the chosen element.
    ''' </summary>
    Private ReadOnly _veldRij As New StackPanel With {.Spacing = 2}, _tekstRij As New StackPanel With {.Spacing = 2},
                     _letterRij As New StackPanel With {.Spacing = 2}

    ''' <summary>
    ''' Builds a numeric box without a spinner. A whole-number step shows integers, while the
    ''' default 0.5 step shows at most one decimal, e.g. 12.5.
    ''' </summary>
    Private Shared Function Maat(minimum As Double, maximum As Double,
                                 Optional stap As Double = 0.5) As NumericUpDown
        Return New NumericUpDown With {.Minimum = New Decimal(minimum), .Maximum = New Decimal(maximum),
                                       .Increment = New Decimal(stap),
                                       .FormatString = If(stap >= 1, "0", "0.#"), .Width = 62,
                                       .ShowButtonSpinner = False}
    End Function

    ''' <summary>
    ''' Builds the sample article shown until a real one is searched. Each tuple sets one value
    ''' keyed by field name, and the date is today's in dd/MM/yyyy regardless of the user's culture.
    ''' </summary>
    Private Shared Function VoorbeeldArtikel() As EtiketArtikel
        Dim a As New EtiketArtikel With {.ArtId = 0}
        For Each o In {("code", "ART-1001"), ("code2", "XVB-3G25"), ("omschrijving", "Kabel XVB 3G2,5 (per meter)"),
                       ("eenheid", "m"), ("prijs_excl", "€ 2,15"), ("prijs_incl", "€ 2,60"), ("prijs_eenheid", "€ 2,60 / m"),
                       ("brutoprijs_excl", "€ 2,40"), ("brutoprijs_incl", "€ 2,90"),
                       ("kostprijs_excl", "€ 1,45"), ("kostprijs_incl", "€ 1,75"),
                       ("leverancier", "Groothandel"), ("ref_leverancier", "1234567"), ("merk", "Merk"),
                       ("locatie", "Magazijn"), ("plaats", "A-12-3"), ("locatie_plaats", "Magazijn / A-12-3"),
                       ("ean", "5412345678908"), ("groep", "Kabels"), ("datum", Date.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))}
            a.Waarden(o.Item1) = o.Item2
        Next
        Return a
    End Function

    Public Sub New(diensten As Diensten)
        _diensten = diensten
        ' Editing is allowed with the Wijzigen right from Mag, or for an administrator. The ?.
        ' makes a missing user count as not an administrator.
        _mag = diensten.Mag(21, Toegang.Wijzigen) OrElse diensten.Gebruiker?.IsAdministrator = True
        Content = Kaart.Laden("Etiketten laden…")
        ' The loading placeholder is shown first and loading is posted to the UI thread, so the
        ' constructor returns before the service call runs.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    ''' <summary>
    ''' On a load error the whole content becomes the error message and the editor is not built.
    ''' Otherwise Bouw creates the controls and ToonKeuze(0) shows the first design.
    ''' </summary>
    Private Async Function LaadAsync() As Task
        Try
            _ontwerpen = Await _diensten.Etiketten.OntwerpenAsync()
        Catch ex As Exception
            Content = Kaart.CreateTextBlock(VertaalFuncties.Vt("Laden lukte niet: ") & ex.Message, "Muted")
            Return
        End Try
        Bouw()
        ToonKeuze(0)
    End Function

    ''' <summary>
    ''' Lays out one line: a fixed 104-pixel label followed by the given controls, all centred
    ''' vertically.
    ''' </summary>
    Private Shared Function Rij(label As String, ParamArray inhoud As Control()) As Control
        Dim paneel As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 6}
        Dim opschrift As TextBlock = Kaart.CreateTextBlock(label, "FieldLabel")
        opschrift.Width = 104
        opschrift.VerticalAlignment = VerticalAlignment.Center
        paneel.Children.Add(opschrift)
        For Each c As Control In inhoud
            c.VerticalAlignment = VerticalAlignment.Center
            paneel.Children.Add(c)
        Next
        Return paneel
    End Function

    ''' <summary>
    ''' Builds the page once and wires every handler. The handlers read and write _o and _gekozen
    ''' and return early while _o is Nothing, so the editor only acts after ToonKeuze has set a
    ''' design.
    ''' </summary>
    Private Sub Bouw()
        ' Buttons that change designs are disabled without edit rights; the proof PDF button stays
        ' available to everyone.
        Dim nieuw As New Button With {.Content = "+  Nieuw", .IsEnabled = _mag}
        Dim kopie As New Button With {.Content = "Kopiëren", .IsEnabled = _mag}
        Dim weg As New Button With {.Content = "Verwijderen", .IsEnabled = _mag}
        Dim bewaar As New Button With {.Content = "Bewaren", .IsEnabled = _mag}
        Dim proef As New Button With {.Content = "Proef-PDF (één vel)"}
        nieuw.Classes.Add("Secondary")
        kopie.Classes.Add("Secondary")
        weg.Classes.Add("Ghost")
        bewaar.Classes.Add("Primary")
        proef.Classes.Add("Secondary")
        ToolTip.SetTip(proef, "Een PDF met één vel (of één etiket) vol met het voorbeeldartikel, om op papier te proberen.")
        AddHandler nieuw.Click, Async Sub() Await NieuwAsync(False)
        AddHandler kopie.Click, Async Sub() Await NieuwAsync(True)
        AddHandler weg.Click, Async Sub() Await VerwijderAsync()
        AddHandler bewaar.Click, Async Sub() Await BewaarAsync()
        AddHandler proef.Click, Async Sub() Await ProefAsync()
        ' Ignored while the code sets the selection itself. A user choice goes through
        ' WisselAsync, which can ask about unsaved changes and undo the choice.
        AddHandler _keuze.SelectionChanged, Async Sub()
                                                If Not _vullen Then
                                                    Await WisselAsync()
                                                End If
                                            End Sub

        Dim kop As New WrapPanel With {.Margin = New Thickness(0, 0, 0, 10)}
        For Each c As Control In {_keuze, nieuw, kopie, weg, bewaar, proef}
            c.Margin = New Thickness(0, 0, 8, 4)
            kop.Children.Add(c)
        Next
        _melding.TextWrapping = TextWrapping.Wrap

        'Linker kolom: papier en algemeen.
        _formaat.ItemsSource = EtiketFormaat.Voorbeelden.Select(Function(f) f.Naam).Concat({"Eigen formaat"}).ToList()
        ' Picking a preset replaces the format with its Kopie and refills the paper boxes. Picking
        ' the last entry changes nothing here, because custom values come from the boxes.
        AddHandler _formaat.SelectionChanged, Sub()
                                                  If _vullen OrElse _o Is Nothing Then Return
                                                  Dim i = _formaat.SelectedIndex
                                                  If i >= 0 AndAlso i < EtiketFormaat.Voorbeelden.Count Then
                                                      _o.Formaat = EtiketFormaat.Voorbeelden(i).Kopie()
                                                      ZetPapier()
                                                      Gewijzigd(True)
                                                  End If
                                              End Sub
        _velVak.Children.Add(Rij("Kolommen × rijen", _kolommen, Kaart.CreateTextBlock("×", "Muted"), _rijen))
        _velVak.Children.Add(Rij("Marge boven", _margeBoven, Kaart.CreateTextBlock("mm", "Muted")))
        _velVak.Children.Add(Rij("Marge links", _margeLinks, Kaart.CreateTextBlock("mm", "Muted")))
        _velVak.Children.Add(Rij("Tussen kolommen", _tussenKolommen, Kaart.CreateTextBlock("mm", "Muted")))
        _velVak.Children.Add(Rij("Tussen rijen", _tussenRijen, Kaart.CreateTextBlock("mm", "Muted")))
        _velVak.Children.Add(Rij("Vel", _paginaBreedte, Kaart.CreateTextBlock("×", "Muted"), _paginaHoogte, Kaart.CreateTextBlock("mm", "Muted")))
        _formaatFout.TextWrapping = TextWrapping.Wrap
        Dim papier As New StackPanel With {.Spacing = 8}
        papier.Children.Add(Kaart.CreateTextBlock("Naam", "FieldLabel"))
        papier.Children.Add(Ouder.Los(_naam))
        papier.Children.Add(Kaart.CreateTextBlock("Papier", "FieldLabel"))
        papier.Children.Add(Ouder.Los(_formaat))
        papier.Children.Add(Ouder.Los(_printer))
        papier.Children.Add(Rij("Etiket", _etiketBreedte, Kaart.CreateTextBlock("×", "Muted"), _etiketHoogte, Kaart.CreateTextBlock("mm", "Muted")))
        papier.Children.Add(Ouder.Los(_velVak))
        papier.Children.Add(Ouder.Los(_formaatFout))
        Dim algemeen As New StackPanel With {.Spacing = 8}
        algemeen.Children.Add(Rij("Lettertype", _lettertype))
        algemeen.Children.Add(Rij("Prijs", _prijs))
        Dim prijsUitleg = Kaart.CreateTextBlock("Prijs = de gekozen verkoopprijs (leeg = de adviesprijs) plus de bijdragen " _
                                  & "(Recupel, Bebat, Auvibel). " _
                                  & "Brutoprijs = altijd de adviesprijs plus de bijdragen; kostprijs = de kostprijs " _
                                  & "van het artikel. Incl. = met de btw van het artikel.", "Muted")
        prijsUitleg.TextWrapping = TextWrapping.Wrap
        algemeen.Children.Add(prijsUitleg)
        algemeen.Children.Add(Ouder.Los(_rand))

        Dim linker As New StackPanel With {.Spacing = 14, .Margin = New Thickness(0, 0, 14, 20)}
        linker.Children.Add(Projectoverzicht.Kaartje("Papier", "Een vel met etiketten (A4) of een etikettenprinter.",
                                                     papier))
        linker.Children.Add(Projectoverzicht.Kaartje("Algemeen", "", algemeen))

        'Middelste kolom: de onderdelen van het ontwerp.
        Dim knoppen As New WrapPanel
        ' Each add button passes its kind string to VoegToe. The strings must match the Select
        ' Case branches there and in MaakVak.
        Dim toevoeg = Function(tekst As String, soort As String) As Button
                          Dim k As New Button With {.Content = tekst, .IsEnabled = _mag}
                          k.Classes.Add("Secondary")
                          AddHandler k.Click, Sub() VoegToe(soort)
                          Return k
                      End Function
        For Each k As Control In {toevoeg("+ Veld", "veld"), toevoeg("+ Tekst", "tekst"),
                                   toevoeg("+ Streepjescode", "streepjescode"), toevoeg("+ QR-code", "qr")}
            k.Margin = New Thickness(0, 0, 8, 6)
            knoppen.Children.Add(k)
        Next
        ' Maps the list position back to an element. An index out of range, or no design, selects
        ' nothing, which hides the properties panel.
        AddHandler _elementen.SelectionChanged, Sub()
                                                    If _vullen Then Return
                                                    Dim i = _elementen.SelectedIndex
                                                    Kies(If(i >= 0 AndAlso _o IsNot Nothing AndAlso i < _o.Elementen.Count, _o.Elementen(i), Nothing))
                                                End Sub
        Dim toonKnop As New Button With {.Content = "Artikel tonen"}
        toonKnop.Classes.Add("Secondary")
        AddHandler toonKnop.Click, Async Sub() Await ZoekVoorbeeldAsync()
        ' Enter in the search box runs the same search as the button.
        AddHandler _artikelZoek.KeyDown, Async Sub(s, e)
                                             If e.Key = Key.Enter Then Await ZoekVoorbeeldAsync()
                                         End Sub
        Dim zoek As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        zoek.Children.Add(Ouder.Los(_artikelZoek))
        zoek.Children.Add(toonKnop)
        Dim doekomlijsting As New Border With {.Child = _doek, .BoxShadow = BoxShadows.Parse("0 2 10 0 #33000000"),
                                               .HorizontalAlignment = HorizontalAlignment.Left, .Margin = New Thickness(0, 6, 0, 12)}
        Dim uitleg As TextBlock = Kaart.CreateTextBlock("Sleep een onderdeel om het te verplaatsen; het blauwe hoekje " _
                                          & "rechtsonder maakt het groter of kleiner (op 0,5 mm).", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        Dim midden As New StackPanel With {.Spacing = 8, .Margin = New Thickness(0, 0, 14, 20)}
        midden.Children.Add(Kaart.CreateTextBlock("Etiket", "SectionTitle"))
        midden.Children.Add(uitleg)
        midden.Children.Add(doekomlijsting)
        midden.Children.Add(zoek)
        midden.Children.Add(Kaart.CreateTextBlock("Onderdelen", "FieldLabel"))
        midden.Children.Add(knoppen)
        midden.Children.Add(Ouder.Los(_elementen))

        'Rechter kolom: de eigenschappen van het gekozen onderdeel.
        Dim velden As List(Of String) = Etiketvelden.Alle.Select(Function(v) v.Item2).ToList()
        _veld.ItemsSource = velden
        _veldRij.Children.Add(Kaart.CreateTextBlock("Veld", "FieldLabel"))
        _veldRij.Children.Add(Ouder.Los(_veld))
        _tekstRij.Children.Add(Kaart.CreateTextBlock("Tekst", "FieldLabel"))
        _tekstRij.Children.Add(Ouder.Los(_tekst))
        _letterRij.Children.Add(Rij("Grootte (pt)", _grootte))
        _letterRij.Children.Add(Rij("", _vet, _uitlijning))
        Dim verwijder As New Button With {.Content = "Onderdeel verwijderen", .IsEnabled = _mag}
        verwijder.Classes.Add("Ghost")
        AddHandler verwijder.Click, Sub() VerwijderElement()
        _eigenschappen.Children.Add(Ouder.Los(_soortTekst))
        _eigenschappen.Children.Add(Ouder.Los(_veldRij))
        _eigenschappen.Children.Add(Ouder.Los(_tekstRij))
        _eigenschappen.Children.Add(Rij("Links × boven", _x, Kaart.CreateTextBlock("×", "Muted"), _y))
        _eigenschappen.Children.Add(Rij("Breedte × hoogte", _breedte, Kaart.CreateTextBlock("×", "Muted"), _hoogte))
        _eigenschappen.Children.Add(Ouder.Los(_letterRij))
        _eigenschappen.Children.Add(Ouder.Los(_metTekst))
        _eigenschappen.Children.Add(verwijder)
        Dim rechter As New StackPanel With {.Spacing = 10}
        rechter.Children.Add(Projectoverzicht.Kaartje("Gekozen onderdeel", "", _eigenschappen))
        Dim velduitleg = Kaart.CreateTextBlock(VertaalFuncties.Vt("Velden: ") _
            & String.Join(", ", Etiketvelden.Alle.Select(Function(v) "{" & v.Item1 & "}")) _
            & VertaalFuncties.Vt(". In vaste tekst en in een QR-code met eigen tekst worden ze ingevuld."), "Muted")
        velduitleg.TextWrapping = TextWrapping.Wrap
        rechter.Children.Add(velduitleg)
        ' Two-column grid with a 16-pixel gap: the parts controls on the left and the properties
        ' card in a fixed 300-pixel column on the right.
        Dim kolomR As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,16,300")}
        Dim lager As New StackPanel With {.Spacing = 8}
        ' Children after the first four of midden (heading, explanation, canvas frame, search row)
        ' are moved into the left column of that grid: the parts label, the add buttons and the
        ' parts list. ToList takes a snapshot first, so removing children inside the loop is
        ' allowed.
        For Each tail In midden.Children.Skip(4).ToList()
            midden.Children.Remove(tail)
            lager.Children.Add(tail)
        Next
        kolomR.Children.Add(lager)
        Grid.SetColumn(rechter, 2)
        kolomR.Children.Add(rechter)
        midden.Children.Add(kolomR)

        ' Page grid: row 0 holds the toolbar across both columns, row 1 the message line, and row
        ' 2 the scrolling 330-pixel left column and the wider right part.
        Dim pagina As New Grid With {.ColumnDefinitions = New ColumnDefinitions("330,*"),
                                     .RowDefinitions = New RowDefinitions("Auto,Auto,*")}
        pagina.Children.Add(kop)
        Grid.SetColumnSpan(kop, 2)
        Grid.SetRow(_melding, 1)
        Grid.SetColumnSpan(_melding, 2)
        pagina.Children.Add(Ouder.Los(_melding))
        _melding.Margin = New Thickness(0, 0, 0, 8)
        Dim linkerBalk As New ScrollViewer With {.Content = linker}
        ' With horizontal scrolling off, the right part is laid out to the available width instead
        ' of growing sideways.
        Dim rechterBalk As New ScrollViewer With {.Content = midden, .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled}
        Grid.SetRow(linkerBalk, 2)
        pagina.Children.Add(linkerBalk)
        Grid.SetRow(rechterBalk, 2)
        Grid.SetColumn(rechterBalk, 1)
        pagina.Children.Add(rechterBalk)
        Content = pagina

        'De invoerbakken zijn het ontwerp; ze lezen elke wijziging direct weer in.
        For Each num In {_etiketBreedte, _etiketHoogte, _kolommen, _rijen, _margeBoven, _margeLinks, _tussenKolommen, _tussenRijen, _paginaBreedte, _paginaHoogte}
            AddHandler num.ValueChanged, Sub() PapierGewijzigd()
        Next
        AddHandler _printer.IsCheckedChanged, Sub() PapierGewijzigd()
        ' The name, price choice and border do not change the canvas, so these handlers pass False
        ' and skip the redraw.
        AddHandler _naam.TextChanged, Sub()
                                          If _vullen OrElse _o Is Nothing Then Return
                                          _o.Naam = If(_naam.Text, "")
                                          Gewijzigd(False)
                                      End Sub
        AddHandler _lettertype.SelectionChanged, Sub()
                                                     If _vullen OrElse _o Is Nothing Then Return
                                                     _o.Lettertype = If(TryCast(_lettertype.SelectedItem, String), "Segoe UI")
                                                     Gewijzigd(True)
                                                 End Sub
        AddHandler _prijs.SelectionChanged, Sub()
                                                If _vullen OrElse _o Is Nothing Then Return
                                                ' A missing selection (-1) is stored as 0.
                                                _o.Prijs = Math.Max(0, _prijs.SelectedIndex)
                                                Gewijzigd(False)
                                            End Sub
        AddHandler _rand.IsCheckedChanged, Sub()
                                               If _vullen OrElse _o Is Nothing Then Return
                                               _o.Rand = _rand.IsChecked.GetValueOrDefault()
                                               Gewijzigd(False)
                                           End Sub
        ' Every property box of the chosen element goes through ElementGewijzigd, which writes all
        ' of them back together.
        For Each num In {_x, _y, _breedte, _hoogte, _grootte}
            AddHandler num.ValueChanged, Sub() ElementGewijzigd()
        Next
        AddHandler _veld.SelectionChanged, Sub() ElementGewijzigd()
        AddHandler _tekst.TextChanged, Sub() ElementGewijzigd()
        AddHandler _vet.IsCheckedChanged, Sub() ElementGewijzigd()
        AddHandler _metTekst.IsCheckedChanged, Sub() ElementGewijzigd()
        AddHandler _uitlijning.SelectionChanged, Sub() ElementGewijzigd()

        ' Without rights all inputs stay visible but disabled. The selector, the search and the
        ' proof button stay usable.
        For Each c As Control In {_naam, _formaat, _printer, _etiketBreedte, _etiketHoogte, _kolommen, _rijen, _margeBoven, _margeLinks, _tussenKolommen,
                                  _tussenRijen, _paginaBreedte, _paginaHoogte, _lettertype, _prijs, _rand, _veld, _tekst, _x, _y, _breedte,
                                  _hoogte, _grootte, _vet, _uitlijning, _metTekst}
            c.IsEnabled = _mag
        Next
        If Not _mag Then
            _melding.Text = "Enkel bekijken: je hebt in TALTENIX geen recht om de documentinstellingen te wijzigen."
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the selector text, shows the design at the given index and resets the unsaved
    ''' state. Designs with Id 0 get a "(nog niet bewaard)" suffix in the selector.
    ''' </summary>
    Private Sub ToonKeuze(index As Integer)
        _vullen = True
        _keuze.ItemsSource = _ontwerpen.Select(Function(o) o.Naam & If(o.Id = 0, "  (nog niet bewaard)", "")).ToList()
        ' Clamps the index into the list: asking for 5 with three designs shows index 2.
        _keuze.SelectedIndex = Math.Max(0, Math.Min(index, _ontwerpen.Count - 1))
        _getoond = _keuze.SelectedIndex
        _vullen = False
        ' The editor works on the result of Kopie rather than on the list entry. With an empty
        ' list it falls back to the first standard design.
        _o = If(_ontwerpen.Count > 0, _ontwerpen(_keuze.SelectedIndex).Kopie(),
                EtiketOntwerp.Standaard()(0))
        _gewijzigd = False
        ' Snapshot that Gewijzigd later compares with, so a freshly shown design counts as saved.
        _bewaard = System.Text.Json.JsonSerializer.Serialize(_o)
        ZetOntwerp()
        _melding.Text = ""
    End Sub

    ''' <summary>
    ''' Fills the general boxes under _vullen, then the paper boxes, selects the first element and
    ''' redraws. A font not in the list shows as the first list entry, and the price index is
    ''' clamped to the four entries.
    ''' </summary>
    Private Sub ZetOntwerp()
        _vullen = True
        _naam.Text = _o.Naam
        _lettertype.SelectedItem = If(CType(_lettertype.ItemsSource, String()).Contains(_o.Lettertype), _o.Lettertype, "Segoe UI")
        _prijs.SelectedIndex = Math.Max(0, Math.Min(3, _o.Prijs))
        _rand.IsChecked = _o.Rand
        _vullen = False
        ZetPapier()
        _gekozen = _o.Elementen.FirstOrDefault()
        ToonElementen()
        ToonEigenschappen()
        Teken()
    End Sub

    Private Sub ZetPapier()
        Dim f As EtiketFormaat = _o.Formaat
        _vullen = True
        ' A format counts as a preset only when its name, label size and printer flag all equal
        ' one. Otherwise the last "Eigen formaat" entry is selected, e.g. index 3 when there are
        ' three presets.
        Dim i As Integer = EtiketFormaat.Voorbeelden.ToList().FindIndex(Function(v) v.Naam = f.Naam AndAlso
            v.Breedte = f.Breedte AndAlso v.Hoogte = f.Hoogte AndAlso v.Printer = f.Printer)
        _formaat.SelectedIndex = If(i < 0, EtiketFormaat.Voorbeelden.Count, i)
        _printer.IsChecked = f.Printer
        _etiketBreedte.Value = New Decimal(f.Breedte)
        _etiketHoogte.Value = New Decimal(f.Hoogte)
        _kolommen.Value = New Decimal(f.Kolommen)
        _rijen.Value = New Decimal(f.Rijen)
        _margeBoven.Value = New Decimal(f.MargeBoven)
        _margeLinks.Value = New Decimal(f.MargeLinks)
        _tussenKolommen.Value = New Decimal(f.TussenKolommen)
        _tussenRijen.Value = New Decimal(f.TussenRijen)
        _paginaBreedte.Value = New Decimal(f.PaginaBreedte)
        _paginaHoogte.Value = New Decimal(f.PaginaHoogte)
        ' The sheet layout boxes are hidden in printer mode, where the page is the label itself.
        _velVak.IsVisible = Not f.Printer
        _vullen = False
        ' The text from Controleer is shown under the boxes; BewaarAsync refuses to save while it
        ' is non-empty.
        _formaatFout.Text = f.Controleer()
    End Sub

    ''' <summary>
    ''' Copies every paper box into the current format, so one changed box rewrites all values. The
    ''' GetValueOrDefault fallbacks apply to an empty box, e.g. 210 × 297 for the sheet.
    ''' </summary>
    Private Sub PapierGewijzigd()
        If _vullen OrElse _o Is Nothing Then Return
        Dim f As EtiketFormaat = _o.Formaat
        f.Printer = _printer.IsChecked.GetValueOrDefault()
        f.Breedte = CDbl(_etiketBreedte.Value.GetValueOrDefault(10))
        f.Hoogte = CDbl(_etiketHoogte.Value.GetValueOrDefault(8))
        f.Kolommen = CInt(_kolommen.Value.GetValueOrDefault(1))
        f.Rijen = CInt(_rijen.Value.GetValueOrDefault(1))
        f.MargeBoven = CDbl(_margeBoven.Value.GetValueOrDefault())
        f.MargeLinks = CDbl(_margeLinks.Value.GetValueOrDefault())
        f.TussenKolommen = CDbl(_tussenKolommen.Value.GetValueOrDefault())
        f.TussenRijen = CDbl(_tussenRijen.Value.GetValueOrDefault())
        f.PaginaBreedte = CDbl(_paginaBreedte.Value.GetValueOrDefault(210))
        f.PaginaHoogte = CDbl(_paginaHoogte.Value.GetValueOrDefault(297))
        ' In printer mode the page is forced to one label: a 62 × 29 label gives a 62 × 29 page
        ' with 1 column and 1 row, whatever the hidden boxes hold.
        If f.Printer Then
            f.PaginaBreedte = f.Breedte
            f.PaginaHoogte = f.Hoogte
            f.Kolommen = 1
            f.Rijen = 1
        End If
        ' If the values no longer match a preset, the format gets a generated name and the
        ' selector shows "Eigen formaat". For example, a printer label of 62 × 29 becomes
        ' "Labelprinter 62 × 29 mm", and a sheet of 3 × 8 labels of 70 × 37 becomes "Eigen vel 3 ×
        ' 8 · 70 × 37 mm".
        If Not EtiketFormaat.Voorbeelden.Any(Function(v) v.Naam = f.Naam AndAlso v.Breedte = f.Breedte AndAlso
            v.Hoogte = f.Hoogte AndAlso v.Kolommen = f.Kolommen AndAlso v.Rijen = f.Rijen AndAlso
            v.MargeBoven = f.MargeBoven AndAlso v.MargeLinks = f.MargeLinks AndAlso v.Printer = f.Printer) Then
            f.Naam = If(f.Printer, $"Labelprinter {f.Breedte:0.#} × {f.Hoogte:0.#} mm",
                        $"Eigen vel {f.Kolommen} × {f.Rijen} · {f.Breedte:0.#} × {f.Hoogte:0.#} mm")
            ' Set under _vullen so the format selector's handler does not run for this
            ' programmatic change.
            _vullen = True
            _formaat.SelectedIndex = EtiketFormaat.Voorbeelden.Count
            _vullen = False
        End If
        _velVak.IsVisible = Not f.Printer
        _formaatFout.Text = f.Controleer()
        Gewijzigd(True)
    End Sub

    ''' <summary>
    ''' Adds an element of the given kind at 2 × 2 mm, with a default size taken from the label,
    ''' then selects it. Gewijzigd(True) redraws, so the new element appears with the handle. On a
    ''' 38 × 21 mm label a barcode gets 34 × 15 mm at Y = 21 − 15 − 2 = 4, and a QR code gets a 17
    ''' mm square at X = 38 − 17 − 2 = 19.
    ''' </summary>
    Private Sub VoegToe(soort As String)
        If _o Is Nothing Then Return
        Dim f = _o.Formaat
        Dim el As New EtiketElement With {.Soort = soort, .X = 2, .Y = 2}
        Select Case soort
            Case "veld"
                el.Veld = "omschrijving"
                ' Field and text elements span the label width minus 2 mm on each side, with a
                ' minimum of 5 mm.
                el.Breedte = Math.Max(5, f.Breedte - 4)
                el.Hoogte = 6
            Case "tekst"
                el.Veld = ""
                el.Tekst = "Tekst"
                el.Breedte = Math.Max(5, f.Breedte - 4)
                el.Hoogte = 5
            Case "streepjescode"
                el.Veld = "ean"
                el.Breedte = Math.Min(f.Breedte - 4, 50)
                el.Hoogte = Math.Min(f.Hoogte - 4, 15)
                el.Y = Math.Max(0, f.Hoogte - el.Hoogte - 2)
            Case "qr"
                el.Veld = "code"
                Dim zijde = Math.Min(f.Hoogte - 4, 20)
                el.Breedte = zijde
                el.Hoogte = zijde
                el.X = Math.Max(0, f.Breedte - zijde - 2)
        End Select
        _o.Elementen.Add(el)
        _gekozen = el
        ToonElementen()
        ToonEigenschappen()
        Gewijzigd(True)
    End Sub

    ''' <summary>
    ''' Removes the chosen element and selects the first remaining one. When none is left, the
    ''' properties panel is hidden.
    ''' </summary>
    Private Sub VerwijderElement()
        If _o Is Nothing OrElse _gekozen Is Nothing Then Return
        _o.Elementen.Remove(_gekozen)
        _gekozen = _o.Elementen.FirstOrDefault()
        ToonElementen()
        ToonEigenschappen()
        Gewijzigd(True)
    End Sub

    ''' <summary>
    ''' Selects an element from the canvas or the list. The properties are filled first, then the
    ''' list selection is set under _vullen so its handler does not call Kies again. A redraw then
    ''' moves the drag handle to the new element.
    ''' </summary>
    Private Sub Kies(el As EtiketElement)
        _gekozen = el
        ToonEigenschappen()
        _vullen = True
        _elementen.SelectedIndex = If(el Is Nothing, -1, _o.Elementen.IndexOf(el))
        _vullen = False
        Teken()
    End Sub

    ''' <summary>
    ''' Rebuilds the parts list from each element's Omschrijving so edits show in the list. The
    ''' selection is restored under _vullen.
    ''' </summary>
    Private Sub ToonElementen()
        _vullen = True
        _elementen.ItemsSource = _o.Elementen.Select(Function(x) x.Omschrijving()).ToList()
        _elementen.SelectedIndex = If(_gekozen Is Nothing, -1, _o.Elementen.IndexOf(_gekozen))
        _vullen = False
    End Sub

    ''' <summary>
    ''' Fills the property boxes from the chosen element under _vullen and shows only the rows that
    ''' apply to its kind. The field row shows for all kinds but fixed text, and the text row for
    ''' fixed text or a QR code with own text. The font rows show for fields and text, and the
    ''' readable-text box only for barcodes.
    ''' </summary>
    Private Sub ToonEigenschappen()
        _eigenschappen.IsVisible = _gekozen IsNot Nothing
        If _gekozen Is Nothing Then Return
        _vullen = True
        _soortTekst.Text = If(_gekozen.Soort = "tekst", "Vaste tekst",
                          If(_gekozen.Soort = "streepjescode", "Streepjescode",
                          If(_gekozen.Soort = "qr", "QR-code", "Veld")))
        ' QR codes get an extra last entry, "Eigen tekst", stored as field "tekst". With N fields
        ' it sits at index N, which ElementGewijzigd maps back. A field not in the list gives
        ' index −1, so nothing is selected.
        Dim velden As New List(Of String)(Etiketvelden.Alle.Select(Function(v) v.Item2))
        If _gekozen.Soort = "qr" Then velden.Add("Eigen tekst")
        _veld.ItemsSource = velden
        Dim index As Integer = Etiketvelden.Alle.ToList().FindIndex(Function(v) v.Item1 = _gekozen.Veld)
        _veld.SelectedIndex = If(_gekozen.Soort = "qr" AndAlso _gekozen.Veld = "tekst", velden.Count - 1, index)
        _veldRij.IsVisible = _gekozen.Soort <> "tekst"
        _tekstRij.IsVisible = _gekozen.Soort = "tekst" OrElse
            (_gekozen.Soort = "qr" AndAlso _gekozen.Veld = "tekst")
        _tekst.Text = _gekozen.Tekst
        _x.Value = New Decimal(_gekozen.X)
        _y.Value = New Decimal(_gekozen.Y)
        _breedte.Value = New Decimal(_gekozen.Breedte)
        _hoogte.Value = New Decimal(_gekozen.Hoogte)
        _grootte.Value = New Decimal(_gekozen.Grootte)
        _vet.IsChecked = _gekozen.Vet
        ' "midden" maps to 1, "rechts" to 2 and anything else to 0 (Links); ElementGewijzigd maps
        ' back the same way.
        _uitlijning.SelectedIndex = If(_gekozen.Uitlijning = "midden", 1, If(_gekozen.Uitlijning = "rechts", 2, 0))
        _metTekst.IsChecked = _gekozen.MetTekst
        _letterRij.IsVisible = _gekozen.Soort = "veld" OrElse _gekozen.Soort = "tekst"
        _metTekst.IsVisible = _gekozen.Soort = "streepjescode"
        _vullen = False
    End Sub

    ''' <summary>
    ''' Writes every property box back into the chosen element, including boxes hidden for its kind,
    ''' which still hold the values ToonEigenschappen put there. With no selection in the field box,
    ''' the element keeps its field.
    ''' </summary>
    Private Sub ElementGewijzigd()
        If _vullen OrElse _gekozen Is Nothing Then Return
        Dim el = _gekozen
        Dim i = _veld.SelectedIndex
        If i >= 0 AndAlso i < Etiketvelden.Alle.Count Then
            el.Veld = Etiketvelden.Alle(i).Item1
        ElseIf el.Soort = "qr" AndAlso i = Etiketvelden.Alle.Count Then
            el.Veld = "tekst"
        End If
        el.Tekst = If(_tekst.Text, "")
        el.X = CDbl(_x.Value.GetValueOrDefault())
        el.Y = CDbl(_y.Value.GetValueOrDefault())
        el.Breedte = CDbl(_breedte.Value.GetValueOrDefault(1))
        el.Hoogte = CDbl(_hoogte.Value.GetValueOrDefault(1))
        el.Grootte = CDbl(_grootte.Value.GetValueOrDefault(9))
        el.Vet = _vet.IsChecked.GetValueOrDefault()
        el.Uitlijning = If(_uitlijning.SelectedIndex = 1, "midden", If(_uitlijning.SelectedIndex = 2, "rechts", "links"))
        el.MetTekst = _metTekst.IsChecked.GetValueOrDefault()
        ' Switching a QR code between a field and "Eigen tekst" shows or hides the text row at
        ' once, without refilling the other boxes.
        _tekstRij.IsVisible = el.Soort = "tekst" OrElse (el.Soort = "qr" AndAlso el.Veld = "tekst")
        ' Refreshes the parts list so its text follows the edit.
        ToonElementen()
        Gewijzigd(True)
    End Sub

    ''' <summary>
    ''' Serializes the whole design and compares it with _bewaard, shows or clears the unsaved
    ''' message, and redraws when asked. It does nothing while filling or without a design.
    ''' </summary>
    Private Sub Gewijzigd(tekenen As Boolean)
        If _vullen OrElse _o Is Nothing Then Return
        _gewijzigd = System.Text.Json.JsonSerializer.Serialize(_o) <> _bewaard
        _melding.Text = If(_gewijzigd, "Nog niet bewaard.", "")
        If tekenen Then Teken()
    End Sub

    ''' <summary>
    ''' Rounds millimetres to the 0.5 mm grid: 3.3 → 6.6 → 7 → 3.5. Math.Round rounds halves to
    ''' even, so 3.25 gives 6.5 → 6 → 3.0.
    ''' </summary>
    Private Shared Function Snap(mm As Double) As Double
        Return Math.Round(mm / Rooster) * Rooster
    End Function

    ''' <summary>
    ''' Clears and rebuilds the whole canvas: faint lines every 5 mm, then one control per element
    ''' in list order, so later elements draw on top.
    ''' </summary>
    Private Sub Teken()
        If _o Is Nothing Then Return
        Dim f = _o.Formaat
        ' Zoom is the smaller of 560 px over the width and 320 px over the height, clamped to
        ' 2–12. A 100 × 50 label gives min(5.6, 6.4) = 5.6 and a 560 × 280 px canvas; a 38 × 21
        ' label gives 14.7, capped at 12.
        _zoom = Math.Max(2, Math.Min(12, Math.Min(560 / Math.Max(10, f.Breedte), 320 / Math.Max(8, f.Hoogte))))
        _doek.Width = f.Breedte * _zoom
        _doek.Height = f.Hoogte * _zoom
        _doek.Children.Clear()
        Dim li = Thema.Borstel("#EEF1F5")
        ' The −0.01 keeps a line off the far edge: a 40 mm wide label gets lines at 5 to 35 mm.
        For mm As Double = 5 To f.Breedte - 0.01 Step 5
            Dim l As New Avalonia.Controls.Shapes.Rectangle With {.Width = 1, .Height = _doek.Height, .Fill = li}
            Canvas.SetLeft(l, mm * _zoom)
            _doek.Children.Add(l)
        Next
        For mm As Double = 5 To f.Hoogte - 0.01 Step 5
            Dim l As New Avalonia.Controls.Shapes.Rectangle With {.Width = _doek.Width, .Height = 1, .Fill = li}
            Canvas.SetTop(l, mm * _zoom)
            _doek.Children.Add(l)
        Next
        For Each el In _o.Elementen
            _doek.Children.Add(MaakVak(el))
        Next
    End Sub

    ''' <summary>
    ''' Builds the canvas control for one element: a bordered box holding barcode bars, a QR image
    ''' or text, with values taken from the sample article. An element that is not chosen, or any
    ''' element without edit rights, gets the plain box, which only selects on click. The chosen
    ''' element in edit mode is wrapped in a canvas with a resize handle.
    ''' </summary>
    Private Function MaakVak(el As EtiketElement) As Control
        Dim gekozen = el Is _gekozen
        Dim inhoud As Control
        Select Case el.Soort
            Case "streepjescode"
                Dim code = EtiketAfdrukken.CodeInhoud(el, _voorbeeld)
                inhoud = Strepen(code, el)
            Case "qr"
                inhoud = QrBeeld(EtiketAfdrukken.CodeInhoud(el, _voorbeeld), Math.Min(el.Breedte, el.Hoogte) * _zoom)
            Case Else
                Dim tekst = EtiketAfdrukken.TekstInhoud(el, _voorbeeld)
                ' An empty result shows the field's name in grey brackets as a placeholder.
                inhoud = New TextBlock With {.Text = If(tekst = "", "(" & Etiketvelden.Naam(el.Veld) & ")", tekst),
                                             .Foreground = If(tekst = "", Brushes.Gray, Brushes.Black),
                                         .FontSize = Math.Max(4, el.Grootte * 25.4 / 72 * _zoom),
                                         .FontWeight = If(el.Vet, FontWeight.Bold, FontWeight.Normal),
                                         .TextWrapping = TextWrapping.Wrap,
                                         .LineHeight = Math.Max(4, el.Grootte * 25.4 / 72 * _zoom) * 1.15,
                                             .TextAlignment = If(el.Uitlijning = "rechts", TextAlignment.Right,
                                             If(el.Uitlijning = "midden", TextAlignment.Center, TextAlignment.Left)),
                                         .FontFamily = New FontFamily(If(_o.Lettertype, "Segoe UI"))}
        End Select
        ' At least 4 px each way so tiny elements stay clickable. The transparent background makes
        ' the whole box respond to the pointer, not just its text or bars.
        Dim vak As New Border With {.Width = Math.Max(4, el.Breedte * _zoom), .Height = Math.Max(4, el.Hoogte * _zoom),
                                    .Child = inhoud, .ClipToBounds = True, .BorderThickness = New Thickness(If(gekozen, 1.5, 0.75)),
                                    .Background = Brushes.Transparent,
                                    .BorderBrush = If(gekozen, Thema.Borstel("#0A72C2"), Thema.Borstel("#B8C0CC")),
                                    .Cursor = New Cursor(StandardCursorType.SizeAll)}
        Canvas.SetLeft(vak, el.X * _zoom)
        Canvas.SetTop(vak, el.Y * _zoom)
        Dim slepen As Point, sx As Double = 0, sy As Double = 0, slepend As Boolean = False
        AddHandler vak.PointerPressed, Sub(s, e)
                                           ' Returns once the box has been wrapped with a handle
                                           ' (see MarkeerGegroepeerd). The handler stays
                                           ' attached, so it has to stand down by itself.
                                           If TypeOf vak.Tag Is String AndAlso CStr(vak.Tag) = "groep" Then Return
                                           If Not e.GetCurrentPoint(vak).Properties.IsLeftButtonPressed Then Return
                                           ' The first click on an element that is not chosen only
                                           ' selects it. Kies redraws the canvas, which replaces
                                           ' this box.
                                           If _gekozen IsNot el Then
                                               Kies(el)
                                               Return
                                           End If
                                           If Not _mag Then Return
                                           slepen = e.GetPosition(_doek)
                                           sx = el.X
                                           sy = el.Y
                                           slepend = True
                                           e.Pointer.Capture(vak)
                                           e.Handled = True
                                       End Sub
        AddHandler vak.PointerMoved, Sub(s, e)
                                         If Not slepend Then Return
                                         Dim p = e.GetPosition(_doek)
                                         el.X = Math.Max(0, Math.Min(_o.Formaat.Breedte - 1, Snap(sx + (p.X - slepen.X) / _zoom)))
                                         el.Y = Math.Max(0, Math.Min(_o.Formaat.Hoogte - 1, Snap(sy + (p.Y - slepen.Y) / _zoom)))
                                         Canvas.SetLeft(vak, el.X * _zoom)
                                         Canvas.SetTop(vak, el.Y * _zoom)
                                     End Sub
        AddHandler vak.PointerReleased, Sub(s, e)
                                            If Not slepend Then Return
                                            slepend = False
                                            e.Pointer.Capture(Nothing)
                                            ToonEigenschappen()
                                            Gewijzigd(True)
                                        End Sub
        ' Only the chosen element in edit mode goes on to the handle code.
        If Not gekozen OrElse Not _mag Then Return vak

        'Het gekozen item kan verplaatst en in het grootste deel van wat het inneemt ook van grootte
        'worden gewijzigd: slepen verplaatst het geheel, het blauwe hoekje vergroot of verkleint.
        Dim handvat As New Border With {.Width = 9, .Height = 9, .Background = Thema.Borstel("#0A72C2"),
                                        .Cursor = New Cursor(StandardCursorType.BottomRightCorner)}
        ' doos takes over the element's canvas position and holds the box at 0,0 together with the
        ' handle, so moving doos moves both.
        Dim doos As New Canvas With {.Width = vak.Width, .Height = vak.Height}
        Canvas.SetLeft(doos, el.X * _zoom)
        Canvas.SetTop(doos, el.Y * _zoom)
        Canvas.SetLeft(vak, 0)
        Canvas.SetTop(vak, 0)
        doos.Children.Add(vak)
        ' The 9 px handle starts 6 px in from the box's bottom-right corner, so it sticks out 3
        ' px.
        Canvas.SetLeft(handvat, vak.Width - 6)
        Canvas.SetTop(handvat, vak.Height - 6)
        doos.Children.Add(handvat)
        MarkeerGegroepeerd(vak)
        ' Shared by the box and the handle: modus is "verplaats" while moving, "grootte" while
        ' resizing and empty when idle.
        Dim startPunt As Point, startX As Double, startY As Double, modus As String = ""
        Dim beginBreedte As Double, beginHoogte As Double
        AddHandler vak.PointerPressed, Sub(s, e)
                                           If Not e.GetCurrentPoint(vak).Properties.IsLeftButtonPressed Then Return
                                           startPunt = e.GetPosition(_doek)
                                           startX = el.X
                                           startY = el.Y
                                           modus = "verplaats"
                                           ' Capturing the pointer keeps the moves and the release
                                           ' coming to this box even when the pointer leaves it.
                                           e.Pointer.Capture(vak)
                                           e.Handled = True
                                       End Sub
        AddHandler handvat.PointerPressed, Sub(s, e)
                                               If Not e.GetCurrentPoint(handvat).Properties.IsLeftButtonPressed Then Return
                                               startPunt = e.GetPosition(_doek)
                                               beginBreedte = el.Breedte
                                               beginHoogte = el.Hoogte
                                               modus = "grootte"
                                               e.Pointer.Capture(handvat)
                                               e.Handled = True
                                           End Sub
        ' Converts the pointer's offset from the press point into millimetres, adds it to the
        ' start value and snaps the result. Moving keeps X within 0 to width − 1, so at least 1 mm
        ' stays on the label. At zoom 6, a start X of 2 and a 20 px drag give 2 + 3.33 = 5.33,
        ' which snaps to 5.5. Only doos moves during the drag.
        Dim verplaats = Sub(e As PointerEventArgs)
                            If modus = "" Then Return
                            Dim p = e.GetPosition(_doek)
                            If modus = "verplaats" Then
                                el.X = Math.Max(0, Math.Min(_o.Formaat.Breedte - 1, Snap(startX + (p.X - startPunt.X) / _zoom)))
                                el.Y = Math.Max(0, Math.Min(_o.Formaat.Hoogte - 1, Snap(startY + (p.Y - startPunt.Y) / _zoom)))
                                Canvas.SetLeft(doos, el.X * _zoom)
                                Canvas.SetTop(doos, el.Y * _zoom)
                                Return
                            End If
                            ' Resizing keeps at least 2 mm and stops at the label's right and
                            ' bottom edges: with X = 30 on a 38 mm label, the width cannot exceed
                            ' 8 mm.
                            el.Breedte = Math.Max(2, Math.Min(_o.Formaat.Breedte - el.X, Snap(beginBreedte + (p.X - startPunt.X) / _zoom)))
                            el.Hoogte = Math.Max(2, Math.Min(_o.Formaat.Hoogte - el.Y, Snap(beginHoogte + (p.Y - startPunt.Y) / _zoom)))
                            vak.Width = el.Breedte * _zoom
                            vak.Height = el.Hoogte * _zoom
                            Canvas.SetLeft(handvat, vak.Width - 6)
                            Canvas.SetTop(handvat, vak.Height - 6)
                        End Sub
        ' On release the property boxes are refilled from the element, and Gewijzigd redraws the
        ' whole canvas, which rebuilds this control.
        Dim eindig = Sub(e As PointerReleasedEventArgs)
                         If modus = "" Then Return
                         modus = ""
                         e.Pointer.Capture(Nothing)
                         ToonEigenschappen()
                         Gewijzigd(True)
                     End Sub
        AddHandler vak.PointerMoved, Sub(s, e) verplaats(e)
        AddHandler handvat.PointerMoved, Sub(s, e) verplaats(e)
        AddHandler vak.PointerReleased, Sub(s, e) eindig(e)
        AddHandler handvat.PointerReleased, Sub(s, e) eindig(e)
        Return doos
    End Function

    ''' <summary>
    ''' Marks a box that MaakVak has wrapped with a handle, so the press handler attached first
    ''' leaves it to the later handlers.
    ''' </summary>
    Private Shared Sub MarkeerGegroepeerd(vak As Border)
        vak.Tag = "groep"
    End Sub

    ''' <summary>
    ''' Draws a barcode for the given content as one Path. The tuple from Streepjescode.Kies is used
    ''' as type name, readable text and a pattern of "1" and "0" modules; an empty pattern shows
    ''' "(geen code)".
    ''' </summary>
    Private Function Strepen(code As String, el As EtiketElement) As Control
        Dim streepjes = Streepjescode.Kies(code)
        If streepjes.Item3 = "" Then Return New TextBlock With {.Text = "(geen code)", .Foreground = Brushes.Gray, .FontSize = 10}
        ' begin and staart are empty modules before and after the pattern, and totaal is the
        ' total width in modules. Example: a 95-module pattern shown as EAN-13 gives 95 + 11 + 7 =
        ' 113.
        Dim begin As Integer = If(streepjes.Item1 = "EAN-13", 11, 10), staart As Integer = If(streepjes.Item1 = "EAN-13", 7, 10),
            totaal As Integer = streepjes.Item3.Length + begin + staart
        ' With readable text, the bottom 22% of the box is kept for the digits.
        Dim voet As Double = If(el.MetTekst, 0.22, 0)
        Dim striemen As New System.Text.StringBuilder
        Dim k = 0
        ' Each run of consecutive "1" modules becomes one rectangle from y 0 to 1, shifted right
        ' by the leading empty modules. With begin 10, the pattern 0111001 gives rectangles at x
        ' 11 width 3 and at x 16 width 1. Invariant culture keeps the path text independent of the
        ' user's settings.
        While k < streepjes.Item3.Length
            If streepjes.Item3(k) = "1"c Then
                Dim m = k
                While m < streepjes.Item3.Length AndAlso streepjes.Item3(m) = "1"c
                    m += 1
                End While
                striemen.Append(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                              "M{0},0 h{1} v1 h-{1} z ", begin + k, m - k))
                k = m
            Else
                k += 1
            End If
        End While
        ' The leading "M0,0 M{totaal},1" moves without drawing and fixes the geometry bounds at
        ' 0..totaal by 0..1. Stretch.Fill then scales the full module width, empty margin modules
        ' included, to the box. Without it only the span of the outer bars would be stretched.
        Dim balken As New Avalonia.Controls.Shapes.Path With {
            .Data = Geometry.Parse($"M0,0 M{totaal},1 " & striemen.ToString()),
            .Fill = Brushes.Black, .Stretch = Stretch.Fill}
        ' Uses one star row for the bars, or rows of 0.78* and 0.22* when text is shown. Invariant
        ' culture keeps a dot as the decimal sign in the row string.
        Dim raaster As New Grid With {
            .RowDefinitions = New RowDefinitions(If(el.MetTekst,
                String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:0.##}*,{1:0.##}*", 1 - voet, voet), "*"))}
        raaster.Children.Add(balken)
        If el.MetTekst Then
            Dim tekst As New TextBlock With {.Text = streepjes.Item2, .Foreground = Brushes.Black,
                .HorizontalAlignment = HorizontalAlignment.Center,
                .FontFamily = New FontFamily("Consolas, Courier New, monospace"),
                .FontSize = Math.Max(5, el.Hoogte * voet * _zoom * 0.8)}
            Grid.SetRow(tekst, 1)
            raaster.Children.Add(tekst)
        End If
        Return raaster
    End Function

    ''' <summary>
    ''' Draws the QR module matrix as one Path, with a 1 × 1 square per dark module in module units.
    ''' The leading moves fix the bounds at 0 to n on both axes, so Stretch.Uniform scales the full
    ''' matrix into a square of the given side in pixels. A Nothing matrix shows "(leeg)".
    ''' </summary>
    Private Shared Function QrBeeld(tekst As String, zijde As Double) As Control
        Dim modules = EtiketAfdrukken.QrModules(tekst)
        If modules Is Nothing Then Return New TextBlock With {.Text = "(leeg)", .Foreground = Brushes.Gray, .FontSize = 10}
        ' The matrix is read as n × n from its first dimension, and modules(x, y) takes the column
        ' first.
        Dim n = modules.GetLength(0)
        Dim p As New System.Text.StringBuilder
        For y = 0 To n - 1
            For x = 0 To n - 1
                If modules(x, y) Then p.Append(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                                             "M{0},{1} h1 v1 h-1 z ", x, y))
            Next
        Next
        Return New Avalonia.Controls.Shapes.Path With {
            .Data = Geometry.Parse($"M0,0 M{n},{n} " & p.ToString()),
            .Fill = Brushes.Black, .Stretch = Stretch.Uniform, .Width = zijde, .Height = zijde,
            .HorizontalAlignment = HorizontalAlignment.Left, .VerticalAlignment = VerticalAlignment.Top}
    End Function

    ''' <summary>
    ''' Handles a user choice in the selector. With unsaved changes it asks first, and any answer
    ''' other than 1 puts the selector back on _getoond under _vullen, so this handler does not run
    ''' again, and the edits stay. Otherwise ToonKeuze shows the chosen design, dropping the working
    ''' copy and its edits.
    ''' </summary>
    Private Async Function WisselAsync() As Task
        If _gewijzigd AndAlso Await Dialoog.VraagAsync(Me, "Niet bewaard",
            "Je wijzigingen aan dit ontwerp zijn nog niet bewaard. Toch een ander ontwerp tonen?",
            "Terug", "Niet bewaren") <> 1 Then
            _vullen = True
            _keuze.SelectedIndex = _getoond
            _vullen = False
            Return
        End If
        ToonKeuze(_keuze.SelectedIndex)
    End Function

    ''' <summary>
    ''' Adds a new design with Id 0 to the in-memory list and shows it. The design is a copy of the
    ''' working copy or the first standard design. _bewaard is emptied so Gewijzigd keeps reporting
    ''' changes until BewaarAsync stores it. A later reload of the list from the service drops it if
    ''' it was never saved.
    ''' </summary>
    Private Async Function NieuwAsync(kopie As Boolean) As Task
        If _gewijzigd AndAlso Await Dialoog.VraagAsync(Me, "Niet bewaard",
            "Je wijzigingen aan dit ontwerp zijn nog niet bewaard. Toch verder?",
            "Terug", "Niet bewaren") <> 1 Then Return
        Dim o As EtiketOntwerp = If(kopie AndAlso _o IsNot Nothing, _o.Kopie(), EtiketOntwerp.Standaard()(0))
        o.Id = 0
        ' A copy keeps its source's name plus " (kopie)"; a fresh design gets the default name.
        o.Naam = If(kopie, o.Naam & VertaalFuncties.Vt(" (kopie)"), VertaalFuncties.Vt("Nieuw etiket"))
        _ontwerpen.Add(o)
        ToonKeuze(_ontwerpen.Count - 1)
        _gewijzigd = True
        _bewaard = ""
        _melding.Text = "Nieuw ontwerp: pas het aan en druk op Bewaren."
    End Function

    ''' <summary>
    ''' Refuses to save when Controleer reports a problem or the name is blank. Otherwise it saves,
    ''' stores the returned id on the working copy, reloads the list and shows the saved design by
    ''' that id, or the first design if the id is not found. On an exception only the message
    ''' changes, and the unsaved working copy stays in the editor.
    ''' </summary>
    Private Async Function BewaarAsync() As Task
        If _o Is Nothing Then Return
        Dim fout = _o.Formaat.Controleer()
        If fout <> "" Then
            _melding.Text = VertaalFuncties.Vt("Niet bewaard: ") & fout
            Return
        End If
        If _o.Naam.Trim() = "" Then
            _melding.Text = "Niet bewaard: geef het ontwerp een naam."
            Return
        End If
        Dim index As Integer = _keuze.SelectedIndex
        Try
            Dim nieuw As Integer = Await _diensten.Etiketten.BewaarAsync(_o)
            _o.Id = nieuw
            _ontwerpen = Await _diensten.Etiketten.OntwerpenAsync()
            index = Math.Max(0, _ontwerpen.FindIndex(Function(x) x.Id = nieuw))
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Niet bewaard: ") & ex.Message
            Return
        End Try
        ' ToonKeuze takes a new snapshot, so the design now counts as saved.
        ToonKeuze(index)
        _melding.Text = "Bewaard. Het ontwerp is nu te kiezen bij Etiketten afdrukken " &
                        "(Voorraad, Beheer › Artikels, Bestelbonnen)."
    End Function

    ''' <summary>
    ''' Deletes after confirmation (a result of 1). A design with Id 0 was never stored, so only the
    ''' list is reloaded, which drops it. Afterwards the first design is shown.
    ''' </summary>
    Private Async Function VerwijderAsync() As Task
        If _o Is Nothing Then Return
        If Await Dialoog.VraagAsync(Me, "Ontwerp verwijderen", VertaalFuncties.VtF($"'{_o.Naam}' verwijderen?"),
                                    "Annuleren", "Verwijderen") <> 1 Then Return
        Try
            If _o.Id > 0 Then Await _diensten.Etiketten.VerwijderAsync(_o.Id)
            _ontwerpen = Await _diensten.Etiketten.OntwerpenAsync()
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Niet verwijderd: ") & ex.Message
            Return
        End Try
        ToonKeuze(0)
        _melding.Text = "Verwijderd."
    End Function

    ''' <summary>
    ''' Makes a proof PDF from the working copy, saved or not, and the sample article. Setting
    ''' Aantal to PerVel asks for as many copies as fit on one sheet. A non-empty Fout is shown as
    ''' the message; otherwise the PDF is opened.
    ''' </summary>
    Private Async Function ProefAsync() As Task
        If _o Is Nothing Then Return
        _melding.Text = "PDF maken…"
        Dim a As EtiketArtikel = _voorbeeld
        a.Aantal = _o.Formaat.PerVel
        Dim pdf As LayoutVoorbeeld =
            Await _diensten.Etiketten.PdfAsync(_o, New List(Of EtiketArtikel) From {a}, 1, "")
        If pdf.Fout <> "" Then
            _melding.Text = pdf.Fout
        Else
            _melding.Text = ""
            ContactLinks.Open(pdf.Pdf)
        End If
    End Function

    ''' <summary>
    ''' Replaces the preview article with the first search hit for the typed text, passing the
    ''' design's Prijs index, or 1 when there is no design. An empty box restores the built-in
    ''' sample. No hit or an error leaves the previous sample and the canvas unchanged.
    ''' </summary>
    Private Async Function ZoekVoorbeeldAsync() As Task
        Dim zoek = If(_artikelZoek.Text, "").Trim()
        If zoek = "" Then
            _voorbeeld = VoorbeeldArtikel()
            Teken()
            Return
        End If
        Try
            Dim vondsten = Await _diensten.Etiketten.ZoekAsync(zoek, If(_o?.Prijs, 1), 1)
            If vondsten.Count = 0 Then
                _melding.Text = VertaalFuncties.VtF($"Geen artikel gevonden met '{zoek}'.")
                Return
            End If
            _voorbeeld = vondsten(0)
            _melding.Text = VertaalFuncties.VtF($"Voorbeeld: {_voorbeeld.Code} {_voorbeeld.Omschrijving}")
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Zoeken lukte niet: ") & ex.Message
            Return
        End Try
        Teken()
    End Function
End Class
