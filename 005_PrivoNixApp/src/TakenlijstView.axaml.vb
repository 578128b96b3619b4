' Shows tasks in a two-pane Avalonia view: a filtered list on the left and an editable detail form
' on the right. The constructor builds the controls, then LaadAsync reads the choice lists, fills
' the list through VernieuwAsync and opens one task if asked; Geladen completes when that
' finishes, whether it succeeded or failed. The who and state buttons and the search box change
' _wie, _staat and the search text, and each change reloads _lijst through VernieuwAsync, which
' redraws the rows with ToonLijst. Clicking a row calls ToonTaak, which sets _huidig, redraws the
' list to move the highlight and builds the form; saving and finishing reload the list and the
' detail afterwards, while making a werkbon navigates to the new document.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Aanmelding
Imports PrivoNix.Documenten
Imports PrivoNix.Projecten
Imports PrivoNix.Relaties
Imports PrivoNix.Taken

''' <summary>
''' Lijst en detail van de taken: wie wat moet doen. Je ziet de taken die je gekregen
''' hebt (‘Mijn taken’), die je zelf gemaakt hebt, of die van iedereen. Wie een taak
''' krijgt, krijgt een chatbericht; van een taak kan je een werkbon maken.
''' </summary>
Public Class TakenlijstView
    Inherits UserControl
    Implements ILaadbaar

    ''' <summary>
    ''' The services object that every load, save, permission check and navigation in this view goes
    ''' through.
    ''' </summary>
    Private ReadOnly _d As Diensten
    ''' <summary>
    ''' Completed once, in the Finally of LaadAsync, so callers awaiting Geladen are released even
    ''' when loading threw.
    ''' </summary>
    Private ReadOnly _geladen As New TaskCompletionSource(Of Boolean)

    ' TALTENIX's keuzelijsten (Prioriteit, Status, Categorieën, Gebruikers), bij aanvang uit de databank gelezen.
    Private _keuzes As New TaakKeuzes
    ''' <summary>
    ''' The rows of the last VernieuwAsync call; ToonLijst draws only from this list and never
    ''' queries on its own.
    ''' </summary>
    Private _lijst As New List(Of Taak)
    ''' <summary>
    ''' The task shown in the detail pane, or Nothing. Rij compares its Id to highlight the matching
    ''' row, and AfwerkenAsync checks it to decide whether the detail must be reloaded.
    ''' </summary>
    Private _huidig As Taak

    ' Wie, welke staat, wat er in de zoekbalk staat.
    Private _wie As TaakWie = TaakWie.IkBetrokken
    ''' <summary>
    ''' Together with _wie and the search text this forms the TaakFilter sent on every refresh; the
    ''' defaults make the first load show the open tasks the user is involved in.
    ''' </summary>
    Private _staat As TaakStaat = TaakStaat.Open
    ''' <summary>
    ''' A task number passed to the constructor; LaadAsync opens it after the first list load. An
    ''' empty value means nothing is opened.
    ''' </summary>
    Private _openNa As String = ""

    ''' <summary>
    ''' Its text is read on each refresh, so the search applies together with the who and state
    ''' buttons rather than replacing them.
    ''' </summary>
    Private ReadOnly _zoek As New TextBox With {
        .Watermark = "Zoek in de taken (nummer, klant, project, tekst)…",
        .Margin = New Thickness(16, 0, 16, 10)}
    ''' <summary>
    ''' The row container, cleared and refilled by ToonLijst on every redraw.
    ''' </summary>
    Private ReadOnly _rijen As New StackPanel With {.Margin = New Thickness(8, 0, 8, 12)}
    ''' <summary>
    ''' Filled by ToonLijst with the task count, the overdue count and a note when exactly 500 rows
    ''' came back.
    ''' </summary>
    Private ReadOnly _teller As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' Its Child is swapped wholesale by ToonTaak; before any task is chosen it holds the
    ''' empty-state hint set in Bouw.
    ''' </summary>
    Private ReadOnly _detail As New Border
    ''' <summary>
    ''' The shared status line at the bottom of the view, written only through Melding, which also
    ''' toggles its visibility.
    ''' </summary>
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' Both button rows are rebuilt from scratch by VulKeuzeKnoppen, so they are kept as fields and
    ''' not recreated.
    ''' </summary>
    Private ReadOnly _wieKnoppen As New StackPanel With {
        .Orientation = Orientation.Horizontal, .Spacing = 4, .Margin = New Thickness(16, 0, 16, 8)}
    Private ReadOnly _staatKnoppen As New StackPanel With {
        .Orientation = Orientation.Horizontal, .Spacing = 4, .Margin = New Thickness(16, 0, 16, 10)}

    ''' <summary>
    ''' Lets a caller wait until the first load has run, including the optional opening of _openNa.
    ''' </summary>
    Public ReadOnly Property Geladen As Task Implements ILaadbaar.Geladen
        Get
            Return _geladen.Task
        End Get
    End Property

    ''' <param name="openTaak">Het nummer van een taak om onmiddellijk te openen.</param>
    Public Sub New(ByVal d As Diensten, Optional ByVal openTaak As String = "")
        ' _openNa must be stored before LaadAsync starts, because LaadAsync reads it after its
        ' first awaits.
        _d = d
        _openNa = openTaak
        ' Bouw must run before LaadAsync: the refresh writes into _rijen and _teller, and Bouw
        ' also calls VulKeuzeKnoppen for the initial button colours.
        Me.Bouw()
        ' Eerst de keuzes, want de lijst gebruikt de statusnamen al.
        LaadAsync()
    End Sub

    ''' <summary>
    ''' Creating needs the Schrijven right on code 93 and editing needs the Wijzigen right on the
    ''' same code; ToonTaak picks between them by whether the task already has an Id.
    ''' </summary>
    Private ReadOnly Property MagNieuw As Boolean
        Get
            Return _d.Mag(93, Toegang.Schrijven)
        End Get
    End Property

    Private ReadOnly Property MagWijzigen As Boolean
        Get
            Return _d.Mag(93, Toegang.Wijzigen)
        End Get
    End Property

    ''' <summary>Herbouwt de twee rijen keuzeknoppen: de actieve in de
    ''' steunkleur.</summary>
    Private Sub VulKeuzeKnoppen()
        ' Rebuilding both rows, instead of recolouring buttons, is how the active button moves:
        ' each new button is coloured by comparing its value with the current _wie or _staat.
        _wieKnoppen.Children.Clear()
        For Each s In {(TaakWie.IkBetrokken, "Mijn taken"), (TaakWie.IkGemaakt, "Door mij gemaakt"),
                       (TaakWie.Iedereen, "Iedereen")}
            ' Each click sets the field, rebuilds the rows so the new choice turns blue, and only
            ' then reloads the list. The For Each variable is fresh on every pass, so each lambda
            ' keeps its own pair.
            _wieKnoppen.Children.Add(Keuzeknop(VertaalFuncties.Vt(s.Item2, "taken"), _wie = s.Item1,
                                                Async Function()
                                                    _wie = s.Item1
                                                    VulKeuzeKnoppen()
                                                    Await VernieuwAsync()
                                                End Function))
        Next
        _staatKnoppen.Children.Clear()
        For Each s In {(TaakStaat.Open, "Open"), (TaakStaat.Afgewerkt, "Afgewerkt"), (TaakStaat.Alles, "Alles")}
            _staatKnoppen.Children.Add(Keuzeknop(VertaalFuncties.Vt(s.Item2, "taken"), _staat = s.Item1,
                                                  Async Function()
                                                      _staat = s.Item1
                                                      VulKeuzeKnoppen()
                                                      Await VernieuwAsync()
                                                  End Function))
        Next
    End Sub

    ''' <summary>
    ''' Builds a pill-shaped toggle; actief chooses the blue-with-white or the grey-with-dark colour
    ''' set, and the work itself is the awaited klik function.
    ''' </summary>
    Private Shared Function Keuzeknop(ByVal tekst As String, ByVal actief As Boolean,
                                       ByVal klik As Func(Of Task)) As Button
        Dim b As New Button With {
            .Content = tekst, .Padding = New Thickness(12, 4), .CornerRadius = New CornerRadius(14),
            .FontSize = 12.5, .Background = Thema.Borstel(If(actief, "#0A72C2", "#EEF2F6")),
            .Foreground = If(actief, Brushes.White, Thema.Borstel("#1F2933")),
            .BorderThickness = New Thickness(0)}
        ' An Async Sub handler is needed because Click expects a Sub; exceptions are left to klik,
        ' and VernieuwAsync catches its own.
        AddHandler b.Click, Async Sub(s, e) Await klik()
        Return b
    End Function

    ''' <summary>
    ''' An empty text hides the line; goed makes it green, and without it the text is red.
    ''' </summary>
    Private Sub Melding(ByVal t As String, Optional ByVal goed As Boolean = False)
        _melding.Text = t
        _melding.IsVisible = t <> ""
        _melding.Foreground = Thema.Borstel(If(goed, "#2F855A", "#C53030"))
    End Sub

#Region "De lijst"

    ''' <summary>
    ''' Redraws the rows from _lijst and updates the counter. It does not fetch anything, so calling
    ''' it after changing _huidig only moves the highlight.
    ''' </summary>
    Private Sub ToonLijst()
        _rijen.Children.Clear()
        ' TeLaat is counted over the loaded rows only; for example, 12 rows with 2 overdue give
        ' "12 taken · 2 te laat".
        Dim teLaat As Integer = _lijst.Where(Function(t) t.TeLaat).Count()
        _teller.Text = If(_lijst.Count = 1, VertaalFuncties.VtF($"{_lijst.Count} taak"),
                          VertaalFuncties.VtF($"{_lijst.Count} taken")) &
                       If(teLaat > 0, VertaalFuncties.VtF($" · {teLaat} te laat"), "") &
                       If(_lijst.Count = 500, VertaalFuncties.Vt(" (de eerste 500)"), "")
        ' With no rows a placeholder is shown; the encouraging text appears only for the default
        ' filter of the user's own open tasks.
        If _lijst.Count = 0 Then
            _rijen.Children.Add(Kaart.Leeg(
                If(_wie = TaakWie.IkBetrokken AndAlso _staat = TaakStaat.Open,
                    "Geen open taken voor jou. Goed bezig!", "Geen taken gevonden."), "taken"))
            Return
        End If
        For Each t In _lijst
            _rijen.Children.Add(Rij(t))
        Next
    End Sub

    Private Function Rij(ByVal t As Taak) As Control
        ' Captured when the row is built, so the hover handlers below keep a highlighted row's
        ' background; ToonTaak redraws the whole list whenever the selection changes.
        Dim actief As Boolean = _huidig IsNot Nothing AndAlso _huidig.Id = t.Id

        Dim onderdeel As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto")}

        ' Afwerken met een vinkje; nog eens om terug open te zetten.
        Dim vink As New CheckBox With {.IsChecked = t.Afgewerkt, .VerticalAlignment = VerticalAlignment.Top,
                                        .Margin = New Thickness(0, -2, 6, 0), .IsEnabled = MagWijzigen}
        ' The tooltip describes what a click will do: reopen a finished task or finish an open
        ' one.
        ToolTip.SetTip(vink, If(t.Afgewerkt, "Terug open zetten",
                                VertaalFuncties.Vt("Afgewerkt", "taak")))
        AddHandler vink.Click,
            Async Sub(s, e)
                ' IsChecked has already flipped when Click fires, so its new value is the target
                ' state passed to AfwerkenAsync.
                Await AfwerkenAsync(t, vink.IsChecked.GetValueOrDefault())
            End Sub
        onderdeel.Children.Add(vink)

        ' 1e kolom: de titel, daaronder nummer, project of klant, en wie de taak kreeg.
        Dim tekstKolom As New StackPanel With {.Spacing = 2}
        ' Two lines at most, then an ellipsis, so long titles keep rows at a bounded height.
        Dim naam As New TextBlock With {.Text = t.Titel, .FontSize = 13.5, .FontWeight = FontWeight.SemiBold,
                                        .TextTrimming = TextTrimming.CharacterEllipsis, .MaxLines = 2,
                                        .TextWrapping = TextWrapping.Wrap}
        ' Finished tasks stay in the list under "Afgewerkt" or "Alles", struck through and greyed.
        If t.Afgewerkt Then
            naam.TextDecorations = TextDecorations.Strikethrough
            naam.Foreground = Thema.Borstel("#9AA3AE")
        End If
        tekstKolom.Children.Add(naam)
        ' Parts that turn out empty are dropped before joining, so no doubled separators appear; a
        ' task without a project falls back to the client name, giving for example "1042 · K · →
        ' A".
        Dim context As String = String.Join(" · ", {t.Id,
                                            If(t.ProjectId <> "", $"{t.ProjectId} {t.ProjectNaam}".Trim(), t.Klant),
                                            Wie(t)}.Where(Function(x) x <> ""))
        tekstKolom.Children.Add(New TextBlock With {.Text = context, .FontSize = 11.5, .Foreground = Thema.Borstel("#5F6773"),
                                                    .TextTrimming = TextTrimming.CharacterEllipsis})
        Grid.SetColumn(tekstKolom, 1)
        onderdeel.Children.Add(tekstKolom)

        ' 2e kolom: einddatum, prioriteit, status en werkbon.
        Dim detailKolom As New StackPanel With {.Spacing = 4, .HorizontalAlignment = HorizontalAlignment.Right,
                                                .Margin = New Thickness(8, 0, 0, 0)}
        ' The due date is bold red for overdue tasks; tasks without an end date show no date line
        ' at all.
        If t.Einddatum.HasValue Then
            detailKolom.Children.Add(New TextBlock With {.Text = Datum(t.Einddatum.Value), .FontSize = 11.5,
                .HorizontalAlignment = HorizontalAlignment.Right,
                .FontWeight = If(t.TeLaat, FontWeight.Bold, FontWeight.Normal),
                .Foreground = Thema.Borstel(If(t.TeLaat, "#C53030", "#5F6773"))})
        End If
        ' Only priorities with a value of 3 or more get a chip; the status chip is hidden once a
        ' task is finished, and a linked werkbon always gets one.
        If t.PrioriteitTekst <> "" AndAlso t.Prioriteit >= 3 Then detailKolom.Children.Add(Chip(t.PrioriteitTekst, "#C53030"))
        If t.StatusTekst <> "" AndAlso Not t.Afgewerkt Then detailKolom.Children.Add(Chip(t.StatusTekst, "#0A72C2"))
        If t.Werkbon <> "" Then detailKolom.Children.Add(Chip(VertaalFuncties.Vt("werkbon ") & t.Werkbon, "#2F855A"))
        Grid.SetColumn(detailKolom, 2)
        onderdeel.Children.Add(detailKolom)

        ' The whole card is the click target; the hand cursor signals that it opens the detail.
        Dim kaartrij As New Border With {.Child = onderdeel, .Padding = New Thickness(10, 9),
                                         .CornerRadius = New CornerRadius(10), .Cursor = New Cursor(StandardCursorType.Hand),
                                         .Background = If(actief, Thema.Borstel("#E6F0FA"), Brushes.Transparent),
                                         .Margin = New Thickness(0, 0, 0, 2)}
        ' Overdue tasks get a red bar on the left edge in addition to the red date.
        If t.TeLaat Then
            kaartrij.BorderThickness = New Thickness(3, 0, 0, 0)
            kaartrij.BorderBrush = Thema.Borstel("#C53030")
        End If
        ' Hover colouring is skipped for the active row so its selection colour is not overwritten
        ' on leave.
        AddHandler kaartrij.PointerEntered, Sub() If Not actief Then kaartrij.Background = Thema.Borstel("#F1F4F8")
        AddHandler kaartrij.PointerExited, Sub() If Not actief Then kaartrij.Background = Brushes.Transparent
        AddHandler kaartrij.PointerPressed, Sub(s, e)
                                                ' Presses that land on the checkbox or on a Path
                                                ' shape are ignored, so ticking the box does not
                                                ' also open the task.
                                                If e.Source Is vink OrElse TypeOf e.Source Is Shapes.Path Then Exit Sub
                                                ToonTaak(t)
                                            End Sub
        Return kaartrij
    End Function

    ''' <summary> Wie de taak kreeg: de interne en de medewerkers, zonder dubbels,
    ''' in één korte tekst; anders ‘niemand toegewezen’. </summary>
    Private Shared Function Wie(ByVal t As Taak) As String
        ' Empty names are removed and duplicates are merged case-insensitively; for example,
        ' internal "A", worker 1 "a" and worker 2 "" give "→ A".
        Dim behandelaars As List(Of String) = {t.InternNaam, t.Medewerker1, t.Medewerker2}.
            Where(Function(x) x <> "").Distinct(StringComparer.OrdinalIgnoreCase).ToList
        Return If(behandelaars.Count = 0, VertaalFuncties.Vt("niemand toegewezen"), "→ " & String.Join(", ", behandelaars))
    End Function

    ''' <summary>
    ''' The background uses the same colour as the text at 12% opacity, so the chip colour alone is
    ''' enough to build one.
    ''' </summary>
    Private Shared Function Chip(ByVal tekst As String, ByVal kleur As String) As Control
        Return New Border With {.CornerRadius = New CornerRadius(8), .Padding = New Thickness(7, 1),
                                .HorizontalAlignment = HorizontalAlignment.Right,
                                .Background = New SolidColorBrush(Thema.Kleur(kleur), 0.12),
                                .Child = New TextBlock With {.Text = tekst, .FontSize = 11, .Foreground = Thema.Borstel(kleur),
                                                              .FontWeight = FontWeight.SemiBold}}
    End Function

    ''' <summary>
    ''' Compares calendar days only, ignoring the time of day; for example, due tomorrow at 08:00
    ''' gives dagen = 1 and "morgen".
    ''' </summary>
    Private Shared Function Datum(ByVal d As Date) As String
        Dim dagen As Double = (d.Date - Date.Today).TotalDays
        If dagen = 0 Then Return VertaalFuncties.Vt("vandaag")
        If dagen = 1 Then Return VertaalFuncties.Vt("morgen")
        If dagen = -1 Then Return VertaalFuncties.Vt("gisteren")
        ' Other dates show weekday and day/month within the current year and include the year
        ' otherwise, in a French or Dutch Belgian culture depending on the active language.
        Return d.ToString(If(d.Year = Date.Today.Year, "ddd d/MM", "d/MM/yyyy"), New Globalization.CultureInfo(If(Vertaling.IsFrans, "fr-BE", "nl-BE")))
    End Function

#End Region

#Region "Nieuw en het detail"

    ''' <summary> De ingelogde gebruiker als toegewezen medewerker 1. </summary>
    Private Sub Nieuw()
        ' Guarded here as well as in Bouw, since the button is only added when creation is
        ' allowed.
        If Not MagNieuw Then Exit Sub
        ' The logged-in user is looked up in the loaded user list to get the name used for worker
        ' 1; if absent, Kort receives Nothing.
        Dim ik As TaakGebruiker = _keuzes.Gebruikers.FirstOrDefault(Function(u) u.Id = _d.Gebruiker.Id)
        ' The task is only held in memory with an empty Id until it is saved; its status is the
        ' first status in the list, or 0 when that list is empty.
        Dim nieuweTaak As New Taak With {.InternId = _d.Gebruiker.Id,
                                    .Medewerker1 = TaakMelding.Kort(ik?.Naam),
                                    .Status = If(_keuzes.Statussen.FirstOrDefault?.Waarde, 0),
                                    .Prioriteit = 2, .Categorie = 2}
        ToonTaak(nieuweTaak)
    End Sub

    ''' <summary>
    ''' Rebuilds the entire detail pane from t each time, so the form's controls are local and the
    ''' save handler reads them through its closure.
    ''' </summary>
    Private Sub ToonTaak(ByVal t As Taak)
        If t Is Nothing Then Exit Sub
        ' Set before ToonLijst so the redraw highlights this task's row.
        _huidig = t
        ToonLijst()
        ' Editability differs between new tasks (needing creation rights) and existing ones
        ' (needing edit rights); every input and button below follows this flag.
        Dim bewerk As Boolean = If(t.Id = "", MagNieuw, MagWijzigen)

        Dim lijst As New StackPanel With {.Spacing = 12, .Margin = New Thickness(24, 18, 24, 24)}

        ' kop: nummer als label, rechts de acties
        Dim kop As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        Dim kopTekst As New StackPanel
        kopTekst.Children.Add(New TextBlock With {.Text = If(t.Id = "", "Nieuwe taak", $"Ticket {t.Id}"),
                                                  .FontSize = 18, .FontWeight = FontWeight.SemiBold})
        ' Existing tasks show creator and timestamps, leaving out parts whose value is missing; a
        ' new task shows a hint that the assignee will be notified.
        If t.Id <> "" Then
            kopTekst.Children.Add(Kaart.CreateTextBlock(
                VertaalFuncties.VtF($"Gemaakt door {If(t.AangemaaktDoor <> "", t.AangemaaktDoor, "?")}") &
                If(t.AangemaaktOp.HasValue, VertaalFuncties.VtF($" op {t.AangemaaktOp.Value:d/MM/yyyy HH:mm}"), "") &
                If(t.GewijzigdOp.HasValue, VertaalFuncties.VtF($" · gewijzigd {t.GewijzigdOp.Value:d/MM HH:mm}"), "") &
                VertaalFuncties.Vt(" · ook in TALTENIX bij Ticketten"), "Muted"))
        Else
            kopTekst.Children.Add(Kaart.CreateTextBlock("Wordt een ticket in TALTENIX. Wie het krijgt, krijgt een chatbericht.", "Muted"))
        End If
        kop.Children.Add(kopTekst)
        ' Actions are added to this row later, only in the editable branch, so read-only users see
        ' an empty row.
        Dim knoppenrij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8,
                                               .VerticalAlignment = VerticalAlignment.Top}
        Grid.SetColumn(knoppenrij, 1)
        kop.Children.Add(knoppenrij)
        lijst.Children.Add(kop)

        ' Wat moet er gebeuren
        lijst.Children.Add(Kaart.CreateTextBlock("Wat moet er gebeuren?", "FieldLabel"))
        Dim omschrijving As New TextBox With {.Text = t.Omschrijving, .AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap,
                                        .MinHeight = 90, .MaxHeight = 220, .IsReadOnly = Not bewerk,
                                        .Watermark = "bv. Starten met het project: werfvergadering plannen, materiaal nakijken…"}
        lijst.Children.Add(omschrijving)

        ' Verantwoordelijken: de interne gebruikers
        Dim optiesMedewerker As New List(Of String) From {"(niemand)"}
        optiesMedewerker.AddRange(_keuzes.Gebruikers.Select(Function(u) u.Naam))
        ' Worker fields hold a stored name and not an id, so a match is tried on the shortened
        ' name or on the login, ignoring case and surrounding spaces. With no match the box falls
        ' back to "(niemand)".
        Dim keuzeMedewerker = Function(huidig As String) As ComboBox
                                  Dim k As New ComboBox With {.ItemsSource = optiesMedewerker, .HorizontalAlignment = HorizontalAlignment.Stretch,
                                      .IsEnabled = bewerk}
                                  Dim i As Integer = _keuzes.Gebruikers.FindIndex(
                                      Function(u) String.Equals(TaakMelding.Kort(u.Naam), If(huidig, "").Trim(), StringComparison.OrdinalIgnoreCase) OrElse
                                          String.Equals(u.Login, If(huidig, "").Trim(), StringComparison.OrdinalIgnoreCase))
                                  k.SelectedIndex = If(i >= 0, i + 1, 0)
                                  Return k
                              End Function
        Dim voor As New ComboBox With {.ItemsSource = optiesMedewerker, .HorizontalAlignment = HorizontalAlignment.Stretch,
                                       .IsEnabled = bewerk}
        ' The assignee is matched by id instead, since InternId is numeric; an unknown id also
        ' shows "(niemand)".
        Dim gekozenIntern As Integer = _keuzes.Gebruikers.FindIndex(Function(u) u.Id = t.InternId)
        voor.SelectedIndex = If(gekozenIntern >= 0, gekozenIntern + 1, 0)
        Dim m1 As ComboBox = keuzeMedewerker(t.Medewerker1)
        Dim m2 As ComboBox = keuzeMedewerker(t.Medewerker2)
        lijst.Children.Add(Rij3(Veld("Voor (bestemmeling intern)", voor,
            "Wie de taak krijgt; die ziet ze bij ‘Mijn taken’ en krijgt een chatbericht."),
            Veld("Behandeld door: medewerker 1", m1), Veld("Medewerker 2", m2)))

        ' Datum, prioriteit, tegen datum
        Dim beginDatum As New CalendarDatePicker With {.SelectedDate = t.Datum, .HorizontalAlignment = HorizontalAlignment.Stretch,
                                                  .IsEnabled = bewerk}
        Dim eind As New CalendarDatePicker With {.SelectedDate = t.Einddatum, .HorizontalAlignment = HorizontalAlignment.Stretch,
                                                 .IsEnabled = bewerk, .Watermark = VertaalFuncties.Vt("geen", "taak")}
        ' Each code list is shown with a leading dash entry; see CodeKeuze and CodeWaarde for the
        ' index offset.
        Dim prio As ComboBox = CodeKeuze(_keuzes.Prioriteiten, t.Prioriteit, bewerk)
        Dim stat As ComboBox = CodeKeuze(_keuzes.Statussen, t.Status, bewerk)
        Dim cat As ComboBox = CodeKeuze(_keuzes.Categorieen, t.Categorie, bewerk)

        ' Five fields go into columns 0, 2, 4, 6 and 8, with the odd columns as 12-pixel gaps;
        ' kolom steps by 2 for that reason.
        Dim datumRij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,12,*,12,*,12,*,12,*")}
        Dim kolom As Integer = 0
        For Each item As Control In {Veld("Begindatum", beginDatum), Veld("Tegen (einddatum)", eind),
                                          Veld("Prioriteit", prio), Veld("Status", stat), Veld("Categorie", cat)}
            Grid.SetColumn(item, kolom)
            datumRij.Children.Add(item)
            kolom += 2
        Next
        lijst.Children.Add(datumRij)

        ' Project en koppelingen
        Dim projectnummer As New TextBox With {.Text = t.ProjectId, .Watermark = "projectnummer", .IsReadOnly = Not bewerk}
        Dim koppeling As New WrapPanel
        ' Links are shown only for links the task already has; each navigates to the related page
        ' through _d.Ga. The quote is shown as plain text without a link.
        If t.ProjectId <> "" Then _
            koppeling.Children.Add(
                Link(VertaalFuncties.VtF($"Project {t.ProjectId} {t.ProjectNaam}").Trim(),
                     Sub() _d.Ga(New ProjectFicheView(_d, t.ProjectId, Nothing))))
        If t.RelatieId <> 0 Then _
            koppeling.Children.Add(
                Link(VertaalFuncties.VtF($"Klant: {t.Klant}"),
                     Sub() _d.Ga(New RelatieFicheView(_d, t.RelatieId, "", ""))))
        If t.Werkbon <> "" Then _
            koppeling.Children.Add(
                Link(VertaalFuncties.VtF($"Werkbon {t.Werkbon}"),
                     Sub() _d.Ga(VerkoopdocumentView.Werkbon(_d, t.Werkbon))))
        If t.OfferteId <> "" Then _
            koppeling.Children.Add(
                New TextBlock With {.Text = VertaalFuncties.VtF($"Offerte {t.OfferteId}"), .Margin = New Thickness(0, 4, 14, 0),
                                    .Foreground = Thema.Borstel("#5F6773")})

        ' The project number is free text here; the client is derived from it again when saving.
        Dim projectRij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("200,16,*")}
        projectRij.Children.Add(Veld("Project", projectnummer,
            "Het projectnummer; de naam en de klant komen uit TALTENIX."))
        Dim koppelingVeld As Control = Veld("Gekoppeld aan", koppeling)
        Grid.SetColumn(koppelingVeld, 2)
        projectRij.Children.Add(koppelingVeld)
        lijst.Children.Add(projectRij)

        ' Opvolging
        lijst.Children.Add(Kaart.CreateTextBlock("Opvolging en opmerkingen (memo)", "FieldLabel"))
        Dim memo As New TextBox With {.Text = t.Memo, .AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap,
                                      .MinHeight = 80, .MaxHeight = 220, .IsReadOnly = Not bewerk,
                                      .Watermark = "Wat er al gebeurde, met wie je belde…"}
        lijst.Children.Add(memo)
        ' Opvolgen is read back from this checkbox when saving; it is disabled when the form is
        ' read-only.
        Dim opvolgen As New CheckBox With {.Content = "Opvolgen", .IsChecked = t.Opvolgen, .IsEnabled = bewerk}
        lijst.Children.Add(opvolgen)

        ' Errors from this form go to this red line inside the detail, while overall outcomes go
        ' to the shared status line.
        Dim fout As TextBlock = Kaart.CreateTextBlock("", "Muted")
        fout.Foreground = Thema.Borstel("#C53030")
        lijst.Children.Add(fout)

        ' Bewaren — en hetzij een werkbon van de klant (en het eventuele project) maken,
        ' hetzij wegzetten (afwerken).
        If bewerk Then
            ' Offered only for a saved task that has no werkbon yet and is not finished, and only
            ' when code 71 grants Schrijven.
            If t.Id <> "" AndAlso t.Werkbon = "" AndAlso Not t.Afgewerkt AndAlso _d.Mag(71, Toegang.Schrijven) Then
                Dim werkbonKnop As New Button With {.Content = "→ Werkbon maken"}
                werkbonKnop.Classes.Add("Secondary")
                ToolTip.SetTip(werkbonKnop, "Een werkbon voor de klant (en het project) van dit ticket, met de omschrijving en het memo. Het ticket verwijst daarna naar de werkbon.")
                AddHandler werkbonKnop.Click,
                    Async Sub(s, e)
                        Await NaarWerkbonAsync(t, werkbonKnop)
                    End Sub
                knoppenrij.Children.Add(werkbonKnop)
            End If

            If t.Id <> "" Then
                Dim afwerkenknop As New Button With {.Content = If(t.Afgewerkt,
                                                             "Terug open zetten",
                                                             "✓ Afgewerkt")}
                afwerkenknop.Classes.Add("Secondary")
                ' Uses t as loaded when the form was built; after the change, AfwerkenAsync
                ' reloads and redraws this detail.
                AddHandler afwerkenknop.Click, Async Sub(s, e) Await AfwerkenAsync(t, Not t.Afgewerkt)
                knoppenrij.Children.Add(afwerkenknop)
            End If
            Dim bewaarknop As New Button With {.Content = If(t.Id = "", "Taak maken", "Bewaren")}
            bewaarknop.Classes.Add("Primary")
            bewaarknop.Classes.Add("Bewaar")
            AddHandler bewaarknop.Click,
                Async Sub(s, e)
                    ' Recipients are computed from the task as it was before editing, so after
                    ' saving only people newly assigned can be told apart.
                    Dim ontvangers As HashSet(Of Integer) = TaakMelding.Ontvangers(t, _keuzes.Gebruikers)

                    ' Het formulier lezen
                    Dim gekozen = Function(k As ComboBox) As TaakGebruiker
                                      ' Reverses the "(niemand)" offset: index 0 gives Nothing and
                                      ' index n gives user n - 1.
                                      If k.SelectedIndex <= 0 Then Return Nothing
                                      Return _keuzes.Gebruikers(k.SelectedIndex - 1)
                                  End Function
                    ' A new Taak is built from the form, while fields the form does not show
                    ' (client, dossier, quote, maintenance, finished, active, internal) are copied
                    ' from t unchanged. An empty begin date becomes today.
                    Dim bewerkt As New Taak With {
                        .Id = t.Id,
                        .Datum = If(beginDatum.SelectedDate, Date.Today),
                        .Einddatum = eind.SelectedDate,
                        .Omschrijving = If(omschrijving.Text, ""),
                        .Memo = If(memo.Text, ""),
                        .RelatieId = t.RelatieId, .Klant = t.Klant,
                        .ProjectId = If(projectnummer.Text, "").Trim(),
                        .DossierId = t.DossierId, .OfferteId = t.OfferteId, .OnderhoudId = t.OnderhoudId,
                        .InternId = If(gekozen(voor)?.Id, 0),
                        .Medewerker1 = TaakMelding.Kort(gekozen(m1)?.Naam), .Medewerker2 = TaakMelding.Kort(gekozen(m2)?.Naam),
                        .Status = CodeWaarde(_keuzes.Statussen, stat),
                        .Prioriteit = CodeWaarde(_keuzes.Prioriteiten, prio),
                        .Categorie = CodeWaarde(_keuzes.Categorieen, cat),
                        .Opvolgen = opvolgen.IsChecked.GetValueOrDefault,
                        .Afgewerkt = t.Afgewerkt, .Actief = t.Actief, .Intern = t.Intern}

                    ' Een gewijzigd project: de klant komt dan uit het nieuwe project.
                    If bewerkt.ProjectId <> t.ProjectId Then
                        ' Clearing the client when the project number changed forces the lookup
                        ' below, so the client follows the new project.
                        bewerkt.RelatieId = 0
                    End If
                    ' When a project is set but no client is known, the client is taken from that
                    ' project; an unknown project or a failed lookup stops here with an error and
                    ' nothing is saved.
                    If bewerkt.ProjectId <> "" AndAlso bewerkt.RelatieId = 0 Then
                        Try
                            Dim project As ProjectFiche = Await _d.Projecten.HaalAsync(bewerkt.ProjectId)
                            If project Is Nothing Then
                                fout.Text = VertaalFuncties.VtF($"Project {bewerkt.ProjectId} bestaat niet.")
                                Exit Sub
                            End If
                            bewerkt.RelatieId = project.Kort.KlantId
                        Catch ex As Exception
                            fout.Text = VertaalFuncties.VtF($"Project {bewerkt.ProjectId} kon niet opgehaald worden: {ex.Message}")
                            Exit Sub
                        End Try
                    End If

                    ' The button stays disabled during the save and is re-enabled in Finally,
                    ' whatever the outcome.
                    bewaarknop.IsEnabled = False
                    Try
                        Dim resultaat As DocumentResultaat = Await _d.Taken.BewaarAsync(bewerkt)
                        ' A reported error stops before any notification is sent.
                        If resultaat.Fout <> "" Then
                            fout.Text = resultaat.Fout
                            Exit Sub
                        End If
                        ' Het nummer, zoals het bij het bewaren werd toegekend.
                        bewerkt.Id = resultaat.Nummer

                        ' Eén bericht aan wie de taak kreeg.
                        Dim bewaard As Taak = Await _d.Taken.HaalAsync(resultaat.Nummer)
                        Dim teVerwittigen As HashSet(Of Integer) = TaakMelding.Ontvangers(bewerkt, _keuzes.Gebruikers)
                        ' A new task notifies everyone assigned. An existing task removes the
                        ' earlier recipients; for example, assignees {5, 8} before and {5, 9}
                        ' after notify only 9.
                        teVerwittigen.ExceptWith(If(t.Id = "", New HashSet(Of Integer)(), ontvangers)) ' Bij een bestaande taak krijgen enkel de nieuwe ontvangers een bericht.
                        Dim aantalWaarschuwd As Integer = 0
                        Try
                            ' The number of colleagues actually notified decides the wording of
                            ' the message below; a failure here only produces a warning, since the
                            ' task is already saved.
                            aantalWaarschuwd = Await TaakMelding.VerwittigAsync(_d, If(bewaard, bewerkt), teVerwittigen, "Nieuwe taak voor jou")
                        Catch ex As Exception
                            ' Het bewaren mag niet mislukken omdat het chatbericht het deed.
                            Melding(VertaalFuncties.VtF($"Ticket {resultaat.Nummer} bewaard, maar het chatbericht lukte niet: {ex.Message}"), False)
                        End Try

                        ' Singular or plural wording for 1 or more notified colleagues; with none,
                        ' a plain "saved" message is shown only when no message is visible, so a
                        ' chat warning set just above is not overwritten.
                        If aantalWaarschuwd > 0 Then
                            Melding(If(aantalWaarschuwd = 1,
                                       VertaalFuncties.VtF($"Ticket {resultaat.Nummer} bewaard. {aantalWaarschuwd} collega kreeg een chatbericht."),
                                       VertaalFuncties.VtF($"Ticket {resultaat.Nummer} bewaard. {aantalWaarschuwd} collega's kregen een chatbericht.")),
                                    True)
                        ElseIf Not _melding.IsVisible OrElse _melding.Text = "" Then
                            Melding(VertaalFuncties.VtF($"Ticket {resultaat.Nummer} bewaard."), True)
                        End If
                        ' The list is reloaded first and then the detail is rebuilt, so the saved
                        ' task is highlighted in the fresh rows and shows its assigned number.
                        Await VernieuwAsync()
                        ToonTaak(If(bewaard, bewerkt))
                    Catch ex As Exception
                        ' Any exception from saving, reading back or refreshing ends up in the
                        ' form's error line.
                        fout.Text = ex.Message
                    Finally
                        bewaarknop.IsEnabled = True
                    End Try
                End Sub
            knoppenrij.Children.Add(bewaarknop)
        End If

        ' Horizontal scrolling is disabled so the form's star-sized columns follow the pane width.
        _detail.Child = New ScrollViewer With {.Content = lijst, .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled}
        ' Only a new task gets focus in its description, and this is skipped when
        ' Program.Schermafdruk is not empty.
        If t.Id = "" AndAlso Program.Schermafdruk = "" Then omschrijving.Focus()
    End Sub

    ''' <summary>
    ''' Stacks a label above a control; the optional explanation is attached as a tooltip on the
    ''' label, not on the control.
    ''' </summary>
    Private Shared Function Veld(ByVal label As String, ByVal c As Control,
                                 Optional ByVal uitleg As String = Nothing) As Control
        Dim kolom As New StackPanel With {.Spacing = 4}
        Dim tekst As TextBlock = Kaart.CreateTextBlock(label, "FieldLabel")
        If uitleg IsNot Nothing Then ToolTip.SetTip(tekst, uitleg)
        kolom.Children.Add(tekst)
        kolom.Children.Add(c)
        Return kolom
    End Function

    ''' <summary>
    ''' Three equal star columns with 12-pixel gaps; a, b and c go to columns 0, 2 and 4.
    ''' </summary>
    Private Shared Function Rij3(ByVal a As Control, ByVal b As Control, ByVal c As Control) As Control
        Dim raster As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,12,*,12,*")}
        raster.Children.Add(a)
        Grid.SetColumn(b, 2)
        raster.Children.Add(b)
        Grid.SetColumn(c, 4)
        raster.Children.Add(c)
        Return raster
    End Function

    ''' <summary> Een keuzelijst met bovenaan een streep, gekozen als de waarde
    ''' niet in de lijst staat. </summary>
    Private Shared Function CodeKeuze(ByVal lijst As List(Of Keuze), ByVal waarde As Integer, ByVal bewerk As Boolean) As ComboBox
        ' The dash at index 0 shifts each option by one. For example, with options (1 low, 3
        ' high), value 3 is found at 1 and selected as 2; an unknown value such as 7 selects the
        ' dash.
        Dim opties As New List(Of String) From {"—"}
        opties.AddRange(lijst.Select(Function(k) k.Tekst))
        Dim i As Integer = lijst.FindIndex(Function(k) k.Waarde = waarde)
        Return New ComboBox With {.ItemsSource = opties, .SelectedIndex = If(i >= 0, i + 1, 0),
                                  .HorizontalAlignment = HorizontalAlignment.Stretch, .IsEnabled = bewerk}
    End Function

    ''' <summary>Het cijfer van de gekozen keuze; de streep geeft 0.</summary>
    Private Shared Function CodeWaarde(ByVal lijst As List(Of Keuze), ByVal c As ComboBox) As Integer
        ' The reverse of CodeKeuze: selected index 2 reads option 1, giving 3, while the dash or
        ' no selection gives 0.
        Return If(c.SelectedIndex <= 0, 0, lijst(c.SelectedIndex - 1).Waarde)
    End Function

    ''' <summary>
    ''' A text-only button styled like a link; the Action is run synchronously on click.
    ''' </summary>
    Private Shared Function Link(ByVal tekst As String, ByVal klik As Action) As Control
        Dim b As New Button With {.Content = tekst, .Padding = New Thickness(0), .Margin = New Thickness(0, 4, 14, 0),
                                  .Background = Brushes.Transparent, .BorderThickness = New Thickness(0),
                                  .Foreground = Thema.Borstel("#0A72C2"), .Cursor = New Cursor(StandardCursorType.Hand)}
        AddHandler b.Click, Sub(s, e) klik()
        Return b
    End Function

#End Region

#Region "Laden en bewaren"

    ''' <summary>
    ''' The order matters: the choice lists must be loaded before the first list load (see the
    ''' constructor), and the task to open is fetched only after the list exists so its row can be
    ''' highlighted.
    ''' </summary>
    Private Async Function LaadAsync() As Task
        Try
            _keuzes = Await _d.Taken.KeuzesAsync()
            Await VernieuwAsync()
            If _openNa <> "" Then
                Dim t As Taak = Await _d.Taken.HaalAsync(_openNa)
                ' A number that does not resolve to a task is silently skipped and the view just
                ' shows the list.
                If t IsNot Nothing Then ToonTaak(t)
            End If
        Catch ex As Exception
            ' Any failure in this sequence becomes one red message; whatever loaded before it
            ' stays on screen.
            Melding(VertaalFuncties.Vt("De taken konden niet geladen worden: ") & ex.Message, False)
        Finally
            ' TrySetResult tolerates being called more than once, and the Finally releases Geladen
            ' on both success and failure.
            _geladen.TrySetResult(True)
        End Try
    End Function

    ''' <summary>
    ''' Every filter change, save and finish ends up here; the current user's id, name and login are
    ''' passed so the service can apply the who filter.
    ''' </summary>
    Private Async Function VernieuwAsync() As Task
        Try
            Dim ik As Gebruiker = _d.Gebruiker
            ' Replacing _lijst before ToonLijst keeps the row drawing and the counter in step; on
            ' failure the old list stays and only a message is shown.
            _lijst = Await _d.Taken.LijstAsync(New TaakFilter With {.Wie = _wie, .Staat = _staat, .Tekst = If(_zoek.Text, "")}, ik.Id, ik.Naam, ik.Login)
            ToonLijst()
        Catch ex As Exception
            Melding(ex.Message, False)
        End Try
    End Function

    ''' <summary>
    ''' Shared by the row checkbox and the detail button; klaar is the target state, true to finish
    ''' and false to reopen.
    ''' </summary>
    Private Async Function AfwerkenAsync(ByVal t As Taak, ByVal klaar As Boolean) As Task
        Try
            Await _d.Taken.AfwerkenAsync(t.Id, klaar)
            Melding(If(klaar, VertaalFuncties.VtF($"Ticket {t.Id} afgewerkt."), VertaalFuncties.VtF($"Ticket {t.Id} staat terug open.")), True)
            Await VernieuwAsync()
            ' The detail is rebuilt from a fresh read only if it shows this task, so finishing
            ' another row does not replace the open detail.
            If _huidig IsNot Nothing AndAlso _huidig.Id = t.Id Then ToonTaak(Await _d.Taken.HaalAsync(t.Id))
        Catch ex As Exception
            Melding(ex.Message, False)
        End Try
    End Function

    ''' <summary> Maakt van een taak een werkbon voor de klant (en het project) van het
    ''' ticket, met de omschrijving en het memo; het ticket verwijst daarna naar de
    ''' werkbon, die meteen opengaat. </summary>
    Private Async Function NaarWerkbonAsync(ByVal t As Taak, ByVal knop As Button) As Task
        ' Without a client no werkbon can be made, so the user is told and nothing is changed.
        If t.RelatieId = 0 Then
            Await Dialoog.VraagAsync(Me, "Eerst een klant",
                "Een werkbon is altijd voor een klant. Vul bij dit ticket een project in (de klant komt mee) en bewaar, of kies de klant in TALTENIX.",
                {"OK"})
            Exit Function
        End If
        Dim bron As String = t.Klant & If(t.ProjectId <> "", VertaalFuncties.VtF($", project {t.ProjectId}"), "")
        ' VraagAsync returns the index of the chosen button; only 1, the second button "Werkbon
        ' maken", goes on, and closing or cancelling stops.
        If Await Dialoog.VraagAsync(Me, "Werkbon maken?",
            VertaalFuncties.VtF($"Voor {bron}. De omschrijving en het memo gaan mee. Het ticket komt op ‘Bezig’ en verwijst naar de werkbon, die meteen opengaat."),
            {"Annuleren", "Werkbon maken"}) <> 1 Then Exit Function
        ' The button is disabled during the whole sequence and re-enabled in Finally.
        knop.IsEnabled = False
        Try
            ' A new werkbon is started for the client; Nothing is read as the client no longer
            ' existing.
            Dim wb As Werkbon = Await _d.Werkbonnen.NieuwAsync(t.RelatieId)
            If wb Is Nothing Then
                Melding("De klant van dit ticket bestaat niet meer.", False)
                Exit Function
            End If
            ' The same stored default switches both standard invoicing and kilometre invoicing on
            ' or off.
            Dim standaard As Boolean = Documentopties.Lees(WerkbonBron.WerkbonOpties, "StandardInvoice")
            wb.StandaardFactureren = standaard : wb.KmFactureren = standaard
            wb.NaarCloud = Documentopties.Lees(WerkbonBron.WerkbonOpties, "StandardFlSent")
            ' The task's description and memo go into the werkbon's two remark fields.
            wb.Opmerking1 = t.Omschrijving : wb.Opmerking2 = t.Memo
            Dim resultaat As DocumentResultaat = Await _d.Werkbonnen.BewaarAsync(wb)
            If resultaat.Fout <> "" Then
                Melding(VertaalFuncties.Vt("Werkbon niet gemaakt: ") & resultaat.Fout, False)
                Exit Function
            End If
            ' The task is linked to the werkbon only after the werkbon is saved, so a failed save
            ' leaves the task unchanged.
            Await _d.Taken.NaarWerkbonAsync(t.Id, resultaat.Nummer)
            Melding(VertaalFuncties.VtF($"Werkbon {resultaat.Nummer} gemaakt voor ticket {t.Id}."), True)
            ' Navigating away opens the new werkbon; this view is not refreshed first.
            _d.Ga(VerkoopdocumentView.Werkbon(_d, resultaat.Nummer))
        Catch ex As Exception
            Melding(VertaalFuncties.Vt("Werkbon maken lukte niet: ") & ex.Message, False)
        Finally
            knop.IsEnabled = True
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Builds the fixed layout once: a framed grid with a 420-pixel list column and a star-sized
    ''' detail column, with the status line docked below the frame.
    ''' </summary>
    Private Sub Bouw()
        Dim kader As New Border With {.CornerRadius = New CornerRadius(12), .BorderThickness = New Thickness(1),
                                      .ClipToBounds = True}
        ' Background and border are bound to theme resources, so they change along with the active
        ' theme.
        kader.Bind(Border.BackgroundProperty, kader.GetResourceObservable("AppWhite"))
        kader.Bind(Border.BorderBrushProperty, kader.GetResourceObservable("Line"))
        Dim onderdelen As New Grid With {.ColumnDefinitions = New ColumnDefinitions("420,*")}
        kader.Child = onderdelen

        ' Links: titel, nieuwe, keuzes, zoeken en de lijst (met taken)
        Dim links As New DockPanel
        Dim midden As New Border With {.BorderThickness = New Thickness(0, 0, 1, 0)}
        midden.Child = links
        midden.Bind(Border.BorderBrushProperty, midden.GetResourceObservable("Line"))
        Dim hoofd As New StackPanel
        Dim koppenrij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(18, 16, 14, 10)}
        Dim titelBlok As New StackPanel
        titelBlok.Children.Add(Kaart.CreateTextBlock("Taken", "PageTitle"))
        titelBlok.Children.Add(Ouder.Los(_teller))
        koppenrij.Children.Add(titelBlok)
        ' The new-task button is added only when creation is allowed; it calls Nieuw, which checks
        ' the right again.
        If MagNieuw Then
            Dim nieuwKnop As New Button With {.Content = "+ Nieuwe taak", .VerticalAlignment = VerticalAlignment.Center}
            nieuwKnop.Classes.Add("Primary")
            nieuwKnop.Classes.Add("Nieuw")
            ToolTip.SetTip(nieuwKnop, "Een nieuw ticket, voor jezelf of een collega (Ctrl+N)")
            AddHandler nieuwKnop.Click, Sub(s, e) Nieuw()
            Grid.SetColumn(nieuwKnop, 1)
            koppenrij.Children.Add(nieuwKnop)
        End If
        hoofd.Children.Add(koppenrij)
        ' Fills the who and state rows before they are placed in the header.
        VulKeuzeKnoppen()
        hoofd.Children.Add(Ouder.Los(_wieKnoppen))
        hoofd.Children.Add(Ouder.Los(_staatKnoppen))
        hoofd.Children.Add(Ouder.Los(_zoek))
        DockPanel.SetDock(hoofd, Dock.Top)
        links.Children.Add(hoofd)
        ' Added last and without a Dock, so the scrolling rows fill the rest of the left pane
        ' below the header.
        links.Children.Add(New ScrollViewer With {.Content = _rijen, .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled})
        AddHandler _zoek.KeyUp, Async Sub(s, e)
                                    ' Refreshes on Enter, on an empty box or from three characters
                                    ' on; for example, typing "ab" does nothing while "abc"
                                    ' refreshes on each key.
                                    If e.Key <> Key.Enter AndAlso (If(_zoek.Text, "").Length <> 0 AndAlso If(_zoek.Text, "").Length < 3) Then Exit Sub
                                    Await VernieuwAsync()
                                End Sub

        ' Rechts: het detail
        onderdelen.Children.Add(midden)
        ' The detail Border lives in column 1 for the view's whole life; ToonTaak only swaps its
        ' Child.
        Grid.SetColumn(_detail, 1)
        _detail.Child = Kaart.Leeg("Kies links een taak, of maak een nieuwe.", "taken")
        onderdelen.Children.Add(Ouder.Los(_detail))

        Dim geheel As New DockPanel
        ' The message line is docked at the bottom and starts hidden; Melding shows it as soon as
        ' it gets text.
        DockPanel.SetDock(_melding, Dock.Bottom)
        _melding.Margin = New Thickness(4, 6, 0, 0)
        _melding.IsVisible = False
        geheel.Children.Add(Ouder.Los(_melding))
        geheel.Children.Add(kader)

        Content = geheel
    End Sub

End Class
