' Shows and edits one employee record, rebuilding its whole view from freshly loaded data each
' time. The constructor checks write access and posts LaadAsync to the UI thread. LaadAsync loads
' choice lists, rights, the record, an overview and the leave balance, then Bouw builds the
' header, the cards and the tabs. Field edits reach VeldGewijzigd, which refreshes derived fields,
' posts a postcode lookup and compares a sorted snapshot with the one taken after the last load to
' set _gewijzigd. Saving and switching the active state both end by calling LaadAsync again, which
' renews the view and the snapshot.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Aanmelding
Imports PrivoNix.Gebruikers
''' <summary>
''' Fiche van één werknemer. De titel toont het nummer, de functie, de afdeling, de anciënniteit
''' en de foto. Kaartjes tonen de uren, het verlof, de open werkbonnen, de laatste werkdag en de
''' medische keuring. De velden staan per sectie in tabbladen, met een apart tabblad voor de
''' bestanden. Passief zetten vraagt eerst een bevestiging.
''' </summary>
Public Class WerknemerView
    Inherits UserControl

    Private ReadOnly _diensten As Diensten

    ''' <summary>
    ''' Zero means a new employee that is not yet saved; BewaarAsync replaces it with the id the
    ''' save returns.
    ''' </summary>
    Private _id As Integer
    Private _fiche As PrivoNix.Beheer.BeheerFiche
    Private _velden As Fichevelden
    ''' <summary>
    ''' True while there are unsaved edits, and always true for a new record.
    ''' </summary>
    Private _gewijzigd As Boolean
    ''' <summary>
    ''' Filled by LaadAsync. _magPrijzen shows the Prijzen tab and goes along with each save;
    ''' _magPassief allows the active switch.
    ''' </summary>
    Private _magPrijzen, _magPassief As Boolean

    ''' <summary>
    ''' Fixed for the control's lifetime: a new record needs Schrijven and an existing one needs
    ''' Bewerken. Without it the save button is hidden and the fields are built read-only.
    ''' </summary>
    Private ReadOnly _mag As Boolean

    ''' <summary>
    ''' These controls outlive each rebuild, because Bouw only replaces the content of _inhoud, so
    ''' the message text and the button state carry over a reload.
    ''' </summary>
    Private ReadOnly _inhoud As New ContentControl
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private ReadOnly _bewaar As Button = New Button With {.Content = "Bewaren"}
    ''' <summary>
    ''' Index of the selected tab, kept across reloads so a save or refresh stays on the same tab.
    ''' </summary>
    Private _tab As Integer
    ''' <summary>
    ''' Snapshot of the values after the last load. It stays Nothing until the background post in
    ''' LaadAsync runs, so edits raised while building never set _gewijzigd.
    ''' </summary>
    Private _bewaard As String
    ''' <summary>
    ''' Bitmap currently shown in the header, kept so the next rebuild can dispose it.
    ''' </summary>
    Private _foto As Avalonia.Media.Imaging.Bitmap

    Public Sub New(diensten As Diensten, id As Integer)
        _diensten = diensten : _id = id
        _mag = _diensten.Mag(TaltenixMenu.Personeel, If(id = 0, Toegang.Schrijven, Toegang.Bewerken))
        _bewaar.Classes.Add("Primary") : _bewaar.IsVisible = _mag
        AddHandler _bewaar.Click, Async Sub(s, e) Await BewaarAsync()
        Me.Content = _inhoud
        _inhoud.Content = Kaart.CreateTextBlock("Laden…", "Muted")
        ' The constructor returns with the placeholder text; loading runs later on the UI thread.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    ''' <summary>
    ''' Bouw clamps this to the number of tabs actually present.
    ''' </summary>
    Public WriteOnly Property StartTab As Integer
        Set(waarde As Integer)
            _tab = waarde
        End Set
    End Property

    ''' <summary>
    ''' The snapshot sorts the keys, so dictionary order never matters. Keys starting with
    ''' "_taltenix_" are left out, so they never count as a change. Example:
    ''' "city=Gent|name=An|zipcode=9000".
    ''' </summary>
    Private Function Momentopname() As String
        Return String.Join("|", _fiche.Waarden _
            .Where(Function(kv) Not kv.Key.StartsWith("_taltenix_")) _
            .OrderBy(Function(kv) kv.Key) _
            .Select(Function(kv) kv.Key & "=" & Vergelijkbaar(kv.Value)))
    End Function

    ''' <summary>
    ''' Normalises a value so equal values give equal text: dates are cut to the day, booleans
    ''' become 1 or 0, strings are trimmed, and numbers use invariant form with at most four
    ''' decimals, so 12.50 gives "12.5" and 3 and 3.0 both give "3".
    ''' </summary>
    Private Shared Function Vergelijkbaar(v As Object) As String
        If v Is Nothing Then
            Return ""
        ElseIf TypeOf v Is Date Then
            Return CDate(v).ToString("yyyy-MM-dd")
        ElseIf TypeOf v Is Boolean Then
            Return If(CBool(v), "1", "0")
        ElseIf TypeOf v Is String Then
            Return CStr(v).Trim()
        Else
            Return Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture).ToString("0.####", Globalization.CultureInfo.InvariantCulture)
        End If
    End Function

    Private Function Anciënniteit() As String
        Dim indienst = _fiche.Waarden.GetValueOrDefault("in_dienst")
        ' New records and records without a Date start value get no seniority text at all.
        If Not TypeOf indienst Is Date OrElse _id = 0 Then Return ""
        Dim sinds = CDate(indienst)
        ' Full years: subtract one when this year's anniversary of the start date has not yet
        ' come. For a start of 15/09/2015, on 01/03/2025 this gives 2025 - 2015 - 1 = 9.
        Dim jaar = Date.Today.Year - sinds.Year - If(Date.Today < sinds.Date.AddYears(Date.Today.Year - sinds.Year), 1, 0)
        ' Years are only added from one up; a start on 01/03/2025 seen on 10/09/2025 gives 0, so
        ' only the date shows.
        Return VtF($"in dienst sinds {sinds:dd/MM/yyyy}") & If(jaar >= 1, VtF($" ({jaar} jaar)"), "")
    End Function

    Private Function Foto() As Control
        ' Each rebuild releases the previous bitmap before a new one can replace it.
        _foto?.Dispose() : _foto = Nothing
        Dim pad = _fiche.Tekst("picture")
        Try
            ' An empty path, a missing file or any error while decoding yields Nothing, and the
            ' header is then built without a photo.
            If pad = "" OrElse Not System.IO.File.Exists(pad) Then Return Nothing
            Dim b As New Avalonia.Media.Imaging.Bitmap(pad)
            _foto = b
            Dim kader As New Border With {.Width = 64, .Height = 64, .CornerRadius = New CornerRadius(32), .ClipToBounds = True}
            kader.Child = New Image With {.Source = b, .Stretch = Avalonia.Media.Stretch.UniformToFill}
            Return kader
        Catch
            Return Nothing
        End Try
    End Function

    Private Async Function LaadAsync() As Task
        Try
            Dim keuze = Await _diensten.Personeel.KeuzelijstenAsync

            ' Rechten op de personeelsfiches: prijzen en passief zetten.
            Dim gebruiker = _diensten.Gebruiker
            ' Without a logged-in user both rights are false, and only the administrator flag can
            ' still grant nothing more.
            Dim rechten = If(gebruiker Is Nothing, (False, False), Await _diensten.Personeel.RechtenAsync(gebruiker.Id))
            ' Waar de kostprijzen verborgen zijn, blijven ook de prijzen hier weg.
            _magPrijzen = ((gebruiker IsNot Nothing AndAlso gebruiker.IsAdministrator) OrElse rechten.Item1) AndAlso Not _diensten.KostprijzenVerborgen
            _magPassief = (gebruiker IsNot Nothing AndAlso gebruiker.IsAdministrator) OrElse rechten.Item2

            ' For id 0 a blank record comes back instead of a stored one.
            _fiche = If(_id = 0, Await _diensten.Personeel.NieuwAsync, Await _diensten.Personeel.HaalAsync(_id))
            ' A record that is no longer found replaces the whole view with a message.
            If _fiche Is Nothing Then _inhoud.Content = Kaart.CreateTextBlock("Deze werknemer bestaat niet (meer).", "Muted") : Exit Function
            _velden = New Fichevelden(_fiche, keuze)
            ' A new Fichevelden is made on every load, so the handler is attached to that fresh
            ' instance each time.
            AddHandler _velden.Gewijzigd, AddressOf VeldGewijzigd

            Dim o As PrivoNix.Personeel.WerknemerOverzicht = Nothing
            If _id <> 0 Then o = Await _diensten.Personeel.OverzichtAsync(_id)

            ' Verlofsaldo voor het kaartje.
            Dim verlof As Double? = Nothing
            ' Sums Rest over every leave type for this employee with a positive Recht this year;
            ' two types with 16 and 7.5 left give 23.5. With none, the value stays Nothing and the
            ' card shows a dash.
            If _id <> 0 Then
                Try
                    Dim jaar = Await _diensten.Verlof.VerlofJaarAsync(Date.Today.Year)
                    Dim saldi = jaar.Saldi.Where(Function(s) s.MedewerkerId = _id AndAlso s.Recht > 0).ToList
                    If saldi.Count > 0 Then verlof = saldi.Sum(Function(s) s.Rest)
                Catch
                    ' Verlof is bijkomstig; zonder toont het kaartje een streepje.
                End Try
            End If

            ' The snapshot is cleared before building so field events raised by Bouw are ignored,
            ' and a new record counts as changed from the start.
            _bewaard = Nothing : Bouw(o, verlof) : _gewijzigd = (_id = 0)
            ' Taken at Background priority, so work already queued on the UI thread, including
            ' anything posted while Bouw ran, runs before the baseline is fixed.
            Dispatcher.UIThread.Post(Sub() _bewaard = Momentopname(), DispatcherPriority.Background)
        Catch ex As Exception
            ' Any load failure replaces the whole view with the message, including a reload after
            ' a save.
            _inhoud.Content = Kaart.CreateTextBlock(Vt("Laden lukte niet: ") & ex.Message, "Muted")
        End Try
    End Function

    ' Vult de gemeente bij de postcode in wanneer de huidige gemeente er niet bij past en
    ' ze leeg is of de postcode maar één gemeente heeft.
    Private Async Function GemeenteBijPostcodeAsync() As Task
        If _fiche Is Nothing OrElse _velden Is Nothing Then Exit Function
        Dim postcode = _fiche.Tekst("zipcode").Trim
        Dim land = CInt(_fiche.Getal("country"))
        ' A lookup needs at least four characters and a country.
        If postcode.Length < 4 OrElse land = 0 Then Exit Function
        Dim matches As List(Of PrivoNix.Relaties.PostcodeGemeente)
        Try
            matches = Await _diensten.Relaties.PostcodesAsync(land, postcode, "")
        Catch
            Exit Function
        End Try
        ' The postcode is read again after the await; if the user changed it meanwhile, the stale
        ' result is dropped.
        Dim huidig = _fiche.Tekst("zipcode").Trim
        If matches.Count = 0 OrElse huidig <> postcode Then Exit Function
        Dim gemeente = _fiche.Tekst("city").Trim
        If matches.Any(Function(g) String.Equals(g.Gemeente, gemeente, StringComparison.OrdinalIgnoreCase)) Then Exit Function
        ' With one match and city "" the city is filled; with two matches a non-empty city that
        ' fits neither is kept, and an empty city gets the first match.
        If matches.Count > 1 AndAlso gemeente <> "" Then Exit Function
        _fiche.Waarden("city") = matches(0).Gemeente
        _velden.Toon(PrivoNix.Personeel.PersoneelVelden.Veld("city"))
    End Function

    Private Async Function BewaarAsync() As Task
        ' Disabling the button blocks a second save while one runs; Finally enables it again on
        ' every path.
        _bewaar.IsEnabled = False
        Try
            Dim res = Await _diensten.Personeel.BewaarAsync(_fiche, _magPrijzen)
            ' A save error leaves the user's edits on screen, because no reload follows.
            If res.Fout <> "" Then _melding.Text = res.Fout : Exit Function
            ' Adopting the returned id turns a new record into a stored one, and the reload renews
            ' the snapshot, so _gewijzigd becomes false.
            _id = res.Id
            Await LaadAsync()
            _melding.Text = VtF($"Bewaard om {Date.Now:HH:mm}.")
        Catch ex As Exception
            _melding.Text = Vt("Bewaren lukte niet: ") & ex.Message
        Finally
            _bewaar.IsEnabled = True
        End Try
    End Function

    Private Async Function WisselActiefAsync(actief As Boolean) As Task
        ' Refused while edits are open, because the reload after the switch would throw them away.
        If _gewijzigd Then _melding.Text = "Bewaar eerst je wijzigingen." : Exit Function
        If Not actief Then
            Dim antw = Await Dialoog.VraagAsync(Me, VtF($"{_fiche.Tekst("name")} passief zetten?"),
                "Hij verdwijnt uit de lijsten, de planning en de keuzes bij uren en werkbonnen. Zijn uren en werkbonnen blijven bewaard; je kan hem later opnieuw actief zetten.",
                New String() {"Annuleren", "Passief zetten"})
            ' Answer 1 is the "Passief zetten" button; any other answer stops. Making someone
            ' active again asks nothing.
            If antw <> 1 Then Exit Function
        End If
        Try
            Await _diensten.Personeel.ZetActiefAsync(_id, actief)
            Await LaadAsync()
            _melding.Text = If(actief, "Weer actief.", "Passief gezet.")
        Catch ex As Exception
            _melding.Text = Vt("Lukte niet: ") & ex.Message
        End Try
    End Function

    Private Async Function TerugAsync() As Task
        ' Only users who could save are asked; the others leave directly.
        If _gewijzigd AndAlso _mag Then
            Dim antw = Await Dialoog.VraagAsync(Me, "Wijzigingen bewaren?",
                "Er zijn wijzigingen op deze fiche die nog niet bewaard zijn.", New String() {"Niet bewaren", "Annuleren", "Bewaren"})
            ' Answers index the buttons: 0 leaves without saving, 1 or -1 stays, and 2 saves but
            ' still stays when the save left edits open, for example after an error.
            Select Case antw
                Case 1, -1
                    Exit Function
                Case 2
                    Await BewaarAsync()
                    If _gewijzigd Then Exit Function
            End Select
        End If
        ' Nothing happens when no ToonModule handler is set.
        _diensten.ToonModule?.Invoke("Personeel")
    End Function

    Private Sub VeldGewijzigd(kolom As String)
        ' A change to the gross wage or the addition recomputes the derived fields and redraws the
        ' cost price field.
        If kolom.Equals("grossWage", StringComparison.OrdinalIgnoreCase) _
                OrElse kolom.Equals("addition", StringComparison.OrdinalIgnoreCase) Then
            PrivoNix.Personeel.PersoneelVelden.Afleiden(_fiche)
            _velden.Toon(PrivoNix.Personeel.PersoneelVelden.Veld("_kostprijs"))
        End If
        If kolom.Equals("zipcode", StringComparison.OrdinalIgnoreCase) Then
            ' The lookup is posted rather than awaited, so it starts after this handler has
            ' returned.
            Dispatcher.UIThread.Post(Async Sub() Await GemeenteBijPostcodeAsync())
        End If
        ' Before the baseline snapshot exists, edits leave the flag and the message alone.
        If _bewaard IsNot Nothing Then
            _gewijzigd = (_id = 0) OrElse Momentopname() <> _bewaard
            _melding.Text = If(_gewijzigd, "Niet bewaarde wijzigingen.", "")
        End If
    End Sub

    Private Sub Bouw(o As PrivoNix.Personeel.WerknemerOverzicht, verlof As Double?)
        Dim naam = If(_id = 0, "Nieuwe werknemer", _fiche.Tekst("name"))
        ' Empty parts are dropped so no separators are doubled; PASSIEF shows only for stored
        ' records with fl_active zero.
        Dim onderschrift = String.Join("  ·  ",
            New String() {
                If(_fiche.Tekst("call_id") <> "", Vt("Nr ") & _fiche.Tekst("call_id"), ""),
                _fiche.Tekst("functie"),
                _fiche.Tekst("department"),
                Anciënniteit(),
                If(_fiche.Getal("fl_active") = 0 AndAlso _id <> 0, Vt("PASSIEF"), "")
            }.Where(Function(x) x <> ""))

        Dim titel As New StackPanel With {.Spacing = 4, .VerticalAlignment = VerticalAlignment.Center}
        titel.Children.Add(Kaart.CreateTextBlock(naam, "PageTitle"))
        titel.Children.Add(Kaart.CreateTextBlock(onderschrift, "PageSubtitle"))

        Dim hoofd As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 14}
        Dim f = Foto()
        If f IsNot Nothing Then hoofd.Children.Add(f)
        hoofd.Children.Add(titel)

        Dim knoppen As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8,
            .VerticalAlignment = VerticalAlignment.Top}
        Dim terug As New Button With {.Content = "← Personeel"} : terug.Classes.Add("Terug")
        AddHandler terug.Click, Async Sub(s, e) Await TerugAsync()
        knoppen.Children.Add(terug)
        ' The switch appears only for stored records when the user can edit and has the right to
        ' make someone passive. Its label follows the current state, and a click asks for the
        ' opposite one.
        If _id <> 0 AndAlso _mag AndAlso _magPassief Then
            Dim nuActief = _fiche.Getal("fl_active") <> 0
            Dim passief As New Button With {.Content = If(nuActief, "Passief zetten", "Actief zetten")}
            passief.Classes.Add("Secondary")
            ToolTip.SetTip(passief,
                "Passief: niet meer in lijsten en planning, maar uren en werkbonnen blijven bewaard. Verwijderen kan niet (TALTENIX deed dat zonder controle).")
            AddHandler passief.Click, Async Sub(s, e) Await WisselActiefAsync(Not nuActief)
            knoppen.Children.Add(passief)
        End If
        knoppen.Children.Add(Ouder.Los(_bewaar))

        Dim koptekst As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(0, 0, 0, 12)}
        koptekst.Children.Add(hoofd)
        Grid.SetColumn(knoppen, 1) : koptekst.Children.Add(knoppen)

        Dim inhoud As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,Auto,*")}
        inhoud.Children.Add(koptekst)

        ' The cards need the overview, which is only loaded for stored employees.
        If o IsNot Nothing Then
            ' De belangrijkste getallen: uren, verlof, werkbonnen, laatste werkdag en medische keuring.
            Dim kpis As New Primitives.UniformGrid With {.Columns = 5, .Margin = New Thickness(0, 0, -12, 4)}
            kpis.Children.Add(Kaart.KpiCard(
                "Uren deze maand", o.UrenDezeMaand.ToString("N1"),
                VtF($"vorige maand {o.UrenVorigeMaand:N1}"),
                "Geboekte uren (prestaties) deze kalendermaand.",
                "#5F6773", "#0A72C2"))
            kpis.Children.Add(Kaart.KpiCard(
                VtF($"Verlof {Date.Today.Year}"),
                If(verlof.HasValue, verlof.Value.ToString("N1") & Vt(" u"), "—"),
                If(verlof.HasValue, "nog op te nemen", "geen verlofrecht ingevuld (Uren › Verlof)"),
                "Recht min opgenomen en gepland, over alle verlofsoorten met een recht.",
                "#5F6773", "#81C019"))
            kpis.Children.Add(Kaart.KpiCard(
                "Open werkbonnen", o.WerkbonnenOpen.ToString("N0"),
                "waar hij als technieker op staat",
                "Werkbonnen die nog niet afgewerkt zijn.",
                "#5F6773", "#E3A21A"))
            kpis.Children.Add(Kaart.KpiCard(
                "Laatst gewerkt",
                If(o.LaatsteWerkdag Is Nothing, "—", CDate(o.LaatsteWerkdag).ToString("dd/MM/yyyy")),
                "laatste dag met uren",
                "De laatste dag met geboekte uren.",
                "#5F6773", "#B8C0CA"))
            Dim medisch = _fiche.Waarden.GetValueOrDefault("med_ability_to")
            Dim inDienst = _fiche.Waarden.GetValueOrDefault("in_dienst")
            ' The date only counts if it is a Date, is later than the start date when one is set,
            ' and is later than the record's creation day. A start on 01/02/2020 with a check
            ' until 15/01/2020 shows a dash.
            Dim keuring As Date? = If(TypeOf medisch Is Date AndAlso (Not TypeOf inDienst Is Date OrElse CDate(medisch) > CDate(inDienst)) AndAlso
                CDate(medisch).Date > If(_fiche.AangemaaktOp, Date.MinValue).Date, CType(CDate(medisch), Date?), Nothing)
            ' A date less than 31 days ahead, or already past, uses the warning colours; a past
            ' date reads "verlopen!".
            Dim binnenkort = keuring.HasValue AndAlso keuring.Value.Date < Date.Today.AddDays(31)
            kpis.Children.Add(Kaart.KpiCard(
                "Medische keuring",
                If(keuring.HasValue, keuring.Value.ToString("dd/MM/yyyy"), "—"),
                If(keuring.HasValue, If(keuring.Value.Date < Date.Today, "verlopen!", If(binnenkort, "binnenkort", "geschikt tot")), "geen datum ingevuld"),
                "Geschikt tot (tabblad Opleiding en medisch).",
                If(binnenkort, "#C53030", "#5F6773"), If(binnenkort, "#D64545", "#B8C0CA")))
            Grid.SetRow(kpis, 1) : inhoud.Children.Add(kpis)
        End If

        _melding.Margin = New Thickness(0, 0, 0, 6) : _melding.TextWrapping = Avalonia.Media.TextWrapping.Wrap
        Grid.SetRow(_melding, 2) : inhoud.Children.Add(Ouder.Los(_melding))

        Dim tabs As New TabControl With {.Padding = New Thickness(0, 10, 0, 0)}
        For Each sectie In PrivoNix.Personeel.PersoneelVelden.Secties
            ' Without price rights the Prijzen tab is left out, which shifts the indices of the
            ' later tabs.
            If sectie = "Prijzen" AndAlso Not _magPrijzen Then Continue For
            Dim alleSectie = PrivoNix.Personeel.PersoneelVelden.Alle.Where(Function(v) v.Sectie = sectie)
            Dim raster = _velden.Raster(alleSectie, _mag, 3)
            Dim plak As New Border With {.Child = raster, .Padding = New Thickness(18, 16, 4, 6)}
            plak.Classes.Add("Card")
            tabs.Items.Add(New TabItem With {.Header = sectie, .FontSize = 14,
                .Content = New ScrollViewer With {.Content = plak, .Padding = New Thickness(0, 0, 14, 0)}})
        Next
        ' Files are kept per employee id, so this tab only exists once the record is stored; the
        ' callback puts the file count in its header.
        If _id <> 0 Then
            ' Bestanden van de werknemer; het aantal komt in de titel van het tabblad.
            Dim bestandenTab As New TabItem With {.Header = "Bestanden", .FontSize = 14}
            bestandenTab.Content = New BestandenPaneel(_diensten, PrivoNix.Documenten.Mapsoort.Werknemer, _id.ToString,
                Sub(n) bestandenTab.Header = If(n > 0, VtF($"Bestanden ({n})"), "Bestanden"))
            tabs.Items.Add(bestandenTab)
        End If
        ' Het actief-vakje volgt het recht om passief te zetten.
        Dim actiefVeld = _velden.Invoer("fl_active")
        ' On a new record the box follows write access alone; on a stored one it also needs the
        ' right to make someone passive.
        If actiefVeld IsNot Nothing Then actiefVeld.IsEnabled = _mag AndAlso (_magPassief OrElse _id = 0)
        ' Clamped to the tabs that exist, so a stored 5 with four tabs selects the last one.
        tabs.SelectedIndex = Math.Min(_tab, tabs.Items.Count - 1)
        ' SelectionChanged also bubbles up from lists inside the tabs, so only events whose source
        ' is this TabControl update _tab.
        AddHandler tabs.SelectionChanged, Sub(s, e) If ReferenceEquals(e.Source, tabs) Then _tab = tabs.SelectedIndex
        Grid.SetRow(tabs, 3) : inhoud.Children.Add(tabs)
        _inhoud.Content = inhoud
    End Sub

End Class
