' Shows and edits one relation record on a detail screen and loads it after construction. The
' constructor wires every control and then posts an asynchronous load to the UI dispatcher. That
' load fetches the choice lists, then the record (a blank one for id 0), then the user's right to
' save. It then fills the controls through Vul and builds the tabs. While Vul runs the _vullen
' flag is set, so the change handlers for the VAT type, VAT code and country return early and
' their checks run once afterwards. The VAT handlers share the choice lists in _lijsten and the
' loaded record in _fiche; both stay Nothing until the load finishes.
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Markup.Xaml
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding
Imports PrivoNix.Favorieten
Imports PrivoNix.Relaties

''' <summary>Ficheweergave voor één relatie binnen het progressieve detailscherm.</summary>
Partial Public Class RelatieFicheView
    Inherits UserControl
    Implements IHerkenbaar

    ''' <summary>
    ''' Nothing only through the parameterless constructor; every block that needs services is
    ''' skipped then, but the XAML still loads.
    ''' </summary>
    Private ReadOnly _diensten As Diensten
    Private _id As Integer
    Private _fiche As RelatieFiche
    Private _lijsten As RelatieKeuzelijsten
    ''' <summary>
    ''' True when the user may add (id 0) or change (existing id) relations; it enables the save
    ''' button and the whole content area.
    ''' </summary>
    Private _magBewaren As Boolean
    ''' <summary>
    ''' Set only while VulVelden writes the controls, so the handlers those writes trigger do
    ''' nothing.
    ''' </summary>
    Private _vullen As Boolean
    ''' <summary>
    ''' VAT number to prefill in a new relation; only used when id is 0 and the value is not blank.
    ''' </summary>
    Private _startBtw As String = ""
    Private ReadOnly _startTab As String = ""
    Private _tabsGekoppeld As Boolean
    Private _eigenTabs As Boolean
    Private _afstand As AfstandVeld
    ''' <summary>
    ''' Set by the caller after New; the posted load reads it later, so a value assigned right after
    ''' construction is still seen. It is used only for a new relation.
    ''' </summary>
    Property StartTelefoon As String = ""

    ''' <see cref="IHerkenbaar.Herkenning"/>
    Public Function Herkenning() As Favoriet Implements IHerkenbaar.Herkenning
        ' No favourite until the record has loaded and has a positive id, so an unsaved new
        ' relation cannot be marked.
        If _fiche Is Nothing OrElse _id <= 0 Then Return Nothing
        ' The key combines the prefix with the id, e.g. id 42 gives "relatie:42".
        Return New Favoriet With {.Sleutel = "relatie:" & Me._id, .Titel = _fiche.Naam,
                                 .Icoon = "relaties", .Soort = "Relatie", .Onder = _fiche.Gemeente}
    End Function

    ''' <summary>Designer-only.</summary>
    Public Sub New()
        ' Passing Nothing and 0 skips the service lookups and the data load below.
        Me.New(Nothing, 0)
    End Sub

    Public Sub New(diensten As Diensten, id As Integer, Optional btw As String = "", Optional startTab As String = "")
        _diensten = diensten
        _startTab = If(startTab, "")
        _id = id
        _startBtw = If(btw, "")
        AvaloniaXamlLoader.Load(Me)

        ' Velden en vinkjes
        Hoofdletters.KoppelHoofdletters(Me, "TxtNaam", "TxtStraat")
        ' Each pair links a text box to the kind of link it becomes, so both phone boxes share one
        ' kind.
        For Each c In {("TxtTel1", "telefoon"), ("TxtTel2", "telefoon"), ("TxtGsm", "gsm"),
                       ("TxtEmail", "mail"), ("TxtWebsite", "web")}
            ContactLinks.MaakKlikbaar(Me.FindControl(Of TextBox)(c.Item1), c.Item2)
        Next
        If diensten IsNot Nothing Then
            ' The distance field builds its address lazily from the current form values, so it
            ' follows edits made after loading.
            _afstand = New AfstandVeld(diensten,
                Function()
                    Return PrivoNix.Data.Routes.Routeadres.Van(
                        Lees("TxtStraat"), Lees("TxtPostcode"), Lees("TxtGemeente"), GekozenLandcode())
                End Function)
            Me.FindControl(Of StackPanel)("KaartKnoppen").Children.Add(_afstand)
        End If
        AddHandler Me.FindControl(Of Button)("BtnSnelBtw").Click,
            Async Sub(s, e)
                Await SnelAsync()
            End Sub
        AddHandler Me.FindControl(Of TextBox)("TxtSnelBtw").KeyDown,
            Async Sub(s, e)
                If e.Key = Key.Enter Then
                    Await SnelAsync()
                End If
            End Sub
        AddHandler Me.FindControl(Of Button)("BtnSnelOpen").Click,
            Sub()
                ' The button's Tag holds the id of the relation to open, and a fresh view is
                ' navigated to with no start VAT number or start tab.
                _diensten.Ga(New RelatieFicheView(_diensten, CType(Me.FindControl(Of Button)("BtnSnelOpen").Tag, Integer), "", ""))
            End Sub
        ' Knoppen
        AddHandler Me.FindControl(Of Button)("BtnTerug").Click, Sub() _diensten.Ga(New RelatiesView(_diensten))
        AddHandler Me.FindControl(Of Button)("BtnBewaar").Click, Async Sub(s, e) Await BewaarAsync()
        ' The handlers that also cover "no number in use yet".
        AddHandler Me.FindControl(Of Button)("BtnKlantnr").Click, AddressOf OpKlantnrVraagNummer
        AddHandler Me.FindControl(Of Button)("BtnLevnr").Click, AddressOf OpLevnrVraagNummer

        ' Toggling either role rechecks which number rows are visible.
        AddHandler FindControl(Of CheckBox)("ChkKlant").IsCheckedChanged, Sub() ToonNummers()
        AddHandler FindControl(Of CheckBox)("ChkLeverancier").IsCheckedChanged, Sub() ToonNummers()
        ' Postcode lookup is only wired when services exist, because it needs the relations
        ' service.
        If _diensten IsNot Nothing Then PostcodeKoppeling.Koppel(_diensten.Relaties, Me, "TxtPostcode", "TxtGemeente", "CmbLand")
        ' The VAT number is checked when the box loses focus, not on every keystroke.
        AddHandler FindControl(Of TextBox)("TxtBtw").LostFocus, Sub() ControleerBtw()
        AddHandler FindControl(Of ComboBox)("CmbBtwType").SelectionChanged, Sub() BtwTypeGewijzigd()
        AddHandler FindControl(Of ComboBox)("CmbBtwCode").SelectionChanged, Sub() ControleerBtw()
        AddHandler FindControl(Of ComboBox)("CmbLand").SelectionChanged, Sub() LandGewijzigd()
        If _diensten IsNot Nothing Then
            ' Posting lets the constructor return before loading, which is why StartTelefoon can
            ' still be set by the caller.
            Dispatcher.UIThread.Post(
                Async Sub()
                    ' The lists must load before Vul, because VulVelden fills every combo box from
                    ' them.
                    _lijsten = Await _diensten.Relaties.KeuzelijstenAsync()
                    Dim f As RelatieFiche
                    If _id = 0 Then
                        f = Await _diensten.Relaties.NieuwAsync()
                        If Not String.IsNullOrWhiteSpace(_startBtw) Then f.Btw = _startBtw
                    Else
                        f = Await _diensten.Relaties.HaalAsync(_id)
                    End If
                    _fiche = f
                    ' The right checked is add for a new relation and change for an existing one.
                    _magBewaren = _diensten.Mag(TaltenixMenu.Relaties, If(_id = 0, Toegang.Toevoegen, Toegang.Wijzigen))
                    ' The phone prefill below must come after Vul, or Vul would overwrite it with
                    ' the blank record's values.
                    Vul()
                    ' Telefoon/GSM vooraf invullen als de relatie nog niet bestaat (uit "snel aanmaken")
                    If _id = 0 AndAlso Not String.IsNullOrWhiteSpace(Me.StartTelefoon) Then
                        ' Numbers beginning with 06 or 04 are treated as mobile, e.g. a start
                        ' number beginning 0612 goes to TxtGsm and one beginning 021 goes to
                        ' TxtTel1.
                        If Me.StartTelefoon.StartsWith("06") OrElse Me.StartTelefoon.StartsWith("04") Then
                            Tekst("TxtGsm", Me.StartTelefoon)
                        Else
                            Tekst("TxtTel1", Me.StartTelefoon)
                        End If
                    End If

                    ' ── Extensie-tabs: als er een uitbreidingsmodule is, daar de tabs invoegen ──
                    Dim tabControl = Me.FindControl(Of TabControl)("Tabs")
                    ' MaakPanelenAsync fills the tabs, own (extension) tabs included. Those are
                    ' built with the relation's id, so a new relation gets them once it is saved.
                    If tabControl IsNot Nothing Then
                        ' The tab control is made visible before its panels are built.
                        tabControl.IsVisible = True
                        Await MaakPanelenAsync()
                    End If
                    ' The quick-create section is shown only for a new relation, once the panels
                    ' exist.
                    If _id = 0 Then ToonSnel()

                    ' ── Gevraagde starttab activeren ──
                    If Not String.IsNullOrWhiteSpace(_startTab) Then
                        Dim tabs = Me.FindControl(Of TabControl)("Tabs")
                        If tabs IsNot Nothing Then
                            ' The start tab is sought only after MaakPanelenAsync, so tabs added
                            ' by that call can be selected too; the first TabItem whose Tag equals
                            ' the requested name wins.
                            For Each item As Object In tabs.Items
                                If TypeOf item Is TabItem AndAlso CType(item, TabItem).Tag?.Equals(_startTab) Then
                                    tabs.SelectedItem = item
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                End Sub)

        End If
    End Sub

    ''' <summary>
    ''' The Finally resets the flag even when filling throws, so the handlers do not stay disabled.
    ''' </summary>
    Private Sub Vul()
        _vullen = True
        Try
            VulVelden()
        Finally
            _vullen = False
        End Try
        ' Bij een nieuwe relatie alvast de BTW-code bij het BTW-type zoeken.
        If _fiche IsNot Nothing AndAlso _fiche.Id = 0 Then BtwTypeGewijzigd()
        ' One check after filling, because the checks triggered during filling were suppressed.
        ControleerBtw()
    End Sub

    ''' <summary>
    ''' Requires both _fiche and _lijsten to be loaded; it dereferences both without checks.
    ''' </summary>
    Private Sub VulVelden()
        Dim f As RelatieFiche = _fiche
        ' Titel en ondertitel
        Me.FindControl(Of TextBlock)("TxtTitel").Text = If(f.Id = 0, "Nieuwe relatie", f.Naam)
        ' A new record gets an instruction; an existing one gets its number, plus a read-only note
        ' when saving is not allowed.
        Me.FindControl(Of TextBlock)("TxtOnder").Text =
            (If(f.Id = 0, "Vul minstens de naam in en duid aan wat voor relatie het is.",
                        VertaalFuncties.VtF($"Relatie {f.Id}") & If(_magBewaren, "", VertaalFuncties.Vt(" · enkel lezen: je hebt in TALTENIX geen recht om relaties te wijzigen"))))

        ' ── Vul de velden in ─────
        Tekst("TxtNaam", f.Naam)
        Tekst("TxtTitel2", f.Titel)

        Vink("ChkKlant", f.IsKlant)
        Vink("ChkLeverancier", f.IsLeverancier)
        Vink("ChkOnderaannemer", f.IsOnderaannemer)
        Vink("ChkAndere", f.IsAndere)
        Vink("ChkTransporteur", f.IsTransporteur)
        Tekst("TxtKlantnr", f.Klantnummer)
        Tekst("TxtLevnr", f.Leveranciersnummer)
        Tekst("TxtStraat", f.Straat)
        Tekst("TxtPostcode", f.Postcode)
        Tekst("TxtGemeente", f.Gemeente)
        ' The distance is written only when the distance field exists, i.e. when services were
        ' given.
        If _afstand IsNot Nothing Then _afstand.Km = f.Afstand
        Tekst("TxtTel1", f.Telefoon1)
        Tekst("TxtTel2", f.Telefoon2)
        Tekst("TxtGsm", f.Gsm)
        Tekst("TxtEmail", f.Email)
        Tekst("TxtWebsite", f.Website)
        Tekst("TxtBtw", f.Btw)
        Vink("ChkArchief", f.Gearchiveerd)
        Vink("ChkGeblokkeerd", f.Geblokkeerd)

        ' Keuzelijsten (gecodeerd)
        Keuzes("CmbLand", _lijsten.Landen, f.Land)
        Keuzes("CmbBtwType", _lijsten.BtwTypes, f.BtwType)
        ' The VAT code list depends on the country, so it is built by VulBtwCodes instead of
        ' Keuzes.
        VulBtwCodes(f.Land, f.BtwCode)
        Keuzes("CmbTaal", _lijsten.Talen, f.Taal)
        Keuzes("CmbTermijnKlant", _lijsten.Betalingstermijnen, f.BetalingstermijnKlant)
        Keuzes("CmbTermijnLev", _lijsten.Betalingstermijnen, f.BetalingstermijnLeverancier)

        ' Historiek onderaan de pagina
        Me.FindControl(Of TextBlock)("TxtHistoriek").Text =
            String.Join(Environment.NewLine,
                {If(f.AangemaaktOp IsNot Nothing,
                    VertaalFuncties.VtF($"Aangemaakt {f.AangemaaktOp:dd/MM/yyyy} door {f.AangemaaktDoor}"), ""),
                 If(f.GewijzigdOp IsNot Nothing,
                    VertaalFuncties.VtF($"Laatst gewijzigd {f.GewijzigdOp:dd/MM/yyyy HH:mm} door {f.GewijzigdDoor}"), "")}.
                Where(Function(x) x <> ""))
        Me.FindControl(Of TextBlock)("TxtNummerUitleg").IsVisible = True

        FindControl(Of Button)("BtnBewaar").IsEnabled = _magBewaren
        ' Disabling the scroll viewer locks every control inside it, leaving the form read-only
        ' without changing each field.
        FindControl(Of ScrollViewer)("Inhoud").IsEnabled = _magBewaren
        ToonNummers()
    End Sub

    ''' <summary>Het klantnummer wordt enkel getoond voor een klant en het leveranciersnummer enkel voor een leverancier — maar als er al een waarde staat, blijft de rij zichtbaar zodat een ingevuld nummer niet verborgen wordt.</summary>
    Private Sub ToonNummers()
        ' An undetermined check state counts as unchecked.
        Dim isKlant = FindControl(Of CheckBox)("ChkKlant").IsChecked.GetValueOrDefault()
        Dim isLeverancier = FindControl(Of CheckBox)("ChkLeverancier").IsChecked.GetValueOrDefault()
        FindControl(Of StackPanel)("PanelKlantnr").IsVisible =
            isKlant OrElse FindControl(Of TextBox)("TxtKlantnr").Text <> ""
        FindControl(Of StackPanel)("PanelLevnr").IsVisible =
            isLeverancier OrElse FindControl(Of TextBox)("TxtLevnr").Text <> ""
    End Sub

    ''' <summary> De ingevulde velden ophalen. </summary>
    Private Function Ingevuld() As RelatieFiche
        ' Id and GewijzigdOp come from the loaded record because no control holds them; each combo
        ' box passes the loaded value as a second argument, and the distance keeps the loaded
        ' value when there is no distance field.
        Return New RelatieFiche With {
            .Id = _fiche.Id, .GewijzigdOp = _fiche.GewijzigdOp,
            .Naam = Lees("TxtNaam"), .Titel = Lees("TxtTitel2"),
            .IsKlant = Gevinkt("ChkKlant"), .IsLeverancier = Gevinkt("ChkLeverancier"),
            .IsOnderaannemer = Gevinkt("ChkOnderaannemer"), .IsAndere = Gevinkt("ChkAndere"),
            .IsTransporteur = Gevinkt("ChkTransporteur"),
            .Klantnummer = Lees("TxtKlantnr"), .Leveranciersnummer = Lees("TxtLevnr"),
            .Straat = Lees("TxtStraat"), .Postcode = Lees("TxtPostcode"), .Gemeente = Lees("TxtGemeente"),
            .Land = Gekozen("CmbLand", _fiche.Land),
            .Afstand = If(_afstand Is Nothing, _fiche.Afstand, _afstand.Km),
            .Telefoon1 = Lees("TxtTel1"), .Telefoon2 = Lees("TxtTel2"), .Gsm = Lees("TxtGsm"),
            .Email = Lees("TxtEmail"), .Website = Lees("TxtWebsite"),
            .BtwType = Gekozen("CmbBtwType", _fiche.BtwType), .BtwCode = Gekozen("CmbBtwCode", _fiche.BtwCode),
            .Btw = Lees("TxtBtw"),
            .Taal = Gekozen("CmbTaal", _fiche.Taal),
            .BetalingstermijnKlant = Gekozen("CmbTermijnKlant", _fiche.BetalingstermijnKlant),
            .BetalingstermijnLeverancier = Gekozen("CmbTermijnLev", _fiche.BetalingstermijnLeverancier),
            .Gearchiveerd = Gevinkt("ChkArchief"), .Geblokkeerd = Gevinkt("ChkGeblokkeerd")}
    End Function

    ''' <summary>De landcode van het gekozen land in <c>CmbLand</c>, zonder spaties.</summary>
    Private Function GekozenLandcode() As String
        ' Returns an empty string when no country is selected or the selection is not a Keuze.
        Return If(TryCast(FindControl(Of ComboBox)("CmbLand").SelectedItem, Keuze)?.Code, "").Trim()
    End Function

    ''' <summary>Controleert het BTW-nummer en de combinatie van BTW-type en BTW-code, toont de fouten en geeft de eerste terug.</summary>
    Private Function ControleerBtw() As String
        ' Skipped before loading and while filling, returning no error.
        If _fiche Is Nothing OrElse _lijsten Is Nothing OrElse _vullen Then Return ""
        Dim btw = Lees("TxtBtw")
        ' The last argument is True only when the typed number differs from the stored one
        ' ignoring case, e.g. retyping the stored number in lower case counts as unchanged.
        Dim btwFout = RelatieRegels.BtwFout(Gekozen("CmbBtwType", _fiche.BtwType), btw,
                      Gekozen("CmbLand", _fiche.Land), GekozenLandcode(),
                      Not String.Equals(btw, _fiche.Btw, StringComparison.OrdinalIgnoreCase))
        With FindControl(Of TextBlock)("TxtBtwFout")
            .Text = btwFout
            .IsVisible = btwFout <> ""
        End With
        ' De BTW-code-combinatie
        Dim codeKeuze = TryCast(FindControl(Of ComboBox)("CmbBtwCode").SelectedItem, BtwCodeKeuze)
        ' The type's display text is passed along so the rule can name it; it is empty when
        ' nothing is selected.
        Dim btwTypeTekst = If(TryCast(FindControl(Of ComboBox)("CmbBtwType").SelectedItem, Keuze)?.Tekst, "")
        Dim combinatieFout = RelatieRegels.BtwCombinatieFout(Gekozen("CmbBtwType", _fiche.BtwType), btwTypeTekst, codeKeuze?.Percentage)
        With FindControl(Of TextBlock)("TxtBtwCodeFout")
            .Text = combinatieFout
            .IsVisible = combinatieFout <> ""
        End With
        ' A VAT number error takes precedence over a type and code mismatch.
        Return If(btwFout <> "", btwFout, combinatieFout) ' De eerste fout die gevonden is
    End Function

    ''' <summary>Vult de keuzelijst van de BTW-codes: de codes van het land van de relatie (of alle codes als het land er geen heeft), met de bewaarde code er altijd bij.</summary>
    Private Sub VulBtwCodes(land As Integer, waarde As Integer)
        ' Before the lists load the combo box is left untouched.
        If _lijsten Is Nothing Then Return
        Dim kandidaten = _lijsten.BtwCodes.Where(Function(x) x.Land = land).ToList
        ' A country with no codes of its own gets the full list.
        If kandidaten.Count = 0 Then kandidaten = _lijsten.BtwCodes.ToList
        Dim bewaarde = _lijsten.BtwCodes.FirstOrDefault(Function(x) x.Waarde = waarde)
        ' A stored code from another country is put first, so the selection below still finds it
        ' instead of clearing.
        If bewaarde IsNot Nothing AndAlso Not kandidaten.Contains(bewaarde) Then kandidaten.Insert(0, bewaarde)
        With FindControl(Of ComboBox)("CmbBtwCode")
            .ItemsSource = kandidaten
            .SelectedItem = kandidaten.FirstOrDefault(Function(x) x.Waarde = waarde)
        End With
    End Sub

    ''' <summary>De BTW-code van het land met dat percentage, of 0.</summary>
    Private Function CodeMetPercentage(land As Integer, pct As Double) As Integer
        If _lijsten Is Nothing Then Return 0
        ' Percentages are compared exactly, and the first matching code of that country wins; 0
        ' means none was found.
        Return If(_lijsten.BtwCodes.FirstOrDefault(Function(x) x.Land = land AndAlso
            x.Percentage = pct)?.Waarde, 0)
    End Function

    ''' <summary>Aanpassen van BTW-velden bij het wijzigen van een BTW-type.</summary>
    Private Sub BtwTypeGewijzigd()
        ' Same guards as ControleerBtw, so the handler does nothing while filling and before
        ' loading.
        If _fiche Is Nothing OrElse _lijsten Is Nothing OrElse _vullen Then Return
        Dim land = Gekozen("CmbLand", _fiche.Land)
        Dim pct = RelatieRegels.VastPercentage(Gekozen("CmbBtwType", _fiche.BtwType))
        Dim huidig = TryCast(FindControl(Of ComboBox)("CmbBtwCode").SelectedItem, BtwCodeKeuze)
        Dim nieuweCode = 0
        If pct IsNot Nothing Then
            ' Past het percentage van de gekozen code niet, zoek dan de code met het vaste percentage.
            If huidig Is Nothing OrElse Math.Abs(huidig.Percentage - pct.Value) > 0.001 Then
                nieuweCode = CodeMetPercentage(land, pct.Value)
            End If
        ElseIf huidig Is Nothing OrElse huidig.Percentage = 0 Then
            ' Zonder vast percentage: de standaard BTW-code, of een code van het land met hetzelfde percentage.
            Dim standaardCode = _lijsten.BtwCodes.FirstOrDefault(Function(b) b.Waarde = _lijsten.StandaardBtwCode)
            ' The default code is used only if it belongs to this country; otherwise the country's
            ' code with the default's percentage is sought, or 21 when no default code exists.
            nieuweCode = If(standaardCode IsNot Nothing AndAlso standaardCode.Land = land, standaardCode.Waarde,
                         CodeMetPercentage(land, If(standaardCode?.Percentage, 21)))
        End If
        ' When no code is found the list and selection stay as they were.
        If nieuweCode <> 0 Then Me.VulBtwCodes(land, nieuweCode)
        ControleerBtw()
    End Sub

    ''' <summary>Bij een ander land: de landcode in een leeg BTW-nummer zetten en de BTW-code naar dat land omzetten.</summary>
    Private Sub LandGewijzigd()
        If _fiche Is Nothing OrElse _vullen Then Return
        Dim btw = Lees("TxtBtw")
        Dim gewenst = GekozenLandcode()
        ' The country code is written only into a number shorter than three characters and only
        ' when the box lacks focus, so typing is never overwritten.
        If btw.Length < 3 AndAlso gewenst <> "" AndAlso Not FindControl(Of TextBox)("TxtBtw").IsFocused Then Tekst("TxtBtw", gewenst)
        Dim land = Gekozen("CmbLand", _fiche.Land)
        Dim huidig = TryCast(FindControl(Of ComboBox)("CmbBtwCode").SelectedItem, BtwCodeKeuze)
        If huidig IsNot Nothing AndAlso huidig.Land <> land Then
            ' A code of the old country is swapped for the new country's code with the same
            ' percentage; without one the old code is kept, and VulBtwCodes puts it at the top of
            ' the list.
            Dim nieuweCode = CodeMetPercentage(land, huidig.Percentage)
            Me.VulBtwCodes(land, If(nieuweCode <> 0, nieuweCode, huidig.Waarde))
        End If
        ' The check is rerun only when an error is already shown, so changing the country does not
        ' raise a new message.
        If FindControl(Of TextBlock)("TxtBtwFout").IsVisible Then ControleerBtw()
    End Sub

    ''' <summary>Kiest in de ComboBox <paramref name="naam"/> de keuze met <paramref name="waarde"/>.</summary>
    Private Sub Kies(naam As String, waarde As Integer)
        Dim cmb = FindControl(Of ComboBox)(naam)
        ' Works only when the items are Keuze values; if they are not, or no value matches, the
        ' current selection stays.
        Dim keuze = TryCast(cmb.ItemsSource, IEnumerable(Of Keuze))?.
                        FirstOrDefault(Function(k) k.Waarde = waarde)
        If keuze IsNot Nothing Then cmb.SelectedItem = keuze
    End Sub

    ''' <summary>
    ''' An empty text hides the card; the Fout class marks errors, and a non-empty message is
    ''' scrolled into view.
    ''' </summary>
    Private Sub Melding(tekst As String, Optional fout As Boolean = False)
        FindControl(Of TextBlock)("TxtMelding").Text = tekst
        With FindControl(Of Border)("KaartMelding")
            .IsVisible = tekst <> ""
            .Classes.Set("Fout", fout)
            If tekst <> "" Then .BringIntoView()
        End With
    End Sub

    Private Sub Tekst(naam As String, waarde As String)
        Velden.Zet(Me, naam, waarde)
    End Sub

    Private Function Lees(naam As String) As String
        Return Velden.Lees(Me, naam)
    End Function

    Private Sub Vink(naam As String, waarde As Boolean)
        ' Write and read by control name; an undetermined box reads as unchecked.
        Me.FindControl(Of CheckBox)(naam).IsChecked = waarde
    End Sub

    Private Function Gevinkt(naam As String) As Boolean
        Return Me.FindControl(Of CheckBox)(naam).IsChecked.GetValueOrDefault()
    End Function

End Class
