' Loads the relation card: it fetches the pick lists and the relation record in parallel, fills
' the form, and then builds the tab panels. For a new relation (id 0) only the general tab is
' usable, and the dependent tabs stay disabled until the record has an id. The _tabsGekoppeld and
' _eigenTabs flags make one-time wiring survive repeated calls to MaakPanelenAsync.
' VolgendNummerAsync proposes the next free customer or supplier number.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Media
Imports Avalonia.Platform.Storage
Imports Avalonia.Threading
Imports PrivoNix.Afdrukken
Imports PrivoNix.Aanmelding
Imports PrivoNix.Contract
Imports PrivoNix.Data
Imports PrivoNix.Documenten
Imports PrivoNix.Relaties
Imports PrivoNix.Tooling

Partial Public Class RelatieFicheView
    Inherits UserControl
    Implements IHerkenbaar

    Private Async Function LaadAsync() As Task

        ' Both requests run in parallel. Task.WhenAll rethrows a failure from either one, so any
        ' load error ends up in the Catch below.
        Try
            Dim lijstenOpdracht = _diensten.Relaties.KeuzelijstenAsync()
            ' An id of 0 means a new relation, so an empty record is requested instead of a stored
            ' one.
            Dim ficheOpdracht = If(_id = 0, _diensten.Relaties.NieuwAsync(), _diensten.Relaties.HaalAsync(_id))
            Await Task.WhenAll(lijstenOpdracht, ficheOpdracht)

            ' Both tasks have already finished at this point, so reading Result returns right away
            ' without blocking.
            _lijsten = lijstenOpdracht.Result
            _fiche = ficheOpdracht.Result

            ' A missing record stops the load before the rights check, the form fill and the tab
            ' creation.
            If _fiche Is Nothing Then
                Melding("Deze relatie bestaat niet (meer).", False)
                Return
            End If

            ' Creating a relation needs the add right and editing one needs the change right; the
            ' result is kept in _magBewaren.
            _magBewaren = _diensten.Mag(TaltenixMenu.Relaties, If(_id = 0, Toegang.Toevoegen, Toegang.Wijzigen))

            ' The preset phone number is only applied to new relations, so a stored number is
            ' never overwritten.
            If _id = 0 AndAlso StartTelefoon <> "" Then
                _fiche.Telefoon1 = StartTelefoon
            End If

            Vul()

            Me.FindControl(Of TabControl)("Tabs").IsVisible = True
            Await MaakPanelenAsync()

            ' Checks _fiche.Id rather than _id, so the decision follows the record that was
            ' actually loaded.
            If _fiche.Id = 0 Then
                ToonSnel()
            End If
        Catch ex As Exception
            Melding(Vt("Laden lukte niet: ") & ex.Message, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds or rebuilds the tab contents from _fiche and _lijsten, so LaadAsync must have set
    ''' both first.
    ''' </summary>
    Private Async Function MaakPanelenAsync() As Task
        Dim tabContacten As TabItem = Me.FindControl(Of TabItem)("TabContacten")
        Dim tabAdressen As TabItem = Me.FindControl(Of TabItem)("TabAdressen")
        Dim tabs As TabControl = Me.FindControl(Of TabControl)("Tabs")
        Dim tabOverzicht As TabItem = Me.FindControl(Of TabItem)("TabOverzicht")
        Dim tabAlgemeen As TabItem = Me.FindControl(Of TabItem)("TabAlgemeen")

        ' The flag makes sure the handler is attached only once when this method runs again.
        If Not _tabsGekoppeld Then
            _tabsGekoppeld = True
            AddHandler tabs.SelectionChanged, Sub(sender As Object, e As SelectionChangedEventArgs)
                                                              ' The save button is shown only while the general
                                                              ' tab is selected.
                                                              Me.FindControl(Of Button)("BtnBewaar").IsVisible = tabs.SelectedItem Is tabAlgemeen
                                                          End Sub
        End If

        ' A new relation has no id for the child panels to attach to, so those tabs are disabled
        ' and relabelled, and the method returns before any panel is created.
        If _fiche.Id = 0 Then
            tabOverzicht.IsVisible = False
            tabs.SelectedItem = tabAlgemeen

            tabContacten.IsEnabled = False
            tabAdressen.IsEnabled = False
            Me.FindControl(Of TabItem)("TabDocumenten").IsEnabled = False
            Me.FindControl(Of TabItem)("TabBestanden").IsEnabled = False

            tabContacten.Header = "Contactpersonen (na bewaren)"
            tabAdressen.Header = "Leveringsadressen (na bewaren)"

            Return
        End If

        ' Looks up the display text of the customer payment term. It becomes Nothing when no list
        ' entry matches the stored value.
        Dim standaardBetalingstermijn As String = _lijsten.Betalingstermijnen.FirstOrDefault(Function(z) z.Waarde = _fiche.BetalingstermijnKlant)?.Tekst

        ' The callback lets the overview panel switch the view to the documents tab.
        Dim overzichtPaneel As New RelatieOverzichtPaneel(_diensten, _fiche, standaardBetalingstermijn, Sub()
                                                                                                            tabs.SelectedItem = Me.FindControl(Of TabItem)("TabDocumenten")
                                                                                                        End Sub)
        tabOverzicht.Content = overzichtPaneel

        ' If the overview was already visible, it is selected. If it was hidden, as after a new
        ' relation, it is only shown and the current tab stays selected.
        If tabOverzicht.IsVisible Then
            tabs.SelectedItem = tabOverzicht
        Else
            tabOverzicht.IsVisible = True
        End If
        ' Sets the save button directly, because the SelectionChanged handler does not run when
        ' the selection is unchanged.
        Me.FindControl(Of Button)("BtnBewaar").IsVisible = tabs.SelectedItem Is tabAlgemeen

        ' Starts loading the overview without awaiting it, so it runs while the other panels are
        ' built; it is awaited at the end.
        Dim laadOverzicht As Task = overzichtPaneel.LaadAsync(False)

        tabContacten.IsEnabled = True
        tabAdressen.IsEnabled = True

        ' Both the contacts panel and the delivery addresses panel are editable only with the
        ' change right on relations.
        Dim contactenMagBewerken = _diensten.Mag(TaltenixMenu.Relaties, Toegang.Wijzigen)
        Dim overzichtContacten As New ContactpersonenPaneel(_diensten, _fiche.Id, _lijsten.Talen, contactenMagBewerken)

        AddHandler overzichtContacten.AantalGewijzigd, Sub(aantal As Integer)
                                                           ' Shows the count in the header, for example
                                                           ' "Contactpersonen (3)", or "(geen)" when the count
                                                           ' is zero.
                                                           tabContacten.Header = If(aantal = 0, "Contactpersonen (geen)", $"Contactpersonen ({aantal})")
                                                       End Sub

        Dim overzichtAdressen As New LeveringsadressenPaneel(_diensten, _fiche.Id, _lijsten, _fiche.Land, contactenMagBewerken)
        overzichtAdressen.RelatieNaam = _fiche.Naam

        AddHandler overzichtAdressen.AantalGewijzigd, Sub(aantal As Integer)
                                                          tabAdressen.Header = If(aantal = 0, "Leveringsadressen (geen)", $"Leveringsadressen ({aantal})")
                                                      End Sub

        tabContacten.Content = overzichtContacten
        tabAdressen.Content = overzichtAdressen
        Me.FindControl(Of TabItem)("TabDocumenten").Content = New RelatieDocumentenPaneel(_diensten, _fiche.Id)
        Me.FindControl(Of TabItem)("TabDocumenten").IsEnabled = True
        Dim tabBestanden As TabItem = Me.FindControl(Of TabItem)("TabBestanden")
        tabBestanden.IsEnabled = True
        tabBestanden.Content = New BestandenPaneel(_diensten, Mapsoort.Relatie, _fiche.Id.ToString(), Sub(aantal As Integer)
                                                                                                          tabBestanden.Header = If(aantal = 0, "Bestanden (geen)", $"Bestanden ({aantal})")
                                                                                                      End Sub)

        ' Adds the extra tabs only once per view, even when this method runs again.
        If Not _eigenTabs Then
            _eigenTabs = True
            Await EigenTabbladen.VoegToeAsync(_diensten, tabs, "relatie", _fiche.Id, Nothing, Function() Me)
        End If

        ' The maintenance and price agreement tabs are shown only for customers, and only when the
        ' user may view that menu.
        If _fiche.IsKlant AndAlso _diensten.Mag(TaltenixMenu.Onderhoud, Toegang.Inzien) Then
            Dim tabOnderhoud As TabItem = Me.FindControl(Of TabItem)("TabOnderhoud")

            tabOnderhoud.IsVisible = True
            tabOnderhoud.Content = New KlantOnderhoudPaneel(_diensten, _fiche.Id, Me, Sub(aantal As Integer) tabOnderhoud.Header = If(aantal = 0, "Onderhoud (geen)", $"Onderhoud ({aantal})"))
        End If

        If _fiche.IsKlant AndAlso _diensten.Mag(TaltenixMenu.Verkoopoffertes, Toegang.Inzien) Then
            Dim tabPrijsafspraak As TabItem = Me.FindControl(Of TabItem)("TabPrijsafspraak")

            tabPrijsafspraak.IsVisible = True
            tabPrijsafspraak.Content = New PrijsafspraakPaneel(_diensten, "", _fiche.Id, True, Sub(titel As String) tabPrijsafspraak.Header = titel)
        End If

        If _diensten.Hubspot IsNot Nothing Then
            Dim tabTickets As TabItem = Me.FindControl(Of TabItem)("TabTickets")

            tabTickets.IsVisible = True
            tabTickets.Content = New HubspotTicketsPaneel(_diensten, _fiche.Id, _fiche.Btw, Sub(aantal As Integer) tabTickets.Header = $"Tickets ({aantal})")

            Dim tabDeals As TabItem = Me.FindControl(Of TabItem)("TabDeals")

            tabDeals.IsVisible = True
            tabDeals.Content = New HubspotDealsPaneel(_diensten, _fiche.Id, _fiche.Btw, Sub(aantal As Integer) tabDeals.Header = $"Deals ({aantal})")

            ' Queues RunOpvolging on the UI thread, so it runs after the current work has yielded
            ' instead of inside this method.
            Dispatcher.UIThread.Post(AddressOf RunOpvolging)
        End If

        If _startTab <> "" Then
            Dim tab As TabItem = Me.FindControl(Of TabItem)(_startTab)

            ' A requested start tab is selected only if it exists and is visible at this point.
            If tab IsNot Nothing AndAlso tab.IsVisible Then
                tabs.SelectedItem = tab
            End If
        End If

        If _diensten.Slack IsNot Nothing Then
            Dim tabSlack As TabItem = Me.FindControl(Of TabItem)("TabSlack")

            tabSlack.IsVisible = True
            tabSlack.Content = New SlackPaneel(_diensten, _fiche.Id, _fiche.Naam, Sub(kanaalId As String) tabSlack.Header = If(kanaalId <> "", "Slack", "Slack (geen kanaal)"))
        End If

        ' Waits for the contacts, addresses and overview loads together. A failure in any of them
        ' reaches the Catch in LaadAsync.
        Await Task.WhenAll(overzichtContacten.LaadAsync(0), overzichtAdressen.LaadAsync(0), laadOverzicht)
    End Function

    Private Async Function VolgendNummerAsync(leverancier As Boolean) As Task
        Dim volgendNummer As String = Await _diensten.Relaties.VolgendNummerAsync(leverancier)

        ' An empty result means no number is in use yet, so the user has to enter the first one.
        If volgendNummer = "" Then
            Melding("Er is nog geen enkel nummer in gebruik; geef het eerste zelf in.", False)
        Else
            ' The flag decides the target field: the supplier number box when True, otherwise the
            ' customer number box.
            Tekst(If(leverancier, "TxtLevnr", "TxtKlantnr"), volgendNummer)
        End If
    End Function

End Class
