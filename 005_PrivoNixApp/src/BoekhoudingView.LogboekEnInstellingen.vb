' Builds the log and settings tabs of the bookkeeping view and reloads the available packages and
' company links. The log grid and settings controls are fields that survive each rebuild of a tab,
' so handlers are detached before being attached again. VulVelden turns the selected package's
' field descriptions into input controls and records each one in _iInvoer under its key. LaadAsync
' fills _pakketten and _koppelingen, which the settings tab and the field builder then read
' through Koppeling.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Boekhouding

Partial Public Class BoekhoudingView
    Inherits UserControl

#Region "Verkoop (checklist)"


#End Region
#Region "Aankoop (direct boeken)"


#End Region
#Region "Logboek"


#End Region
#Region "Instellingen"


#End Region


    Private Function LogboekTab() As Control
        ' The refresh button reloads the log asynchronously each time it is clicked.
        Dim vernieuwen As Button = Knop("Vernieuwen", False)
        AddHandler vernieuwen.Click, Async Sub(s, e) Await LaadLogboekAsync()

        _lGrid.Columns.Clear()
        ' Log times are shown as day/month/year with a 24-hour clock, for example 07/03/2024
        ' 14:05.
        _lGrid.Columns.Add(Kolom.Tekst("Tijd", "Tijd", 150, 0, "{0:dd/MM/yyyy HH:mm}"))
        _lGrid.Columns.Add(Kolom.Tekst("Wie", "Wie", 110))
        _lGrid.Columns.Add(Kolom.Tekst("Wat", "Soort", 100))
        _lGrid.Columns.Add(Kolom.Tekst("Document", "Sleutel", 130))
        _lGrid.Columns.Add(Kolom.Badge(Of BoekhoudLogRegel)("", Function(l) l.Status, 90))
        _lGrid.Columns.Add(Kolom.Lang("Melding", "Melding", 200))
        EnterOpent.Aan(_lGrid)
        ' _lGrid outlives a rebuild of this tab, so removing the handler first keeps one
        ' DoubleTapped subscription instead of one per rebuild.
        RemoveHandler _lGrid.DoubleTapped, AddressOf ToonInhoud
        AddHandler _lGrid.DoubleTapped, AddressOf ToonInhoud
        Dim inhoudKnop As Button = Knop("Inhoud bekijken", False)
        AddHandler inhoudKnop.Click, AddressOf OnInhoudBekijkenClick

        Dim onderPaneel As New StackPanel With {.Spacing = 6, .Margin = New Thickness(0, 10, 0, 0)}
        onderPaneel.Children.Add(Rij(inhoudKnop))
        onderPaneel.Children.Add(Ouder.Los(_lMelding))
        ' The same remove-then-add pattern keeps one tab-selection handler however often the log
        ' tab is built.
        RemoveHandler _tabs.SelectionChanged, AddressOf LogboekSelectieWijzig
        AddHandler _tabs.SelectionChanged, AddressOf LogboekSelectieWijzig
        Return Paneel(Rij(vernieuwen), _lGrid, onderPaneel)
    End Function

