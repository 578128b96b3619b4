' Part of the maintenance-contract form: it builds the back button, the customer search field and
' the picker page shown before a new contract has a customer, plus the card of contract editors.
' Choosing a customer on the picker page swaps in a loading card and hands the chosen Id to
' LaadAsync. ContractKaart fills the editor fields from _contract and marks the form as changed
' when a project is picked.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Aankoop
Imports PrivoNix.Onderhoud
Imports PrivoNix.Relaties

Partial Public Class OnderhoudFicheView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

    ''' <summary>
    ''' Each ContractKaart call assigns new controls to these fields, so they always point at the
    ''' editors of the card built most recently.
    ''' </summary>
    Private _type As ComboBox, _soort As ComboBox, _status As ComboBox,
            _project As ZoekVak, _datum As CalendarDatePicker,
            _omschrijving As TextBox, _installatie As TextBox, _medewerker1 As TextBox, _medewerker2 As TextBox

    Private Function TerugKnop() As Button
        ' Clicking always navigates away. It goes to _terugNaar when that is set, otherwise to a
        ' fresh OnderhoudView, and the label tells the user which one.
        Dim knop As New Button() With {.Content = If(_terugNaar IsNot Nothing, "← Terug", "← Lijst"),
                                     .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(0, 0, 12, 0)}
        knop.Classes.Add("Terug")
        AddHandler knop.Click, Async Sub(s, e)
                                ' The change flag is read once, on click. The prompt appears only
                                ' when there are unsaved changes, and navigation continues only
                                ' when the dialog answer equals 1.
                                Dim metWijzigingen As Boolean = _gewijzigd
                                If metWijzigingen AndAlso Await Dialoog.VraagAsync(Me, "Niet bewaard", "Je wijzigingen aan dit contract zijn nog niet bewaard.", "Blijven", "Niet bewaren") <> 1 Then Return
                                _diensten.Ga(If(_terugNaar, New OnderhoudView(_diensten)))
                            End Sub
        Return knop
    End Function

    Private Function KlantZoeker(watermark As String) As ZoekVak
        ' Each search asks Relaties for at most 30 customers (RelatieFilter.Klanten) and passes
        ' the field's cancellation token through.
        Dim vak As New ZoekVak() With {.Watermark = watermark, .Snel = Async Function(t, annuleer) CType(Await _diensten.Relaties.ZoekAsync(t, RelatieFilter.Klanten, False, 30, annuleer), IList)}
        vak.Weergave = Function(o)
                           Dim relatie = CType(o, RelatieKort)
                           Dim regel As New StackPanel() With {.Margin = New Thickness(4, 2)}
                           regel.Children.Add(New TextBlock() With {.Text = relatie.Naam, .FontWeight = FontWeight.SemiBold})
                           ' Empty or Nothing parts are dropped, because VB treats Nothing as
                           ' equal to "". For example, klantnummer "K12", gemeente "Gent" and an
                           ' empty btw give "K12  ·  Gent".
                           regel.Children.Add(New TextBlock() With {.Text = String.Join("  ·  ", {relatie.Klantnummer, relatie.Gemeente, relatie.Btw}.Where(Function(x) x <> "")),
                                                                 .FontSize = 11, .Foreground = Thema.Borstel("#5F6773")})
                           Return regel
                       End Function
        Return vak
    End Function

    ''' <summary>
    ''' A new contract starts here with no customer. The page replaces the view's Content until a
    ''' customer is chosen.
    ''' </summary>
    Private Sub KiesKlant()
        Dim kiezer = KlantZoeker("Zoek de klant: naam, klantnummer, gemeente, btw…")
        kiezer.MaxWidth = 640 : kiezer.HorizontalAlignment = HorizontalAlignment.Left
        AddHandler kiezer.Gekozen, Async Sub(o)
                                       Content = Kaart.Laden("Klant ophalen…")
                                       Await LaadAsync(CType(o, RelatieKort).Id)
                                   End Sub
        Dim kop As New StackPanel() With {.Spacing = 4}
        kop.Children.Add(Kaart.CreateTextBlock("Nieuw onderhoudscontract", "PageTitle"))
        kop.Children.Add(Kaart.CreateTextBlock("Voor welke klant? Daarna vul je het contract in; het nummer volgt bij het eerste bewaren.", "PageSubtitle"))
        Dim boven As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("Auto,*"), .Margin = New Thickness(0, 0, 0, 14)}
        boven.Children.Add(TerugKnop()) : Grid.SetColumn(kop, 1) : boven.Children.Add(kop)
        Dim pagina As New StackPanel()
        pagina.Children.Add(boven)
        pagina.Children.Add(kiezer)
        Content = pagina
        ' TrySetResult is used so that signalling _klaar again does not throw if it is already
        ' completed.
        _klaar.TrySetResult(True)
        ' The focus call is queued on the UI thread at Background priority, so it runs after
        ' higher-priority work such as handling the page just assigned to Content.
        Avalonia.Threading.Dispatcher.UIThread.Post(Sub() kiezer.Focus2(), Avalonia.Threading.DispatcherPriority.Background)
    End Sub

    ''' <summary>
    ''' Adapts the picker's Gekozen event to AndereKlantAsync by passing only the chosen relation's
    ''' Id.
    ''' </summary>
    Private Async Sub OnAndereKlantGekozen(o As Object)
        Await AndereKlantAsync(CType(o, RelatieKort).Id)
    End Sub

    Private Async Sub OnBewaarClick(s As Object, e As RoutedEventArgs)
        Await BewaarAsync()
    End Sub

    Private Function ContractKaart() As Control
        Dim c = _contract
        _type = Keuzevak(_keuzes.Types, c.Type, "(geen)")
        ' Soort uses a fixed list with values 1 to 4. Unlike type and status, it passes Nothing
        ' instead of "(geen)".
        _soort = Keuzevak({New Keuze With {.Waarde = 1, .Tekst = Vt("Verwarming")},
                           New Keuze With {.Waarde = 2, .Tekst = Vt("Koeling")},
                           New Keuze With {.Waarde = 3, .Tekst = Vt("Beveiliging")},
                           New Keuze With {.Waarde = 4, .Tekst = Vt("Andere", "onderhoudssoort")}}, c.Soort, Nothing)
        _status = Keuzevak(_keuzes.Statussen, c.Status, "(geen)")
        _datum = Datumvak(c.Datum)
        ToolTip.SetTip(_datum, "De contractdatum. Bij indexatie is de loonindex s van deze maand de basis So.")
        ' The field starts with the stored project Id as text and is enabled only when _mag is
        ' set.
        _project = New ZoekVak() With {.Watermark = "Geen project", .Tekst = c.ProjectId, .IsEnabled = _mag}
        _project.Snel = Async Function(t, annuleer) CType(Await _diensten.Bestelbonnen.ZoekProjectenAsync(t, 30, annuleer), IList)
        _project.Weergave = Function(o)
                                Dim project = CType(o, BestelProject)
                                Dim regel As New StackPanel() With {.Margin = New Thickness(4, 2)}
                                regel.Children.Add(New TextBlock() With {.Text = project.Id & "  " & project.Omschrijving, .FontWeight = FontWeight.SemiBold})
                                regel.Children.Add(New TextBlock() With {.Text = project.Klant, .FontSize = 11, .Foreground = Thema.Borstel("#5F6773")})
                                Return regel
                            End Function
        AddHandler _project.Gekozen, Sub(o)
                                         ' Only the project Id is kept as text, and Gewijzigd
                                         ' flags the form so the back button will warn.
                                         _project.Tekst = CType(o, BestelProject).Id
                                         Gewijzigd()
                                     End Sub
        _omschrijving = Tekstvak(c.Omschrijving, True) : _installatie = Tekstvak(c.Installatie, True)
        _medewerker1 = Tekstvak(c.Medewerker1, False) : _medewerker2 = Tekstvak(c.Medewerker2, False)
        ' The two memo fields created with True above are also the only entries whose third tuple
        ' item is True. The entry with an empty label holds a bare Border.
        Return Kaartje("Contract", 3, ("Type", _type, False), (Vt("Soort", "onderhoudssoort"), _soort, False), ("Status", _status, False), ("Contractdatum", _datum, False), ("Project", _project, False),
                                  ("", New Border(), False),
                                  ("Uit te voeren werk", _omschrijving, True), ("Installatie (memo)", _installatie, True),
                                  ("Medewerker 1", _medewerker1, False), ("Medewerker 2", _medewerker2, False))
    End Function

End Class
