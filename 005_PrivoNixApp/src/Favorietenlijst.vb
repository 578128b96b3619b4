' Holds the signed-in user's favourites and recently opened screens in two module-wide lists,
' loads them from the store in d.Favorieten and writes them back after every change.
' ZorgGeladenAsync or LaadAsync fill the lists, and Favorieten and Recent then filter them through
' Mag. Mag uses ModuleVan to turn a favourite's kind into a module key and checks it against the
' modules d offers. Openen turns a favourite's Aard and key back into a screen, while VoorScherm
' builds a favourite from the screen being shown, and MaakPaneel draws both lists and rebuilds
' itself after each edit. Every edit of the favourites goes through BewaarAsync, which first
' notifies the Gewijzigd subscribers and then saves.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.VisualTree
Imports PrivoNix.Favorieten

''' <summary>
''' Favorietenlijst: jouw persoonlijke, zelf samengestelde sneltoetsen, plus de recent
''' geopende schermen. Naast gewone schermen kan ook een lijst scherm met de gekozen lijst,
''' een eigen weergave of een losse actie een favoriet worden. De favorieten zijn omhoog
''' en omlaag te verplaatsen.
''' </summary>
''' <remarks>
'''   Sleutels: lijst scherm: "lijst:{moduleSleutel}:{index van de lijst}", eigen weergave:
'''   "weergave:{moduleSleutel}:{schermSleutel}:{weergaveNaam}", losse actie: "actie:{sleutel}".
''' </remarks>
Public Module Favorietenlijst

    ' Voor welke diensten we geladen hebben, om per aanmelding maar eenmaal te laden
    Private _geladenVoor As Diensten

    ' De favorieten en de recent gebruikte schermen
    Private _favorieten As New List(Of Favoriet)

    ''' <summary>
    ''' Kept most recent first and capped at 40 entries, both by NoteerRecent and by the
    ''' RecentAsync(40) call in LaadAsync.
    ''' </summary>
    Private _recent As New List(Of Favoriet)

    ' Meldingen bij iedere wijziging
    Public ReadOnly Property Gewijzigd As New List(Of Action)

    ''' <summary>
    ''' Loops over a copy of Gewijzigd, so a handler that adds or removes handlers does not break
    ''' the loop. An exception in one handler is swallowed, so the remaining handlers still run.
    ''' </summary>
    Private Sub Meld()
        For Each Melding In Gewijzigd.ToList
            Try
                Melding.Invoke()
            Catch

            End Try
        Next
    End Sub

    ''' <summary>
    ''' De module waar een favoriet toe behoort. Leeg bij een onbekende aard.
    ''' </summary>
    Private Function ModuleVan(d As Diensten, f As Favoriet) As String
        ' The "module" kind strips the 7-character prefix "module:", so "module:Relaties" gives
        ' "Relaties". Every other known kind maps to a fixed module key, and an unknown kind gives
        ' "", which Mag treats as not allowed. The d parameter is not used here.
        Select Case f.Aard
            Case "module" : Return f.Sleutel.Substring(7)
            Case "relatie" : Return "Relaties"
            Case "project" : Return "Projecten"
            Case "factuur" : Return "Facturen"
            Case "order" : Return "Orderbevestigingen"
            Case "werkvoorbereiding" : Return "Werkvoorbereidingen"
            Case "werkbon" : Return "Werkbonnen"
            Case "leveringsbon" : Return "Leveringsbonnen"
            Case "offerte" : Return "Verkoopoffertes"
            Case "bestelbon" : Return "Bestelbonnen"
            Case "groteofferte" : Return "Offertes"
            Case "dossier" : Return "Dossiers"
            Case "contract" : Return "Onderhoud"
            Case "aankoopfactuur" : Return "Aankoopfacturen"
            Case "werknemer" : Return "Personeel"
            Case "dashboard" : Return "Dashboards"
            ' Een lijst- of weergave-favoriet hoort bij de module in haar sleutel.
            Case "lijst", "weergave"
                ' "lijst:Projecten:2" splits into {"lijst","Projecten","2"} and yields
                ' "Projecten". A key without a second part yields "", which hides the favourite.
                Dim Delen = f.Sleutel.Split(":"c)
                Return If(Delen.Length > 1, Delen(1), "")
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Of de aangemelde gebruiker de module mag zien waar deze favoriet toe behoort.
    ''' Bij een losse actie: of die actie bestaat.
    ''' </summary>
    Public Function Mag(d As Diensten, f As Favoriet) As Boolean
        ' With no signed-in user or no favourite, nothing is allowed.
        If d?.Gebruiker Is Nothing OrElse f Is Nothing Then Return False
        ' "actie:" is 6 characters, so "actie:Nieuwe werkbon" asks whether the action "Nieuwe
        ' werkbon" exists. No module rights are checked for actions.
        If f.Aard = "actie" Then Return AppZoeken.ActieBestaat(d, f.Sleutel.Substring(6))
        Dim [Module] As String = ModuleVan(d, f)
        If [Module] = "" Then Return False ' Een onbekend scherm: liever verbergen
        ' Compares module keys ignoring case. A missing Modules delegate gives an empty sequence,
        ' and so False.
        Return If(d.Modules?.Invoke(), Enumerable.Empty(Of IModule)()).Any(Function(x) String.Equals(x.Sleutel, [Module], StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' De favorieten waar de aangemelde gebruiker recht op heeft: wie geen Facturen
    ''' mag zien, mist ook zijn favoriet erin.
    ''' </summary>
    Public Function Favorieten(d As Diensten) As List(Of Favoriet)
        ' Returns a new filtered list in stored order. Favourites the user may not see stay in
        ' _favorieten and come back once the rights allow it.
        Return _favorieten.Where(Function(f) Mag(d, f)).ToList
    End Function

    ''' <summary>
    ''' De laatst gebruikte schermen, meest recent eerst, waar je toegang toe hebt.
    ''' </summary>
    Public Function Recent(d As Diensten) As List(Of Favoriet)
        Return _recent.Where(Function(f) Mag(d, f)).ToList
    End Function

    ''' <summary>
    ''' Is deze sleutel al een favoriet?
    ''' </summary>
    Public Function IsFavoriet(sleutel As String) As Boolean
        ' Exact, case-sensitive match on the whole key, checked against all stored favourites
        ' whatever the user's rights.
        Return _favorieten.Any(Function(f) f.Sleutel = sleutel)
    End Function

    ''' <summary>
    ''' Open een favoriet als een gewoon menu-item. Geeft False terug als er geen recht
    ''' op is of als het openen mislukt.
    ''' </summary>
    Public Function Openen(d As Diensten, f As Favoriet) As Boolean
        ' The rights check comes first, so a favourite that is no longer allowed never opens.
        If Not Mag(d, f) Then Return False
        ' Onderdelen splits on every colon, while Deel is everything after the first colon, colons
        ' included. For example, "factuur:1:F-100" gives Onderdelen {"factuur","1","F-100"} and
        ' Deel "1:F-100".
        Dim Onderdelen = f.Sleutel.Split(":"c)
        Dim Deel As String = If(Onderdelen.Length > 1, f.Sleutel.Substring(f.Sleutel.IndexOf(":"c) + 1), "")
        ' TryParse leaves k at 0 on failure, so any text that is not a number becomes 0.
        Dim GetInt As Func(Of String, Integer) = Function(s As String) As Integer
                                                     Dim k As Integer
                                                     Integer.TryParse(s, k)
                                                     Return k
                                                 End Function
        ' An exception from a view constructor or from navigation is logged and turned into False.
        Try
            Select Case f.Aard

                Case "module"
                    ' If ToonModule is Nothing, nothing opens but the function still returns True.
                    d.ToonModule?.Invoke(Deel)

                Case "actie"
                    ' Returns the action's own success instead of True.
                    Return AppZoeken.DoeActie(d, Deel)

                Case "relatie"
                    d.Ga(New RelatieFicheView(d, GetInt(Deel), "", ""))

                Case "project"
                    d.Ga(New ProjectFicheView(d, Deel, Nothing))

                Case "factuur"
                    If Onderdelen.Length < 3 Then Return False
                    ' Key form "factuur:{soort}:{nummer}". The kind is parsed and cast to
                    ' FactuurSoort, and the number is rejoined from index 2 so that colons in it
                    ' survive: "factuur:1:F:7" gives kind 1 and number "F:7".
                    d.Ga(VerkoopdocumentView.Factuur(d, String.Join(":", Onderdelen.Skip(2)), CType(GetInt(Onderdelen(1)), Documenten.FactuurSoort)))

                Case "order"
                    d.Ga(VerkoopdocumentView.Orderbevestiging(d, Deel))

                Case "werkvoorbereiding"
                    d.Ga(VerkoopdocumentView.Werkvoorbereiding(d, Deel))

                Case "werkbon"
                    d.Ga(VerkoopdocumentView.Werkbon(d, Deel))

                Case "leveringsbon"
                    d.Ga(VerkoopdocumentView.Leveringsbon(d, Deel))

                Case "offerte"
                    d.Ga(VerkoopdocumentView.Offerte(d, Deel))

                Case "bestelbon"
                    d.Ga(New BestelbonView(d, Deel, 0, ""))

                Case "groteofferte"
                    d.Ga(New OfferteView(d, Deel, False))

                Case "dossier"
                    d.Ga(New DossierView(d, Deel))

                Case "contract"
                    d.Ga(New OnderhoudFicheView(d, Deel, 0))

                Case "aankoopfactuur"
                    d.Ga(New AankoopfactuurView(d, GetInt(Deel)))

                Case "werknemer"
                    d.Ga(New WerknemerView(d, GetInt(Deel)))

                Case "dashboard"
                    ' Begin is set before the Dashboards module is shown, and this order is kept
                    ' on purpose.
                    DashboardsView.Begin = Deel
                    d.ToonModule?.Invoke("Dashboards")

                Case "lijst"
                    ' sleutel "lijst:{moduleSleutel}:{index van de lijst}"
                    '                           (1)                 (2)
                    If Onderdelen.Length < 3 Then Return False
                    ' The screen ToonModule returns must be an ILijstScherm. If it is not, the
                    ' Select is left and the result is still True.
                    Dim m = TryCast(d.ToonModule?.Invoke(Onderdelen(1)), ILijstScherm)
                    If m Is Nothing Then Exit Select
                    ' A non-numeric index parses to 0, which gives the first list.
                    m.ToonLijst(GetInt(Onderdelen(2)), "")

                Case "weergave"
                    ' sleutel "weergave:{moduleSleutel}:{schermSleutel}:{weergaveNaam}"
                    '                     (1)                (2)               (3)
                    If Onderdelen.Length < 4 Then Return False
                    ' The view name is rejoined from part 3 onward, so a name with colons
                    ' survives: "weergave:Werkbonnen:lijst:Open: mijn" gives "Open: mijn".
                    Dim WeergaveNaam As String = String.Join(":", Onderdelen.Skip(3))
                    ' The active view is set before the module is shown.
                    EigenWeergave.ZetActief(Onderdelen(2), WeergaveNaam)
                    ' Het tabblad pas kiezen nadat het scherm opgebouwd is
                    Dim Scherm = d.ToonModule?.Invoke(Onderdelen(1))
                    If Scherm Is Nothing Then Exit Select
                    ' Posting at Background priority runs KiesTab after the work already queued
                    ' for the new screen, so the tab can be found once it exists.
                    Avalonia.Threading.Dispatcher.UIThread.Post(Sub() KiesTab(Scherm, "Mijn weergave"),
                                                                Avalonia.Threading.DispatcherPriority.Background)

                Case Else
                    Return False

            End Select
        Catch ex As Exception
            Foutvanger.Schrijf(ex, "Favoriet openen")
            Return False
        End Try
        ' Reached by every handled kind except "actie", which returns its own result, and the
        ' early exits.
        Return True
    End Function

    ''' <summary>
    ''' Noteer dit scherm als laatst gebruikt (meest recente eerst, hooguit 40).
    ''' Hetzelfde scherm krijgt een verse tijd in plaats van een tweede plek.
    ''' </summary>
    Public Sub NoteerRecent(d As Diensten, f As Favoriet)
        ' Needs a store, a signed-in user and a non-empty key. Rights are not checked here; Recent
        ' filters them when reading.
        If d?.Favorieten Is Nothing OrElse d.Gebruiker Is Nothing OrElse f Is Nothing _
           OrElse f.Sleutel = "" Then Return
        ' Sets Laatst on the caller's own instance, and that same instance is stored.
        f.Laatst = Date.Now
        ' Removing the old entry before inserting keeps one place per key. Reopening B in [A,B,C]
        ' gives [B,A,C].
        _recent.RemoveAll(Function(x) x.Sleutel = f.Sleutel)
        _recent.Insert(0, f)
        ' With 41 entries, RemoveRange(40, 1) drops the oldest.
        If _recent.Count > 40 Then _recent.RemoveRange(40, _recent.Count - 40)
        ' Op de achtergrond bewaren; een fout daarbij wordt genegeerd
        Task.Run(Async Function()
                     Try
                         Await d.Favorieten.NoteerRecentAsync(f)
                     Catch
                     End Try
                 End Function)
    End Sub

    ''' <summary>
    ''' Maak een favoriet van het getoonde scherm: zijn eigen herkenning, anders de actieve
    ''' eigen weergave, de gekozen lijst of de module zelf.
    ''' </summary>
    Public Function VoorScherm(d As Diensten, scherm As Object, moduleSleutel As String) As Favoriet
        ' The order of preference is as follows. A screen with its own IHerkenbaar recognition
        ' wins. Without a module key there is no favourite. VoorModule gives the base favourite,
        ' returned as is when it is Nothing or when the screen is not a Control.
        Dim FavorietSchermZelf = TryCast(scherm, IHerkenbaar)?.Herkenning()
        If FavorietSchermZelf IsNot Nothing Then Return FavorietSchermZelf
        If String.IsNullOrEmpty(moduleSleutel) Then Return Nothing
        Dim Voorstel = VoorModule(d, moduleSleutel)
        Dim Scherm_ = TryCast(scherm, Control)
        If Voorstel Is Nothing OrElse Scherm_ Is Nothing Then Return Voorstel
        Dim Present As Func(Of EigenWeergave, Boolean) = Function(x) x.IsEffectivelyVisible
        ' Only the first visible EigenWeergave counts. A non-empty view name makes a view
        ' favourite, which comes before a list favourite.
        Dim SchermWeergave = Scherm_.GetVisualDescendants.OfType(Of EigenWeergave).FirstOrDefault(Present)
        If SchermWeergave IsNot Nothing AndAlso SchermWeergave.WeergaveNaam <> "" Then
            ' With module "Werkbonnen", screen key "lijst" and view "Open", this builds
            ' "weergave:Werkbonnen:lijst:Open", the form Openen parses.
            Return New Favoriet With {.Sleutel = $"weergave:{moduleSleutel}:{SchermWeergave.SchermSleutel}" _
                                                & $":{SchermWeergave.WeergaveNaam}",
                                      .Titel = Voorstel.Titel & " › " & Vt(SchermWeergave.WeergaveNaam),
                                      .Icoon = Voorstel.Icoon,
                                      .Soort = "Mijn weergave", .Onder = Voorstel.Onder}
        End If
        ' Ben je op het lijsttabblad? De gekozen lijst maakt de favoriet
        If TypeOf scherm Is ILijstScherm Then
            ' Only the first visible TabControl is looked at, and its selected tab must have the
            ' header "Lijst", either raw or as returned by Vt.
            Dim PresentTab As Func(Of TabControl, Boolean) = Function(x) x.IsEffectivelyVisible
            Dim SchermLijst = Scherm_.GetVisualDescendants.OfType(Of TabControl).FirstOrDefault(PresentTab)
            Dim Blad = TryCast(SchermLijst?.SelectedItem, TabItem)
            If Blad IsNot Nothing AndAlso
               (TabKop(Blad) = "Lijst" OrElse TabKop(Blad) = Vt("Lijst")) Then
                Dim CollectieSchermLijst = TryCast(Blad.Content, Control)
                ' The list picker is the first visible ComboBox with more than one item and a
                ' selection. A single-item combo is skipped.
                Dim IsLijstkeuze As Func(Of ComboBox, Boolean) = Function(x) x.IsEffectivelyVisible _
                                                                         AndAlso x.ItemCount > 1 _
                                                                         AndAlso x.SelectedIndex >= 0
                Dim Lijst = CollectieSchermLijst?.GetVisualDescendants.OfType(Of ComboBox).FirstOrDefault(IsLijstkeuze)
                If Lijst IsNot Nothing Then
                    ' The shown name is taken from Relaties.Keuze.Tekst when the item is of that
                    ' type, otherwise from ToString, and otherwise it is "".
                    Dim GekozenLijst As String = If(TryCast(Lijst.SelectedItem, Relaties.Keuze)?.Tekst,
                                                    If(Lijst.SelectedItem?.ToString, ""))
                    ' The key stores the position, not the name: the third list gives
                    ' "lijst:Projecten:2", and Openen restores it by that index. The name only
                    ' goes into the title.
                    Return New Favoriet With {.Sleutel = $"lijst:{moduleSleutel}:{Lijst.SelectedIndex}",
                                          .Titel = Voorstel.Titel & " › " & Vt(GekozenLijst),
                                          .Icoon = Voorstel.Icoon,
                                          .Soort = "Lijst", .Onder = Voorstel.Onder}
                End If
            End If
        End If
        ' Without a view or list choice, the plain module favourite is used.
        Return Voorstel
    End Function

    ' De koptekst van een tabblad als tekst
    Private Function TabKop(tab As TabItem) As String
        ' A header can be a string, a TextBlock or any other object, which falls back to ToString,
        ' or to "" when it is Nothing.
        If TypeOf tab.Header Is String Then Return CStr(tab.Header)
        Return If(TryCast(tab.Header, TextBlock)?.Text, If(tab.Header?.ToString, ""))
    End Function

    ' Selecteer het tabblad met deze koptekst op dit scherm
    Private Sub KiesTab(scherm As Control, kop As String)
        ' Walks every TabControl in visual order and selects the first tab whose header matches
        ' kop or Vt(kop), then stops. Nothing changes when no tab matches.
        For Each Tabs In scherm.GetVisualDescendants.OfType(Of TabControl)
            For Each Blad In Tabs.Items.OfType(Of TabItem)
                If TabKop(Blad) = kop OrElse TabKop(Blad) = Vt(kop) Then
                    Tabs.SelectedItem = Blad
                    Return
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' De favoriet voor een module; Nothing als de aangemelde gebruiker die module niet heeft.
    ''' </summary>
    Public Function VoorModule(d As Diensten, moduleSleutel As String) As Favoriet
        ' A case-sensitive match, unlike the ignore-case check in Mag. The key "module:" & Sleutel
        ' is the form that ModuleVan strips again.
        Dim Gevonden = If(d?.Modules?.Invoke(), Enumerable.Empty(Of IModule)()).FirstOrDefault(
                           Function(x) x.Sleutel = moduleSleutel)
        If Gevonden Is Nothing Then Return Nothing
        Return New Favoriet With {.Sleutel = "module:" & Gevonden.Sleutel,
                                  .Titel = Gevonden.Titel, .Icoon = Gevonden.Icoon,
                                  .Soort = "Scherm", .Onder = Gevonden.Groep}
    End Function

    ''' <summary>
    ''' Het ★ favorietenpaneel: je favorieten en de recent geopende schermen.
    ''' </summary>
    Public Function MaakPaneel(d As Diensten, sluit As Action) As Control
        ' The panel is rebuilt whole by Bouw. Every button awaits its change and then calls Bouw,
        ' so the shown rows always follow the current lists.
        Dim Paneel As StackPanel
        Paneel = New StackPanel With {.Spacing = 2, .Width = 440, .Margin = New Thickness(4)}
        ' A section header with an optional muted explanation line. An empty explanation adds no
        ' line.
        Dim Groep As Func(Of String, String, Control) = Function(tekst, uitleg) As Control
                                                            Dim Kop = New StackPanel With {.Spacing = 0,
                                                                      .Margin = New Thickness(6, 6, 6, 4)}
                                                            Kop.Children.Add(New TextBlock With {.Text = tekst,
                                                                     .FontWeight = FontWeight.SemiBold, .FontSize = 13})
                                                            If uitleg <> "" Then
                                                                Dim T = Kaart.CreateTextBlock(uitleg, "Muted")
                                                                T.FontSize = 11.5
                                                                T.TextWrapping = TextWrapping.Wrap
                                                                Kop.Children.Add(T)
                                                            End If
                                                            Return Kop
                                                        End Function
        ' Each row is a two-column grid: a full-width open button in column 0 and the given extra
        ' buttons in column 1.
        Dim Rij As Func(Of Favoriet, IEnumerable(Of Control), Control) =
            Function(f, knoppen) As Control
                Dim Raster = New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
                Dim Inhoud = New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10}
                Inhoud.Children.Add(Iconen.Maak(If(f.Icoon <> "", f.Icoon, "start"), 16, ""))
                Dim Teksten = New StackPanel With {.Spacing = 0}
                Teksten.Children.Add(New TextBlock With {.Text = f.Titel,
                                                         .TextTrimming = TextTrimming.CharacterEllipsis,
                                                         .MaxWidth = 300})
                ' Blank parts are dropped, so kind "Lijst" with group "Verkoop" shows "Lijst  ·
                ' Verkoop" after Vt, and kind alone shows just the kind.
                Dim Onderschrift = String.Join("  ·  ", {Vt(f.Soort), f.Onder}.Where(
                                                   Function(x) Not String.IsNullOrWhiteSpace(x)))
                If Onderschrift <> "" Then
                    Dim OnderschriftBlok = Kaart.CreateTextBlock(Onderschrift, "Muted")
                    OnderschriftBlok.FontSize = 11.5
                    OnderschriftBlok.TextTrimming = TextTrimming.CharacterEllipsis
                    OnderschriftBlok.MaxWidth = 300
                    Teksten.Children.Add(OnderschriftBlok)
                End If
                Inhoud.Children.Add(Teksten)
                Dim Open = New Button With {.Content = Inhoud,
                                            .HorizontalAlignment = HorizontalAlignment.Stretch,
                                            .HorizontalContentAlignment = HorizontalAlignment.Left,
                                            .Padding = New Thickness(8, 5)}
                Open.Classes.Add("Ghost")
                ' The panel is closed first and then the favourite opens. The Boolean result of
                ' Openen is ignored here.
                AddHandler Open.Click, Sub(s, e)
                                           sluit?.Invoke()
                                           Openen(d, f)
                                       End Sub
                Raster.Children.Add(Open)
                Dim Rechts = New StackPanel With {.Orientation = Orientation.Horizontal,
                                                  .VerticalAlignment = VerticalAlignment.Center}
                For Each Knop In knoppen
                    Rechts.Children.Add(Knop)
                Next
                Grid.SetColumn(Rechts, 1)
                Raster.Children.Add(Rechts)
                Return Raster
            End Function
        ' Builds a small ghost button with a tooltip that awaits the given action on each click.
        Dim Knopje = Function(tekst As String, tip As String, actie As Func(Of Task)) As Control
                         Dim Knop = New Button() With {
                             .Content = tekst, .Padding = New Thickness(7, 2), .MinWidth = 0, .FontSize = 13,
                             .VerticalAlignment = VerticalAlignment.Center}
                         Knop.Classes.Add("Ghost")
                         ToolTip.SetTip(Knop, Vt(tip))
                         AddHandler Knop.Click, Async Sub(s, e) Await actie()
                         Return Knop
                     End Function
        ' Declared as Nothing first, so the lambdas inside Bouw can call Bouw itself.
        Dim Bouw As Action = Nothing
        Bouw = Sub()
                   Paneel.Children.Clear()
                   Paneel.Children.Add(
                       Groep("★  " & Vt("Favorieten"),
                             Vt("Ctrl+Shift+D: het scherm waar je staat erbij, ook een lijst met filter of je" _
                                & " Mijn weergave. Ctrl+1 … Ctrl+9 opent de eerste negen." _
                                & " Ook met ☆ hieronder, of rechtsklik op een menu-item › Vastzetten" _
                                & " bovenaan.")))

                   ' Positions and Ctrl numbers count only the favourites this user may see.
                   Dim FavorietenMijn = Favorietenlijst.Favorieten(d)
                   If FavorietenMijn.Count = 0 Then
                       Dim Placeholder = Kaart.CreateTextBlock(Vt("Nog geen favorieten."), "Muted")
                       Placeholder.Margin = New Thickness(8, 2, 8, 6)
                       Paneel.Children.Add(Placeholder)
                   End If
                   For Each Item In FavorietenMijn
                       Dim Favoriet = Item
                       ' Only positions 1 to 9 get a "Ctrl+n" label; position 10 and later show an
                       ' empty label.
                       Dim Positie = FavorietenMijn.IndexOf(Favoriet) + 1
                       Dim Teller = New TextBlock With {
                           .Text = If(Positie <= 9, "Ctrl+" & Positie, ""),
                           .FontSize = 11, .Foreground = Thema.Borstel("#8A939C"),
                           .VerticalAlignment = VerticalAlignment.Center,
                           .Margin = New Thickness(0, 0, 6, 0), .MinWidth = 40}
                       ' Moving and removing work on the key in the full stored list, after which
                       ' the panel is rebuilt.
                       Paneel.Children.Add(Rij(Favoriet, {Teller,
                               Knopje("↑", "Hoger", Async Function()
                                                        Await VerplaatsAsync(d, Favoriet.Sleutel, -1)
                                                        Bouw()
                                                    End Function),
                               Knopje("↓", "Lager", Async Function()
                                                        Await VerplaatsAsync(d, Favoriet.Sleutel, 1)
                                                        Bouw()
                                                    End Function),
                               Knopje("✕", "Uit je favorieten",
                                      Async Function()
                                          Await VerwijderAsync(d, Favoriet.Sleutel)
                                          Bouw()
                                      End Function)}))
                   Next
                   Dim KnopToevoegen = New Button With {.Content = Vt("+  Actie als favoriet…"),
                                                        .Margin = New Thickness(4, 2, 0, 4),
                                                        .Padding = New Thickness(8, 3)}
                   KnopToevoegen.Classes.Add("Ghost")
                   ToolTip.SetTip(KnopToevoegen,
                                  Vt("Bv. Nieuwe werkbon, Bankafschriften inlezen, Werkbonnen te factureren:" _
                                    & " één klik van hieruit."))
                   ' The panel is rebuilt after the dialog, whether or not anything was added.
                   AddHandler KnopToevoegen.Click, Async Sub(s, e)
                                                       Await ActieKiezenAsync(d, Paneel)
                                                       Bouw()
                                                   End Sub
                   Paneel.Children.Add(KnopToevoegen)
                   Paneel.Children.Add(New Border With {.Height = 1, .Background = Thema.Borstel("#E3E7EC"),
                                                        .Margin = New Thickness(0, 4)})

                   Paneel.Children.Add(Groep("🕘  " & Vt("Recent"), ""))
                   ' Leaves out recents that are already favourites and shows at most 10 of the up
                   ' to 40 stored.
                   Dim RecenteNog = Favorietenlijst.Recent(d) _
                       .Where(Function(f) Not Favorietenlijst.IsFavoriet(f.Sleutel)).Take(10).ToList
                   If RecenteNog.Count = 0 Then
                       Dim Leeg = Kaart.CreateTextBlock(Vt("Wat je opent (documenten, klanten, projecten) komt hier vanzelf."), "Muted")
                       Leeg.Margin = New Thickness(8, 2, 8, 6)
                       Leeg.TextWrapping = TextWrapping.Wrap
                       Paneel.Children.Add(Leeg)
                   End If
                   For Each Item In RecenteNog
                       Dim Favoriet = Item
                       Paneel.Children.Add(Rij(Favoriet,
                              {Knopje("☆", "Bij je favorieten",
                                      Async Function()
                                          ' After adding, the rebuild moves the entry from Recent
                                          ' to the favourites, because IsFavoriet is now True.
                                          Await VoegToeAsync(d, Favoriet)
                                          Bouw()
                                      End Function)}))
                   Next
               End Sub
        Bouw()
        ' The height is capped at 640 with scrolling, and horizontal scrolling is off so rows keep
        ' the 440 width.
        Dim Schuif As New ScrollViewer With {.Content = Paneel, .MaxHeight = 640,
                                             .HorizontalScrollBarVisibility =
                                             Primitives.ScrollBarVisibility.Disabled}
        Return Schuif

    End Function

    ''' <summary>
    ''' Voeg een favoriet aan je persoonlijke verzameling toe, aan het slot. Geeft terug
    ''' of er iets is toegevoegd.
    ''' </summary>
    Public Async Function VoegToeAsync(d As Diensten, f As Favoriet) As Task(Of Boolean)
        ' A null favourite, an empty key or a key already present returns False without saving.
        ' Otherwise the favourite is appended at the end.
        If f Is Nothing OrElse f.Sleutel = "" OrElse IsFavoriet(f.Sleutel) Then Return False
        _favorieten.Add(f)
        Await BewaarAsync(d)
        Return True
    End Function

    ''' <summary>
    ''' Haal een favoriet uit je verzameling.
    ''' </summary>
    Public Async Function VerwijderAsync(d As Diensten, sleutel As String) As Task
        ' Removes every entry with this key, and saves even when none matched.
        _favorieten.RemoveAll(Function(x) x.Sleutel = sleutel)
        Await BewaarAsync(d)
    End Function

    ''' <summary>
    ''' Verplaats een favoriet een plaatsje omhoog (<paramref name="richting"/> -1) of
    ''' omlaag (1).
    ''' </summary>
    Public Async Function VerplaatsAsync(d As Diensten, sleutel As String, richting As Integer) As Task
        ' Moving C up in [A,B,C] gives Plaats 2 and Doel 1: removing C leaves [A,B], and inserting
        ' at 1 gives [A,C,B]. Moving A up gives Doel -1, and an unknown key gives Plaats -1; both
        ' return without saving.
        Dim Plaats = _favorieten.FindIndex(Function(x) x.Sleutel = sleutel)
        Dim Doel = Plaats + richting
        If Plaats < 0 OrElse Doel < 0 OrElse Doel >= _favorieten.Count Then Return
        Dim Favoriet = _favorieten(Plaats)
        _favorieten.RemoveAt(Plaats)
        _favorieten.Insert(Doel, Favoriet)
        Await BewaarAsync(d)
    End Function

    ''' <summary>
    ''' Wissel twee favorieten van plaats.
    ''' </summary>
    Public Async Function WisselAsync(d As Diensten, sleutelA As String, sleutelB As String) As Task
        Dim A = _favorieten.FindIndex(Function(x) x.Sleutel = sleutelA)
        Dim B = _favorieten.FindIndex(Function(x) x.Sleutel = sleutelB)
        ' Does nothing when either key is missing or both keys are the same favourite. Otherwise
        ' the two swap places in the list.
        If A < 0 OrElse B < 0 OrElse A = B Then Return
        Dim Favoriet = _favorieten(A)
        _favorieten(A) = _favorieten(B)
        _favorieten(B) = Favoriet
        Await BewaarAsync(d)
    End Function

    ''' <summary>
    ''' Meld de wijziging en bewaar de persoonlijke verzameling.
    ''' </summary>
    Private Async Function BewaarAsync(d As Diensten) As Task
        ' Subscribers are notified before saving, so they see the change even if saving fails. Any
        ' failure while saving, including a missing store, is logged and not passed on.
        Meld()
        Try
            Await d.Favorieten.BewaarFavorietenAsync(_favorieten)
        Catch ex As Exception
            Foutvanger.Schrijf(ex, "Favorieten bewaren")
        End Try
    End Function

    ''' <summary>
    ''' Laat de aangemelde gebruiker een of meer acties kiezen en zet ze bij de favorieten.
    ''' </summary>
    Private Async Function ActieKiezenAsync(d As Diensten, waar As Control) As Task
        Dim Lijst As ListBox
        ' In each tuple, Item1 serves as key suffix and title, Item2 as icon and Item3 as
        ' subtitle. Actions that are already favourites are left out, and with none left no dialog
        ' opens.
        Dim Acties = AppZoeken.BeschikbareActies(d)
        Dim KiesBare = Acties.Where(Function(a) Not Favorietenlijst.IsFavoriet($"actie:{a.Item1}")).ToList
        If KiesBare.Count = 0 Then Return
        ' The items are built in the same order as KiesBare, so a selected index maps straight
        ' back to its action.
        Lijst = New ListBox() With {
            .ItemsSource = KiesBare.Select(Function(a) Vt(a.Item1) &
                                          If(a.Item3 <> "", "  —  " & Vt(a.Item3), "")).ToList,
            .Height = 360, .SelectionMode = SelectionMode.Multiple Or SelectionMode.Toggle}
        Dim Tip = Kaart.CreateTextBlock(Vt("Kies een of meer acties: ze komen bij je favorieten " _
                             & "(★ bovenaan en Ctrl+K)."), "Muted")
        Tip.TextWrapping = TextWrapping.Wrap
        Dim Inhoud = New StackPanel() With {.Spacing = 8}
        Inhoud.Children.Add(Tip)
        Inhoud.Children.Add(Lijst)
        ' The dialog's result is the index of the pressed button, and only 1, "Toevoegen", goes
        ' on.
        If Await Dialoog.ToonAsync(waar, Vt("Actie als favoriet"), Inhoud, 520,
                                   {Vt("Annuleren"), Vt("Toevoegen")}) <> 1 Then Return
        ' Each chosen action is added through VoegToeAsync, so every addition saves on its own.
        For Each Index In Lijst.Selection.SelectedIndexes.ToList
            Dim Kiesbaar = KiesBare(Index)
            Dim NieuweFavoriet As New Favoriet With {.Sleutel = "actie:" & Kiesbaar.Item1,
                                              .Titel = Vt(Kiesbaar.Item1), .Icoon = Kiesbaar.Item2,
                                              .Soort = "Actie", .Onder = Vt(Kiesbaar.Item3)}
            Await VoegToeAsync(d, NieuweFavoriet)
        Next
    End Function

    ''' <summary>
    ''' Zorg dat de verzameling voor deze diensten geladen is, eenmalig per aanmelding.
    ''' </summary>
    Public Async Function ZorgGeladenAsync(d As Diensten) As Task
        If d Is Nothing OrElse d.Gebruiker Is Nothing OrElse d.Favorieten Is Nothing Then Return
        ' Compares by reference, so a new Diensten object from a new sign-in triggers a reload and
        ' the same object does not.
        If _geladenVoor Is d Then Return
        Await LaadAsync(d)
    End Function

    Public Async Function LaadAsync(d As Diensten) As Task
        ' Always reloads. _geladenVoor is set only after both loads succeed, so a failure makes
        ' the next ZorgGeladenAsync try again. Meld runs even after a failure.
        If d IsNot Nothing AndAlso d.Gebruiker IsNot Nothing AndAlso d.Favorieten IsNot Nothing Then
            Try
                _favorieten = Await d.Favorieten.FavorietenAsync()
                ' Loads at most 40 recents, the same cap NoteerRecent keeps.
                _recent = Await d.Favorieten.RecentAsync(40)
                _geladenVoor = d
            Catch ex As Exception
                Foutvanger.Schrijf(ex, "Favorieten laden")
            End Try
            Meld()
        End If
    End Function

End Module