#Region "Instellingen"

    Private Function InstellingenTab() As Control
        ' Read once, so the title, the package choice and the trial box all describe the same
        ' link, which may be Nothing.
        Dim gekozen As BoekhoudKoppeling = Koppeling

        Dim stapel As New StackPanel With {.Spacing = 10, .MaxWidth = 720, .HorizontalAlignment = HorizontalAlignment.Left}
        ' When there is no link, the Nothing from ToString concatenates as empty text, leaving
        ' only the translated prefix.
        stapel.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.Vt("Boekhoudpakket van ") & gekozen?.ToString(), "SectionTitle"))

        ' The placeholder string comes first, so 'no link' is always selectable next to the real
        ' packages.
        _iPakket.ItemsSource = (New Object() {"(geen koppeling)"}).Concat(_pakketten.Cast(Of Object)()).ToList()
        ' This selects the package whose Soort matches the link's package, and otherwise falls
        ' back to the placeholder.
        _iPakket.SelectedItem = If(CObj(_pakketten.FirstOrDefault(Function(k) k.Soort = gekozen?.Pakket)), "(geen koppeling)")
        RemoveHandler _iPakket.SelectionChanged, AddressOf PakketGewijzigd
        AddHandler _iPakket.SelectionChanged, AddressOf PakketGewijzigd

        stapel.Children.Add(Ouder.Los(_iPakket))

        ' Without a link, trial mode defaults to on.
        _iProef.IsChecked = If(gekozen?.Proef, True)
        _iProef.Margin = New Thickness(0, 4, 0, 0)
        stapel.Children.Add(Ouder.Los(_iProef))
        Dim proefUitleg = Kaart.CreateTextBlock("Laat de proef aan tot je met 'Wat werd er gestuurd?' gezien hebt dat alles klopt (vergelijk met wat de oude tool stuurt). Een pakket heeft geen testadministratie: elke echte boeking is echt.", "Muted")
        proefUitleg.TextWrapping = TextWrapping.Wrap
        stapel.Children.Add(proefUitleg)
        stapel.Children.Add(Ouder.Los(_iVelden))
        ' Fills the package fields for the current selection; PakketGewijzigd refills them
        ' whenever the selection changes.
        VulVelden()

        Dim bewaren As Button = Knop("Bewaren", True)
        bewaren.IsVisible = _magDoen ' een kijker mag het scherm zien, maar niets veranderen
        AddHandler bewaren.Click, AddressOf OnSaveClick
        Dim testen As Button = Knop("Verbinding testen", False)
        AddHandler testen.Click, AddressOf OnTestConnectionClick

        _iLink.Classes.Add("Secondary")
        ToolTip.SetTip(_iLink, "Opent de link uit de melding in je browser (en zet ze op het klembord).")
        ' The button outlives a rebuild of this tab: one subscription, and detached from the old row.
        RemoveHandler _iLink.Click, AddressOf OnCopyLinkClick
        AddHandler _iLink.Click, AddressOf OnCopyLinkClick

        stapel.Children.Add(Rij(bewaren, testen, Ouder.Los(_iLink)))
        stapel.Children.Add(Ouder.Los(_iMelding))

        Dim schuifvak As New ScrollViewer With {.Padding = New Thickness(0, 0, 14, 0)}
        schuifvak.Content = stapel
        Return schuifvak
    End Function

    ''' <summary>
    ''' Each package has its own field set, so changing the package rebuilds every input.
    ''' </summary>
    Private Sub PakketGewijzigd(sender As Object, e As SelectionChangedEventArgs)
        VulVelden()
    End Sub

    ''' <summary>De invoervelden naar het gekozen pakket: leeg bij GEEN, en een beschrijving
    ''' bij wat er nog bij staat. Een geheim is van buitenaf niet te lezen, dus dat veld
    ''' blijft leeg; leeg laten betekent dat het zo blijft (dit zeggen we dan).</summary>
    Private Sub VulVelden()
        ' Both the visible controls and the key-to-control map are emptied, so fields from the
        ' previous package never linger.
        _iVelden.Children.Clear()
        _iInvoer.Clear()
        Dim pakket As PakketBeschrijving = TryCast(_iPakket.SelectedItem, PakketBeschrijving)

        Dim k As BoekhoudKoppeling = Koppeling
        ' When the placeholder is selected, TryCast gives Nothing, and with no link the panel
        ' stays empty.
        If pakket IsNot Nothing AndAlso k IsNot Nothing Then
            If pakket.Uitleg <> "" Then
                Dim extra As TextBlock = Kaart.CreateTextBlock(pakket.Uitleg, "Muted")
                extra.TextWrapping = TextWrapping.Wrap
                _iVelden.Children.Add(extra)
            End If

            For Each veld As PakketVeld In pakket.Velden
                ' This is the stored value for the key, or the field's default when none is
                ' stored.
                Dim waarde As String = k.Waarde(veld.Sleutel, veld.Standaard)
                Dim invoer As Control
                If veld.JaNee Then
                    ' Yes/no fields store "1" for checked; any other value, including empty, shows
                    ' as unchecked.
                    Dim vink As New CheckBox With {.Content = veld.Label, .IsChecked = waarde = "1"}
                    invoer = vink
                    _iVelden.Children.Add(vink)
                Else
                    Dim invulling As New TextBox With {.Text = If(veld.Geheim, "", waarde)}
                    If veld.Geheim Then
                        invulling.PasswordChar = "●"c
                        ' The watermark is the only sign of whether a secret is already stored,
                        ' since its value is never put in the box.
                        invulling.Watermark = If(k.GeheimIngevuld.Contains(veld.Sleutel), "ingevuld (leeg laten = ongewijzigd)", "nog niet ingevuld")
                    End If
                    invoer = invulling

                    Dim blok As New StackPanel With {.Spacing = 4}
                    blok.Children.Add(Kaart.CreateTextBlock(veld.Label, "FieldLabel"))
                    blok.Children.Add(invulling)
                    If veld.Uitleg <> "" Then
                        Dim onder As TextBlock = Kaart.CreateTextBlock(veld.Uitleg, "Muted")
                        onder.TextWrapping = TextWrapping.Wrap
                        blok.Children.Add(onder)
                    End If
                    _iVelden.Children.Add(blok)
                End If
                ' The indexer overwrites, so if a package lists the same key twice, the later
                ' control wins.
                _iInvoer(veld.Sleutel) = invoer
            Next
        End If
    End Sub

