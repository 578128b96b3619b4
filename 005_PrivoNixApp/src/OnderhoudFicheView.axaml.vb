' Builds the detail screen for one maintenance contract from the shared _contract object: a header
' row with title, state badge, an unsaved marker, a subtitle and action buttons, then a scrollable
' stack of cards whose input controls are created from the contract's current values. BouwAsync
' awaits KlantKaartAsync for the customer card, hands every input field to _stappen, and queues
' the loaded-contract step on the UI dispatcher so it runs after the new controls exist.
' AndereKlantAsync switches customer by fetching the new relation's data, copying the on-screen
' edits back into _contract, overwriting the customer fields and rebuilding the whole screen.
Option Strict On
Option Explicit On
Option Infer On

Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Afdrukken
Imports PrivoNix.Data
Imports PrivoNix.Offerte
Imports PrivoNix.Onderhoud
Imports PrivoNix.Relaties

Partial Public Class OnderhoudFicheView
    Inherits UserControl

    '==================================================================================================
    '== Opbouw en bewaren
    '==================================================================================================

    Private Async Function BouwAsync() As Task
        ' The flags are set before any control is created, so the rebuild starts from an unchanged
        ' state; this method does not reset _vullen again itself.
        _vullen = True : _stappen.Uit() : _gewijzigd = False
        Dim contract = _contract
        Dim kop As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10}
        kop.Children.Add(Kaart.CreateTextBlock(If(contract.Nieuw, "Nieuw onderhoudscontract", VtF($"Onderhoudscontract {contract.Id}")), "PageTitle"))
        If Not contract.Nieuw Then kop.Children.Add(Midden(Kaart.Badge(Toestand())))
        ' Only a new contract starts with the unsaved marker visible; for an existing one it stays
        ' hidden until something is changed.
        _nietBewaard = Kaart.CreateTextBlock("Niet bewaard", "Muted") : _nietBewaard.Foreground = Thema.Borstel("#C05621") : _nietBewaard.VerticalAlignment = VerticalAlignment.Center : _nietBewaard.IsVisible = contract.Nieuw
        kop.Children.Add(_nietBewaard)
        ' Each entry is either text or an empty string, and empty entries are dropped at the join.
        ' For example, name "Janssens" with no customer number on a new contract gives "Janssens ·
        ' Gemeente · het nummer volgt bij het eerste bewaren".
        Dim delen As String() = {contract.Naam & If(contract.Klantnummer <> "", $" ({contract.Klantnummer})", ""), contract.Gemeente, If(contract.Nieuw, Vt("het nummer volgt bij het eerste bewaren"), If(contract.AangemaaktDoor <> "", Vt("door ") & contract.AangemaaktDoor, "")), If(contract.IdCloud <> "", $"TALTENIX Cloud {contract.IdCloud}", ""), If(Not _mag, Vt("enkel lezen (rechten in TALTENIX)"), "")}
        Dim ondertitel = Kaart.CreateTextBlock(String.Join(" · ", delen.Where(Function(x) x <> "")), "PageSubtitle") : ondertitel.TextWrapping = TextWrapping.Wrap
        Dim koppen As New StackPanel With {.Spacing = 3}
        koppen.Children.Add(kop) : koppen.Children.Add(ondertitel)
        Dim actieLinks As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .VerticalAlignment = VerticalAlignment.Top}
        Dim fiche = New Button With {.Content = "Klantfiche"} : fiche.Classes.Add("Secondary") : AddHandler fiche.Click, AddressOf OpenRelatie : actieLinks.Children.Add(fiche)
        If contract.ProjectId <> "" Then
            Dim proj = New Button With {.Content = "Project"} : proj.Classes.Add("Secondary") : AddHandler proj.Click, AddressOf OpenProject : actieLinks.Children.Add(proj)
        End If
        ' The save button is always created, so _bewaar is never Nothing, but it is only shown
        ' when _mag allows editing.
        _bewaar = New Button With {.Content = "Bewaren", .IsVisible = _mag} : _bewaar.Classes.Add("Primary") : ToolTip.SetTip(_bewaar, "Bewaren (Ctrl+S)") : AddHandler _bewaar.Click, AddressOf OnBewaarClick
        If _mag Then actieLinks.Children.Add(_stappen.Knoppen())
        actieLinks.Children.Add(_bewaar)
        Dim kopGrid As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto"), .Margin = New Thickness(0, 0, 0, 10)}
        ' The back button gets no column setting, so it lands in column 0 (Auto), left of the
        ' titles in the star column.
        kopGrid.Children.Add(TerugKnop()) : Grid.SetColumn(koppen, 1) : kopGrid.Children.Add(koppen) : Grid.SetColumn(actieLinks, 2) : kopGrid.Children.Add(actieLinks)

        Dim inhoud As New StackPanel With {.Spacing = 12}
        ' The message frame is a field reused across rebuilds, so it goes through Kaart.Detach
        ' before it is added to the new panel.
        _meldingKader.Margin = New Thickness(0) : inhoud.Children.Add(Kaart.Detach(_meldingKader))
        Dim kaarten = inhoud.Children
        ' KlantKaartAsync is awaited first because it assigns _adres, the contact fields and the
        ' VAT fields that are registered with _stappen later in this method.
        kaarten.Add(Naast(Await KlantKaartAsync(), ContractKaart()))
        kaarten.Add(Naast(FacturatieKaart(), BeurtenKaart()))
        kaarten.Add(ToestandKaart())
        ' Calendars are only added once the contract has been saved.
        If Not contract.Nieuw Then kaarten.Add(Kalenders())

        Dim scherm As New Grid With {.RowDefinitions = New RowDefinitions("Auto,*")}
        scherm.Children.Add(kopGrid)
        Dim scroll As New ScrollViewer With {.Content = inhoud, .Padding = New Thickness(0, 0, 14, 0)} : Grid.SetRow(scroll, 1) : scherm.Children.Add(scroll)
        Content = scherm

        ' This must come after all cards are built, because the card methods are what assign these
        ' fields; an earlier call would pass the previous build's controls or Nothing.
        _stappen.Velden(_adres, _contactNaam, _contactEmail, _contactGsm, _btwCode, _btwType, _type, _soort, _status, _datum, _omschrijving, _installatie, _medewerker1, _medewerker2, _startFacturatie, _facturenPerJaar, _bedrag, _factuurOmschrijving, _eenheid, _rekening, _metNummer, _metDatum, _metPeriode, _indexeren, _startUitvoering, _beurtenPerJaar, _duurtijd, _route, _afstand, _actief, _geblokkeerd, _statistiek, _opgezegd, _reden)

        Dim geladen As New BouwContext With {.Contract = contract, .Owner = Me}
        ' Background priority lets the new content be attached before the contract values are
        ' applied.
        Dispatcher.UIThread.Post(AddressOf geladen.ApplyLoadedContract, DispatcherPriority.Background)
    End Function

    Private Async Function KlantKaartAsync() As Task(Of Control)
        Dim contract = _contract
        Dim delen As String() = {contract.Naam, contract.Straat, (contract.Postcode & " " & contract.Gemeente).Trim(), contract.Btw}
        _klantNaam = Kaart.CreateTextBlock(String.Join(" · ", delen.Where(Function(x) x <> "")), "")
        _klantNaam.TextWrapping = TextWrapping.Wrap
        _klantNaam.FontWeight = FontWeight.SemiBold
        Dim klant As New StackPanel With {.Spacing = 6}
        klant.Children.Add(_klantNaam)
        If _mag Then
            Dim zoeker = KlantZoeker("Andere klant…")
            AddHandler zoeker.Gekozen, AddressOf OnAndereKlantGekozen
            klant.Children.Add(zoeker)
        End If
        ' Value 0 stands for the customer's own address; AndereKlantAsync resets the contract to
        ' this same value.
        Dim keuzes As New List(Of Keuze) From {New Keuze With {.Waarde = 0, .Tekst = Vt("Adres van de klant")}}
        ' If loading the delivery addresses throws, the error is swallowed and the list keeps only
        ' the customer-address option, so the screen still builds.
        Try
            _afleveradressen = Await _diensten.Leveringsbonnen.AfleveradressenAsync(contract.RelatieId)
            keuzes.AddRange(_afleveradressen.Select(AddressOf FieldFactory.Instance.ToChoice))
        Catch ex As Exception
        End Try
        _adres = Keuzevak(keuzes, contract.LeveringsadresVolgnr, Nothing)
        ToolTip.SetTip(_adres, "Het installatieadres (projectadres op het contract en de werkbonnen). Wordt bij het bewaren opnieuw samengesteld.")
        ' Line breaks and commas are treated alike, and empty pieces are trimmed away, so
        ' "Kerkstraat 1\r\n2000 Gent," shows as "Kerkstraat 1, 2000 Gent".
        _projectadres = Kaart.CreateTextBlock(String.Join(", ", contract.Projectadres.Split({vbCr, vbLf, ","}, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries)), "Muted")
        _projectadres.TextWrapping = TextWrapping.Wrap
        _contactNaam = Tekstvak(contract.ContactNaam, False)
        _contactEmail = Tekstvak(contract.ContactEmail, False)
        _contactGsm = Tekstvak(contract.ContactGsm, False)
        _btwCode = Keuzevak(_keuzes.BtwCodes, contract.BtwCode, Nothing)
        _btwType = Keuzevak(_keuzes.BtwTypes, contract.BtwType, Nothing)
        Dim installatieAdres As New StackPanel With {.Spacing = 4}
        installatieAdres.Children.Add(_adres) : installatieAdres.Children.Add(_projectadres)
        ' Each row is a label, its control and a flag; the customer and installation-address rows
        ' are the only ones passed True.
        Return Kaartje("Klant en installatie", 3, New (String, Control, Boolean)() {
            ("Klant", klant, True),
            ("Installatieadres", installatieAdres, True),
            ("Contact ter plaatse", _contactNaam, False),
            ("E-mail", _contactEmail, False),
            ("Gsm", _contactGsm, False),
            ("Btw-tarief", _btwCode, False),
            ("Btw-type", _btwType, False)})
    End Function

    Private Async Function AndereKlantAsync(relatieId As Integer) As Task
        ' The new relation is fetched before anything is changed, so if this call fails the
        ' contract and the screen stay as they were.
        Dim nieuw As Onderhoudscontract = Await _diensten.Onderhoud.NieuwAsync(relatieId)
        ' BouwAsync recreates every input from _contract, so unsaved edits must be copied back
        ' first or they are lost; the new customer's data below then goes over them.
        LeesVelden()
        _contract.RelatieId = nieuw.RelatieId
        _contract.Klantnummer = nieuw.Klantnummer
        _contract.Naam = nieuw.Naam
        _contract.Straat = nieuw.Straat
        _contract.Postcode = nieuw.Postcode
        _contract.Gemeente = nieuw.Gemeente
        _contract.Land = nieuw.Land
        _contract.Telefoon = nieuw.Telefoon
        _contract.Taal = nieuw.Taal
        _contract.Btw = nieuw.Btw
        _contract.BtwType = nieuw.BtwType
        ' The old delivery address number belonged to the previous customer, so the choice falls
        ' back to the customer's own address.
        _contract.LeveringsadresVolgnr = 0
        Await BouwAsync()
        ' OnChanged is queued after the rebuild, behind the loaded-contract step that BouwAsync
        ' queued at the same priority, so the customer switch still leaves the form marked as
        ' changed.
        Dispatcher.UIThread.Post(AddressOf OnChanged, DispatcherPriority.Background)
    End Function

End Class
