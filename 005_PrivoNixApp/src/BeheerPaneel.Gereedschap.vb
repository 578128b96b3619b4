' Builds the composition part of an element's detail panel and handles field edits and change
' tracking for the open record. SamenstellingInhoud returns a panel with a search box for adding
' lines, a grid of rows whose edits are saved at once through SamenstellingWijzigAsync, a total
' line held in the shared _samenTotaal field, and buttons that call the service wrappers at the
' end of the class. Field edits pass through Gewijzigd, which stores the value in _fiche.Waarden,
' applies follow-up rules to other text boxes while _vullen is set, and refreshes the save button.
' Change detection compares a key-sorted snapshot of the record's values, normalised by
' Vergelijkbaar, with the snapshot in _bewaard.
Imports System.Globalization
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Templates
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.App.VertaalFuncties
Imports PrivoNix.Beheer
Imports PrivoNix.Relaties

Partial Public Class BeheerPaneel
    Inherits UserControl

#Region "Samenstelling"

    ' De samenstelling (de lijnen): een zoekveld om artikels toe te voegen en een DataGrid
    ' met aantal, norm, loon en TP, plus het totaal van de kostprijs.
    Private Function SamenstellingInhoud(f As BeheerFiche, lijnen As List(Of ElementLijn)) As Control
        Dim paneel As New StackPanel With {.Spacing = 10}
        paneel.Children.Add(Kaart.CreateTextBlock(VtF($"Samenstelling ({If(lijnen?.Count, 0)} lijnen)"), {"SectionTitle"}))
        ' Id 0 means the element has not been saved yet, so lines have no element to belong to and
        ' the panel stops after the title.
        If f.Id = 0 Then
            paneel.Children.Add(Kaart.CreateTextBlock("Bewaar het element eerst; daarna bouw je hier de samenstelling op.", {"Muted"}))
            Return paneel
        End If

        ' Toevoegen: zoek op code of omschrijving en kies een artikel.
        Dim magBewerken = MagSamenstelling()
        ' Without composition rights there is no search box, the grid and TP column are read-only,
        ' and no buttons or Delete handler are added.
        If magBewerken Then
            Dim zoeken As New ZoekVak With {.Watermark = "Toevoegen: zoek materiaal, arbeid, materieel, onderaanneming of een element (code of omschrijving)…"}
            ' Snel receives the typed text and a cancellation token and forwards both unchanged to
            ' the candidate search of the service.
            zoeken.Snel = Async Function(t, annuleer)
                              Return Await _diensten.Beheer.ElementKandidatenAsync(t, annuleer)
                          End Function
            ' Each search result is drawn as a three-column row: type name in a fixed 110-wide
            ' column, description and code in the middle, and the cost price on the right, left
            ' blank when cost prices are hidden.
            zoeken.Weergave = Function(o As Object)
                                  Dim k = CType(o, ElementKandidaat)
                                  Dim raster As New Grid With {.ColumnDefinitions = New ColumnDefinitions("110,*,Auto"), .Margin = New Thickness(4, 2), .MinWidth = 560}
                                  raster.Children.Add(New TextBlock With {.Text = k.TypeNaam, .Foreground = Thema.Borstel("#5F6773"), .VerticalAlignment = VerticalAlignment.Center})
                                  Dim midden As New StackPanel()
                                  midden.Children.Add(New TextBlock With {.Text = k.Omschrijving, .FontWeight = FontWeight.SemiBold, .TextTrimming = TextTrimming.CharacterEllipsis, .MaxWidth = 380})
                                  ' The unit is appended after a separator only when it is not
                                  ' empty, so a candidate without a unit shows just its code.
                                  midden.Children.Add(New TextBlock With {.Text = k.Code & If(k.Eenheid = "", "", "  ·  " & k.Eenheid), .FontSize = 11, .Foreground = Thema.Borstel("#5F6773")})
                                  Grid.SetColumn(midden, 1)
                                  raster.Children.Add(midden)
                                  Dim kost As New TextBlock With {.Text = If(_diensten.KostprijzenVerborgen, "", k.Kostprijs.ToString("€ #,##0.00", NL)), .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(12, 0, 0, 0)}
                                  Grid.SetColumn(kost, 2)
                                  raster.Children.Add(kost)
                                  Return raster
                              End Function
            AddHandler zoeken.Gekozen, Async Sub(kandidaat As Object)
                                           Dim k = CType(kandidaat, ElementKandidaat)
                                           ' The line starts with quantity 1. An article that is
                                           ' already in the list comes back as the service's message.
                                           Await SamenstellingWijzigAsync(Function() _diensten.Beheer.LijnToevoegenAsync(_fiche.Id, k.Type, k.Id, 1))
                                       End Sub
            paneel.Children.Add(zoeken)
        End If

        If lijnen IsNot Nothing AndAlso lijnen.Count > 0 Then
            ' ToList fixes the row objects once; the grid, the Gewijzigd handlers and
            ' ToonSamenTotaal all share these same instances, whereas a lazy Select would build
            ' new rows on each enumeration.
            Dim rijen = lijnen.Select(Function(l)
                                          Dim rij = New ElementLijnRij(l)
                                          ' aantal, norm of TP gewijzigd: kostprijs herrekenen (opgeslagen) en de grid verversen
                                          AddHandler rij.Gewijzigd, Async Sub(x)
                                                                        ' Every cell edit is written at once with all
                                                                        ' editable values of the row; the cost fields
                                                                        ' follow without rebuilding the grid.
                                                                        Await SamenstellingWijzigAsync(Function() _diensten.Beheer.LijnWijzigenAsync(_fiche.Id, x.Lijn), False)
                                                                    End Sub
                                          Return rij
                                      End Function).ToList()
            Dim tabel As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = Not magBewerken, .ItemsSource = rijen, .MaxHeight = 460}
            ' Read once per build: when hidden, the wage and total columns are never added, so the
            ' grid only changes if the panel is built again.
            Dim verbergKostprijs = _diensten.KostprijzenVerborgen
            tabel.Columns.Add(ArtikelKolom(verbergKostprijs))
            tabel.Columns.Add(Kolom.Bewerkbaar("Aantal", "Aantal", 64, True, 0))
            tabel.Columns.Add(Kolom.Bewerkbaar("Norm", "Norm", 60, True, 0))
            If Not verbergKostprijs Then tabel.Columns.Add(Kolom.Bewerkbaar("Loon/u", "Loonkost", 70, True, 0))
            ' TP: de lijn telt één keer mee, hoe vaak het element ook gebruikt wordt
            Dim tp = Kolom.Vink("TP", "Tp", Nothing, 44)
            tp.IsReadOnly = Not magBewerken
            tabel.Columns.Add(tp)
            ' Three format sections: positive values with grouping and two decimals, negative
            ' values with an explicit minus sign before the euro sign (−12.5 shows as "−€ 12.50"),
            ' and zero as "€ 0".
            If Not verbergKostprijs Then tabel.Columns.Add(Kolom.Rechts("Totaal", "Totaal", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 94, False))
            ' Delete verwijdert de gekozen lijn
            If magBewerken Then
                ' The row comes from the current selection; with nothing selected TryCast passes
                ' Nothing to VerwijderLijnAsync.
                AddHandler tabel.KeyDown, Async Sub(s, e)
                                              If e.Key = Key.Delete Then
                                                  Await VerwijderLijnAsync(TryCast(tabel.SelectedItem, ElementLijnRij))
                                              End If
                                          End Sub
            End If
            ToolTip.SetTip(tabel, "TP (totaalprijs post): de lijn telt maar één keer mee, hoe vaak het element ook gebruikt wordt. Bv. 3 m kabel: in een offertelijn met aantal 2 blijft het 3 m, niet 2 × 3 m.")
            paneel.Children.Add(tabel)
            ' The field is assigned only on this path, so ToonSamenTotaal does nothing while no
            ' grid with lines has been built.
            _samenTotaal = Kaart.CreateTextBlock("", {"Muted"})
            _samenTotaal.TextWrapping = TextWrapping.Wrap
            ToonSamenTotaal(rijen)
            ' After each cell edit the total is recomputed locally from the same row objects,
            ' ahead of the service round trip started by the row's Gewijzigd event.
            AddHandler tabel.CellEditEnded, Sub(s, e) ToonSamenTotaal(rijen)
            paneel.Children.Add(_samenTotaal)

            ' Kostprijzen herberekenen: haalt de actuele kostprijzen van de artikels op en rekent
            ' het element opnieuw uit.
            If magBewerken Then
                Dim knoppen As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
                Dim herbereken As New Button With {.Content = "Kostprijs herberekenen"}
                herbereken.Classes.Add("Secondary")
                ToolTip.SetTip(herbereken, "Haalt de actuele kostprijzen van de artikels op en rekent het element opnieuw uit (zoals ‘prijzen berekenen’ in TALTENIX).")
                AddHandler herbereken.Click, Async Sub(s, e)
                                                 ' The grid and the cost fields show the recalculated
                                                 ' values afterwards.
                                                 Await SamenstellingWijzigAsync(AddressOf RecalculateCostPriceAsync)
                                             End Sub
                ' Verkoopprijzen uit de lijnen: verkoopprijs 1, 2 en 3 van het element = de som van
                ' aantal × artikelverkoopprijs. Het overschrijft de huidige verkoopprijzen, dus met bevestiging.
                Dim verkoopprijzen As New Button With {.Content = "Verkoopprijzen uit de lijnen"}
                verkoopprijzen.Classes.Add("Secondary")
                ToolTip.SetTip(verkoopprijzen, "Verkoopprijs 1, 2 en 3 van het element = som van aantal × verkoopprijs van de artikels (zoals in TALTENIX). Overschrijft de huidige verkoopprijzen.")
                AddHandler verkoopprijzen.Click, Async Sub(s, e)
                                                     ' Any dialog result other than 1 returns without
                                                     ' calling the service, so the current sales prices
                                                     ' stay as they are.
                                                     If Await Dialoog.VraagAsync(Me, "Verkoopprijzen bijwerken", "Overschrijft de huidige verkoopprijzen met de som van aantal en artikelverkoopprijs uit de lijnen. Bewaar daarna nog om het element op te slaan.", "Annuleren", "Bijwerken") <> 1 Then Return
                                                     Await SamenstellingWijzigAsync(AddressOf ApplySalesPricesFromLinesAsync, True, True)
                                                 End Sub
                knoppen.Children.Add(herbereken)
                knoppen.Children.Add(verkoopprijzen)
                Dim lijnWis As New Button() With {.Content = "Lijn verwijderen"}
                lijnWis.Classes.Add("Ghost")
                ToolTip.SetTip(lijnWis, "Verwijdert de gekozen lijn (of druk Delete in de tabel).")
                ' The button and the Delete key share the same removal path and both act on the
                ' selected row.
                AddHandler lijnWis.Click, Async Sub(s, e) Await VerwijderLijnAsync(TryCast(tabel.SelectedItem, ElementLijnRij))
                knoppen.Children.Add(lijnWis)
                paneel.Children.Add(knoppen)
            End If
        Else
            ' Nog geen lijnen: de kostprijzen vul je zelf in.
            paneel.Children.Add(Kaart.CreateTextBlock("Nog geen lijnen: de kostprijzen hierboven vul je dan zelf in. Voeg je lijnen toe, dan rekent de app ze uit.", {"Muted"}))
        End If

        Return paneel
    End Function

    ' Totaal van de samenstelling; lijnen met TP tellen maar één keer mee.
    Private Sub ToonSamenTotaal(rijen As List(Of ElementLijnRij))
        ' Returns when no total text block exists, which is the case when the panel was built
        ' without lines.
        If _samenTotaal Is Nothing Then Return
        Dim metTp = Enumerable.Count(rijen, Function(r) r.Tp)
        ' The cost sentence is empty when cost prices are hidden, while the TP note (only if any
        ' row has TP) and the autosave note are always appended; rows totalling 10, 20 and 5.5
        ' give a sum of 35.5 whether or not some are TP.
        _samenTotaal.Text = If(_diensten.KostprijzenVerborgen, "", VtF($"Totaal kostprijs {rijen.Sum(Function(r) r.Totaal).ToString("€ #,##0.00", NL)}.")) &
            If(metTp > 0, VtF($" {metTp} lijn(en) met TP: die tellen maar één keer, ook als dit element meermaals gebruikt wordt."), "") &
            Vt(" Elke wijziging wordt meteen bewaard.")
    End Sub

    ' De artikelnaam zelf is snel zoeken en openen (open/bewerk/info)
    Private Shared Function ArtikelKolom(geenKostprijs As Boolean) As DataGridTemplateColumn
        ' The column is read-only and sorts on Omschrijving; its cells are built in code rather
        ' than bound to a single property.
        Dim kolom As New DataGridTemplateColumn With {
            .Header = "Artikel", .Width = New DataGridLength(1, DataGridLengthUnitType.Star), .MinWidth = 200,
            .IsReadOnly = True, .SortMemberPath = "Omschrijving", .Tag = "vast",
            .CellTemplate = New FuncDataTemplate(Of ElementLijnRij)(Function(rij, ns)
                                                                        ' The variable is declared before the call so the
                                                                        ' open action can refer to the very control it
                                                                        ' belongs to; by the time it runs, the variable
                                                                        ' holds that control.
                                                                        Dim artikel As Control = Nothing
                                                                        artikel = Zoek.Artikel(rij.Omschrijving, Sub() BeheerView.Open(artikel, rij.Lijn))
                                                                        Dim stapel As New StackPanel() With {.VerticalAlignment = VerticalAlignment.Center}
                                                                        stapel.Children.Add(artikel)
                                                                        ' Lines of type Onderdeel show only their name;
                                                                        ' every other type gets a small type label
                                                                        ' underneath.
                                                                        If rij.Lijn.Type <> ElementtypeLijn.Onderdeel Then
                                                                            stapel.Children.Add(New TextBlock With {.Text = Vt(rij.TypeNaam), .FontSize = 10, .Foreground = Thema.Borstel("#7A8494")})
                                                                        End If
                                                                        Return stapel
                                                                    End Function, False)}
        Return kolom
    End Function
#End Region

#Region "Bewerken en bewaren"

    Private Sub Gewijzigd(v As BeheerVeld, waarde As Object, Optional regels As Boolean = True)
        ' While _vullen is set the code itself is filling fields, so change events that arrive
        ' here are ignored instead of being treated as user edits.
        If _vullen OrElse _fiche Is Nothing Then Return

        ' Both sides are normalised first, so 2.50 versus 2.5 or " abc" versus "abc" counts as
        ' unchanged.
        Dim ongewijzigd = Vergelijkbaar(_fiche.Waarden.GetValueOrDefault(v.Kolom)) = Vergelijkbaar(waarde)
        ' An unchanged value with rules still runs the rules and refreshes the save button;
        ' without rules there is nothing left to do.
        If ongewijzigd AndAlso Not regels Then Return

        ' de waarde enkel overnemen als ze echt verandert
        If Not ongewijzigd Then _fiche.Waarden(v.Kolom) = waarde

        If regels Then
            ' For every column the rules report as affected, only a known field shown as a TextBox
            ' is refreshed, with _vullen raised so its change event does not re-enter this method.
            For Each invloed In BeheerRegels.NaWijziging(_definitie.Soort, v.Kolom, _fiche)
                Dim anderVeld As Control = Nothing
                Dim anderVeldMeta = _definitie.Veld(invloed)
                If anderVeldMeta IsNot Nothing AndAlso _velden.TryGetValue(invloed, anderVeld) AndAlso TypeOf anderVeld Is TextBox Then
                    _vullen = True
                    DirectCast(anderVeld, TextBox).Text = Formatteer(anderVeldMeta, _fiche.Getal(invloed))
                    _vullen = False
                End If
            Next
        End If

        ToonGewijzigd()
    End Sub

    ''' <summary>
    ''' Currency keeps two to four decimals with grouping (2 shows as 2.00, 3.14159 as 3.1416);
    ''' other numbers drop trailing zeros, so 2.50 shows as 2.5.
    ''' </summary>
    Private Shared Function Formatteer(v As BeheerVeld, g As Double) As String
        Return g.ToString(If(v.Soort = VeldSoort.Valuta, "#,##0.00##", "0.####"), NL)
    End Function

    Private Shared Function LeesGetal(tekst As String, ByRef g As Double) As Boolean
        ' Nederlands (1.234,56), Engels (1234.56) of beide (1,234.56)
        Dim t = (If(tekst, "")).Trim().Replace("€", "").Replace(" ", "")
        ' An empty field, or one holding only the euro sign and spaces, is accepted as 0.
        If t = "" Then
            g = 0
            Return True
        End If

        ' With a comma and a later dot, the commas are thousands separators ("1,234.56"
        ' becomes 1234.56). Otherwise, with a comma present, every dot is a thousands separator
        ' and the comma is the decimal point, so "1.234,56" becomes 1234.56. With no comma and several dots, all
        ' dots are separators ("1.234.567" becomes 1234567). A single dot stays decimal, so
        ' "1.234" reads as 1.234.
        If t.Contains(","c) AndAlso t.LastIndexOf("."c) > t.LastIndexOf(","c) Then
            t = t.Replace(",", "")
        ElseIf t.Contains(","c) Then
            t = t.Replace(".", "").Replace(",", ".")
        ElseIf t.Count(Function(c) c = "."c) > 1 Then
            t = t.Replace(".", "")
        End If

        ' Float style accepts a sign, a decimal point and an exponent but no group separators, so
        ' a leftover separator fails: "1,234,567" becomes "1.234.567" in the second branch and the
        ' method returns False.
        Return Double.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, g)
    End Function

    Private Function Momentopname() As String
        If _fiche Is Nothing Then Return ""
        ' Sorting by key makes the snapshot independent of dictionary order; {B=True, A=" x "}
        ' becomes "A=x|B=1".
        Return String.Join("|", _fiche.Waarden.OrderBy(Function(kv) kv.Key).Select(Function(kv) kv.Key & "=" & Vergelijkbaar(kv.Value)))
    End Function

    Private Shared Function Vergelijkbaar(v As Object) As String
        Return If(v Is Nothing, "",
            If(TypeOf v Is DateTime, CDate(v).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
            If(TypeOf v Is Boolean, If(CBool(v), "1", "0"),
            If(TypeOf v Is String, CStr(v).Trim(),
            Convert.ToDouble(v, CultureInfo.InvariantCulture).ToString("0.####", CultureInfo.InvariantCulture)))))
    End Function

    Private Function IsGewijzigd() As Boolean
        ' A new record (Id 0) always counts as changed, so it can be saved even before any edit.
        Return _fiche IsNot Nothing AndAlso (_fiche.Id = 0 OrElse Momentopname() <> _bewaard)
    End Function

    Private Sub ToonGewijzigd()
        _btnBewaar.IsEnabled = IsGewijzigd()
    End Sub

    Private Shared Function Hoofdletter(s As String) As String
        ' Both Nothing and an empty string return unchanged, because in Visual Basic Nothing
        ' compares equal to "".
        Return If(s <> "", Char.ToUpper(s(0)) & s.Substring(1), s)
    End Function

#End Region

#Region "Hulpwaarden"

    Private Sub Melding(tekst As String)
        _meldingTekst.Text = tekst
        ' An empty text hides the message bar instead of showing it blank.
        _melding.IsVisible = tekst <> ""
    End Sub

    Private Shared Function Gekozen(cmb As ComboBox) As Integer
        Dim k = TryCast(cmb.SelectedItem, Keuze)
        ' Returns 0 when nothing is selected or the selection is not a Keuze.
        Return If(k IsNot Nothing, k.Waarde, 0)
    End Function

#End Region

    Private Sub PrintLabelsClick(s As Object, e As RoutedEventArgs)
        ' The open record's id wins; only when no record is open does the selected grid row supply
        ' it, and an open record with Id 0 yields 0, so nothing is printed.
        Dim id = If(_fiche?.Id, TryCast(_grid.SelectedItem, BeheerRij)?.Id)
        If id > 0 Then
            OpenEtiketten({id.Value}, "Artikel")
        End If
    End Sub

    Private Sub TypeSelectionChanged(s As Object, e As SelectionChangedEventArgs)
        ' The catalogue box is shown only for type value 1, and the list restarts on every type
        ' change.
        _cmbCatalogus.IsVisible = Gekozen(_cmbType) = 1
        Herstart()
    End Sub

    Private Sub CatalogusSelectionChanged(s As Object, e As SelectionChangedEventArgs)
        Herstart()
    End Sub

    ''' <summary>
    ''' Passed by AddressOf to SamenstellingWijzigAsync; _fiche.Id is read when the call runs, not
    ''' when the button is built.
    ''' </summary>
    Private Function RecalculateCostPriceAsync() As Task(Of BewaarResultaat)
        Return _diensten.Beheer.KostprijsHerberekenenAsync(_fiche.Id)
    End Function

    ''' <summary>
    ''' Like the cost wrapper, this reads the open element's id at call time and returns the service
    ''' result to SamenstellingWijzigAsync unchanged.
    ''' </summary>
    Private Function ApplySalesPricesFromLinesAsync() As Task(Of BewaarResultaat)
        Return _diensten.Beheer.VerkoopprijzenUitLijnenAsync(_fiche.Id)
    End Function

End Class