#End Region

    Private Sub HandleCountSales()
        TelVerkoop()
    End Sub

    Private Sub OnTickOpenSales(s As Object, e As RoutedEventArgs)
        ' This predicate matches sales rows that have no problem and are not yet posted.
        VinkVerkoop(Function(r) r.Item.Probleem = "" AndAlso Not r.Item.Doorgeboekt)
    End Sub

    Private Sub OnUntickAllSales(s As Object, e As RoutedEventArgs)
        ' This predicate matches no row.
        VinkVerkoop(Function(r) False)
    End Sub

    Private Sub SetSalesMessage(t As String)
        _vMelding.Text = t
    End Sub

    Private Sub SetAccountMessage(t As String)
        _aMelding.Text = t
    End Sub

    Private Sub OnShowComparison(s As Object, e As RoutedEventArgs)
        ToonVergelijking()
    End Sub

    Private Async Function LaadAsync() As Task
        Try
            _pakketten = Await _diensten.Boekhouding.PakkettenAsync()
            _koppelingen = Await _diensten.Boekhouding.KoppelingenAsync()
            ' The company is captured before ItemsSource is replaced, so the earlier choice can be
            ' reselected after the reload.
            Dim bedrijfId = Koppeling?.Bedrijf
            _bedrijf.ItemsSource = _koppelingen
            _bedrijf.IsVisible = _koppelingen.Count > 1
            ' Selection order: the same company as before; else the first link with a package
            ' (Pakket <> 0); else the first link, or Nothing when the list is empty. Example:
            ' links for companies 3 (Pakket 0) and 5 (Pakket 2) with no previous company select 5.
            _bedrijf.SelectedItem = If(_koppelingen.FirstOrDefault(Function(k) If(k.Bedrijf = bedrijfId, False)), If(_koppelingen.FirstOrDefault(Function(k) k.Pakket <> 0), _koppelingen.FirstOrDefault()))
        Catch ex As Exception
            ' Any failure in either load replaces the whole view with the error message.
            Content = Kaart.CreateTextBlock(VertaalFuncties.Vt("De boekhoudkoppeling laden lukte niet: ") & ex.Message, "Muted")
        End Try
    End Function

End Class
