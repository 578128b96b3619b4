' Builds the automation screen in code: a header with run controls, a status line, and tabs for
' rule cards, ready-made examples and the run log. LaadAsync pulls data from the automation
' service, first the document kinds into _soorten and then the rules. Every conversion of keys or
' status numbers into readable text goes through Soort, so the sentences and editor choices depend
' on that load. Rules are edited in BewerkAsync on a cloned rule inside a modal dialog loop, and
' each successful save, delete or toggle ends with LaadAsync, which rebuilds the cards from stored
' data. The log grid reloads when its tab is selected, after a manual round, or from its refresh
' button.
Imports System.Text.Json
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Afdrukken
Imports PrivoNix.Automatisatie
Imports PrivoNix.Data.Automatisatie

''' <summary>
''' Het automatisatiescherm: de regels in kaarten, de voorbeelden en het logboek.
''' </summary>
Public Class AutomatisatiesView
    Inherits UserControl

    ''' <summary>
    ''' Value/label pair for the combo boxes. The box shows Tekst through ToString, while Waarde is
    ''' what gets written into the rule; Kies and Gekozen match and read options by Waarde.
    ''' </summary>
    Private Class Optie
        Public Property Waarde As String = ""
        Public Property Tekst As String = ""
        Public Overrides Function ToString() As String
            Return Tekst
        End Function
    End Class

    ''' <summary>
    ''' Service container passed in by the caller. Rule loading and saving, the log, the Slack check
    ''' and manual rounds all go through it.
    ''' </summary>
    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Holds one card per stored rule; LaadAsync clears and refills it after every change.
    ''' </summary>
    Private ReadOnly _regels As New StackPanel With {.Spacing = 8}
    Private ReadOnly _voorbeelden As New StackPanel With {.Spacing = 8}
    ''' <summary>
    ''' Read-only log grid with hand-defined columns; LaadLogAsync replaces its ItemsSource as a
    ''' whole.
    ''' </summary>
    Private ReadOnly _log As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True}
    ''' <summary>
    ''' Shared status line. ToonStaat writes the run state here, and a failing load or save
    ''' overwrites it with the error message until the next ToonStaat.
    ''' </summary>
    Private ReadOnly _staat As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' Document kinds with their statuses, states, dates and allowed actions. LaadAsync replaces
    ''' this list on every load, and it holds nothing before the first load finishes, which is why
    ''' Soort has a fallback.
    ''' </summary>
    Private _soorten As New List(Of AutoSoort)

    Public Sub New(diensten As Diensten)
        _diensten = diensten

        Dim kop As New StackPanel With {.Spacing = 4}
        kop.Children.Add(Kaart.CreateTextBlock("Automatisaties", "PageTitle"))
        Dim ondertitel = Kaart.CreateTextBlock("Wanneer de status van een document wijzigt (ook in TALTENIX), of een aantal dagen voor of na een datum, doet het ERP iets: een status zetten, mailen, een taak maken, een orderbevestiging of werkbon maken, … Een nieuwe regel staat in proefmodus.", "PageSubtitle")
        ondertitel.TextWrapping = TextWrapping.Wrap
        kop.Children.Add(ondertitel)

        ' The checkbox starts from the stored per-pc setting. Toggling it stores the choice first
        ' and then starts or stops the in-process runner, so the setting and the running state
        ' stay in step.
        Dim proef As New CheckBox With {.Content = "Op deze pc uitvoeren (elke minuut)",
                                        .IsChecked = Instellingen.Huidig.AutomatisatiesUitvoeren}
        ToolTip.SetTip(proef, "Terwijl het ERP op deze pc openstaat. Voor als niemand het ERP openheeft: Windows Taakplanner (onderaan het tabblad Regels). Meerdere pc's mag: elke wijziging wordt maar één keer uitgevoerd. Mails vertrekken via Outlook van die pc.")
        AddHandler proef.IsCheckedChanged, Sub(s, e)
                                               Instellingen.BewaarAutomatisaties(proef.IsChecked.GetValueOrDefault())
                                               If proef.IsChecked.GetValueOrDefault() Then Automatisaties.Start(_diensten) Else Automatisaties.Stopzetten()
                                               ' Refresh the status line so the new setting shows
                                               ' at once.
                                               ToonStaat()
                                           End Sub
        Dim nu As New Button With {.Content = "Nu een ronde uitvoeren"}
        nu.Classes.Add("Secondary")
        ' The button is disabled while the round runs, so a second click on this screen cannot
        ' start an overlapping round. Afterwards the status line and the log show what the round
        ' did.
        AddHandler nu.Click, Async Sub(s, e)
                                 nu.IsEnabled = False
                                 Await Automatisaties.RondeAsync(_diensten)
                                 nu.IsEnabled = True
                                 ToonStaat()
                                 Await LaadLogAsync()
                             End Sub
        Dim nieuw As New Button With {.Content = "+  Nieuwe regel"}
        nieuw.Classes.Add("Primary")
        ' A new rule starts active and in trial mode, with no Id set, so BewerkAsync treats it as
        ' new.
        AddHandler nieuw.Click, Async Sub(s, e) Await BewerkAsync(New AutoRegel With {.Proef = True, .Actief = True})

        Dim rechts As New StackPanel With {.Orientation = Avalonia.Layout.Orientation.Horizontal, .Spacing = 10, .VerticalAlignment = Avalonia.Layout.VerticalAlignment.Top}
        rechts.Children.Add(proef)
        rechts.Children.Add(nu)
        rechts.Children.Add(nieuw)

        ' Two-column header: the title text stretches, and the controls take their natural width
        ' on the right.
        Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(0, 0, 0, 8)}
        rij.Children.Add(kop)
        Grid.SetColumn(rechts, 1)
        rij.Children.Add(rechts)

        ' The Tijd column formats its value as day/month plus time with seconds; the other columns
        ' show values without a format string.
        _log.Columns.Add(Kolom.Tekst("Tijd", "Tijd", 130, 0, "{0:dd/MM HH:mm:ss}"))
        _log.Columns.Add(Kolom.Tekst("Regel", "Regel", 160, 0, Nothing))
        _log.Columns.Add(Kolom.Tekst("Document", "Id", 110, 0, Nothing))
        _log.Columns.Add(Kolom.Tekst("Wanneer", "Wijziging", 200, 0, Nothing))
        _log.Columns.Add(Kolom.Lang("Actie", "Actie", 220, Nothing, 2, True))
        _log.Columns.Add(Kolom.Tekst("Uitkomst", "Uitkomst", 90, 0, Nothing))
        _log.Columns.Add(Kolom.Lang("Melding", "Melding", 180, Nothing, 1, True))
        _log.Columns.Add(Kolom.Tekst("Pc", "Pc", 110, 0, Nothing))
        Dim vernieuwen As New Button With {.Content = "Vernieuwen", .HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Left, .Margin = New Thickness(0, 0, 0, 8)}
        vernieuwen.Classes.Add("Secondary")
        AddHandler vernieuwen.Click, Async Sub(s, e) Await LaadLogAsync()
        ' The refresh button is docked on top, and the grid, added last, fills the rest of the
        ' DockPanel.
        Dim logboek As New DockPanel
        DockPanel.SetDock(vernieuwen, Dock.Top)
        logboek.Children.Add(vernieuwen)
        logboek.Children.Add(_log)

        Dim regelsTab As New StackPanel With {.Spacing = 14}
        regelsTab.Children.Add(_regels)
        regelsTab.Children.Add(TaakplannerKaart())

        Dim tabs As New TabControl With {.Padding = New Thickness(0, 10, 0, 0)}
        tabs.Items.Add(New TabItem With {.Header = VertaalFuncties.Vt("Regels", "automatisaties"), .FontSize = 14, .Content = New ScrollViewer With {.Content = regelsTab}})
        tabs.Items.Add(New TabItem With {.Header = "Voorbeelden", .FontSize = 14, .Content = New ScrollViewer With {.Content = _voorbeelden}})
        Dim logtab As New TabItem With {.Header = "Logboek", .FontSize = 14, .Content = logboek}
        tabs.Items.Add(logtab)
        ' SelectionChanged is a routed event that also bubbles up from combo boxes and grids
        ' inside the tabs. The log therefore reloads only for changes raised by the TabControl
        ' itself that land on the log tab.
        AddHandler tabs.SelectionChanged, Async Sub(s, e)
                                              If e.Source Is tabs AndAlso tabs.SelectedItem Is logtab Then Await LaadLogAsync()
                                          End Sub

        ' Rows: header, status line, then the tabs taking the remaining height.
        Dim raster As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,*")}
        raster.Children.Add(rij)
        _staat.Margin = New Thickness(0, 0, 0, 4)
        Grid.SetRow(_staat, 1)
        raster.Children.Add(_staat)
        Grid.SetRow(tabs, 2)
        raster.Children.Add(tabs)
        Content = raster
        ' The status line is filled right away from local settings. The data load is posted to the
        ' UI thread so it runs after the constructor returns, and LaadAsync handles its own
        ' errors.
        ToonStaat()
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub


    ''' <summary>
    ''' Status line in two parts: whether this pc runs the rules, taken from the stored setting,
    ''' and, once LaatsteTijd has a value, the time and message of the last round, e.g. "Laatste
    ''' ronde 14:05:00: &lt;melding&gt;".
    ''' </summary>
    Private Sub ToonStaat()
        _staat.Text = (If(Instellingen.Huidig.AutomatisatiesUitvoeren, VertaalFuncties.Vt("Deze pc voert de regels elke minuut uit."), VertaalFuncties.Vt("Deze pc voert de regels niet uit (vinkje hierboven, of Windows Taakplanner)."))) &
            If(Automatisaties.LaatsteTijd.HasValue, VertaalFuncties.VtF($" Laatste ronde {Automatisaties.LaatsteTijd.Value:HH:mm:ss}: {Automatisaties.Laatste?.Melding}"), "")
    End Sub

    ''' <summary>
    ''' Finds a document kind by key. An unknown key, or any key before _soorten is loaded, yields a
    ''' new kind whose key and name are both the key, so sentences show the raw key as the kind's
    ''' name.
    ''' </summary>
    Private Function Soort(s As String) As AutoSoort
        Return If(_soorten.FirstOrDefault(Function(x) x.Sleutel = s), New AutoSoort With {.Sleutel = s, .Naam = s})
    End Function

    ''' <summary>
    ''' Turns a stored status number into its name for that kind. Non-numeric values such as state
    ''' names come back unchanged, and a number with no named status also shows as raw text: with
    ''' status (3, Verstuurd), "3" gives Verstuurd and "7" gives "7".
    ''' </summary>
    Private Function StatusTekst(soortSleutel As String, waarde As String) As String
        Dim i As Integer
        If Not Integer.TryParse(waarde, i) Then Return waarde
        Dim naam = Soort(soortSleutel).Statussen.FirstOrDefault(Function(x) x.Item1 = i).Item2
        Return If(String.IsNullOrEmpty(naam), waarde, naam)
    End Function

    ''' <summary>
    ''' Same fallback for date keys: the kind's label for that date when it has one, otherwise the
    ''' key itself.
    ''' </summary>
    Private Function DatumNaam(soortSleutel As String, k As String) As String
        Dim naam = Soort(soortSleutel).Datums.FirstOrDefault(Function(x) x.Item1 = k).Item2
        Return If(String.IsNullOrEmpty(naam), k, naam)
    End Function

    ''' <summary>
    ''' Short phrase per action, used inside the rule sentence. A status action aimed at zelf looks
    ''' up status names in the rule's own kind, otherwise in the target kind. For order actions
    ''' Dagen doubles as a flag, and 1 adds the project note. Any action kind not listed, including
    ''' taak, gets the task phrase.
    ''' </summary>
    Private Function ActieZin(r As AutoRegel, a As AutoActie) As String
        Select Case a.Soort
            Case "status"
                Dim bij = If(a.Doel = "zelf", r.Soort, a.Doel)
                Dim wie = If(a.Doel = "zelf", VertaalFuncties.Vt("zelf"), VertaalFuncties.VtF($"het {VertaalFuncties.Vt(Soort(a.Doel).Naam).ToLowerInvariant()}"))
                Return VertaalFuncties.VtF($"{wie} op ""{StatusTekst(bij, CStr(a.Status))}""")
            Case "mail" : Return VertaalFuncties.VtF($"mail aan {a.Aan}")
            Case "slack" : Return $"Slack {If(a.Aan <> "", a.Aan, "(webhook)")}"
            Case "opvolgen" : Return VertaalFuncties.VtF($"opvolgen over {a.Dagen} dag(en)")
            ' On an orderbevestiging rule the order action means preparing the work; on other
            ' kinds it creates an order confirmation.
            Case "order" : Return If(r.Soort = "orderbevestiging", VertaalFuncties.Vt("werkvoorbereiding maken"), VertaalFuncties.Vt("orderbevestiging maken") & If(a.Dagen = 1, VertaalFuncties.Vt(" (met project)"), ""))
            Case "werkbon" : Return VertaalFuncties.Vt("werkbon maken voor de beurt")
            Case Else : Return VertaalFuncties.VtF($"taak voor {If(a.Aan <> "", a.Aan, VertaalFuncties.Vt("wie het document wijzigde"))}")
        End Select
    End Function

    ''' <summary>
    ''' Builds the readable sentence shown on a rule card from the rule's fields and the actions'
    ''' phrases, joined by commas.
    ''' </summary>
    Private Function Zin(r As AutoRegel) As String
        Dim acties = String.Join(", ", r.Acties.Select(Function(a) ActieZin(r, a)))
        Dim naam = VertaalFuncties.Vt(Soort(r.Soort).Naam).ToLowerInvariant()
        If r.Trigger = "tijd" Then
            ' For time rules a non-empty Naar adds a "still has" condition; Veld decides whether
            ' Naar is read as a state name or as a status number to look up.
            Dim voorwaarde = If(r.Naar = "", "", If(r.Veld = "toestand", VertaalFuncties.VtF($" die nog ""{VertaalFuncties.Vt(r.Naar)}"" heeft"), VertaalFuncties.VtF($" die nog status ""{StatusTekst(r.Soort, r.Naar)}"" heeft")))
            Dim datum = VertaalFuncties.Vt(DatumNaam(r.Soort, r.Datum))
            ' The sign of Dagen picks the wording. With date key beurt, Dagen -14 gives "14
            ' dag(en) voor de <label>", 14 gives "14 dag(en) na de <label>", and 0 gives "Op de
            ' <label>".
            Dim wanneer = If(r.Dagen = 0, VertaalFuncties.VtF($"Op de {datum}"), If(r.Dagen < 0, VertaalFuncties.VtF($"{Math.Abs(r.Dagen)} dag(en) voor de {datum}"), VertaalFuncties.VtF($"{Math.Abs(r.Dagen)} dag(en) na de {datum}")))
            Return VertaalFuncties.VtF($"{wanneer} van een {naam}{voorwaarde}: {acties}.")
        Else
            ' Change rules name the target value and, when Van is set, the starting value in
            ' brackets. Both follow the same state-or-status rule as Naar.
            Dim naar = If(r.Veld = "toestand", VertaalFuncties.Vt(r.Naar), StatusTekst(r.Soort, r.Naar))
            Dim van = If(r.Van = "", "", VertaalFuncties.VtF($" (van {If(r.Veld = "toestand", VertaalFuncties.Vt(r.Van), StatusTekst(r.Soort, r.Van))})"))
            Return If(r.Veld = "toestand", VertaalFuncties.VtF($"Wanneer een {naam} ""{naar}"" krijgt{van}: {acties}."), VertaalFuncties.VtF($"Wanneer een {naam} de status ""{naar}"" krijgt{van}: {acties}."))
        End If
    End Function

    ''' <summary>
    ''' Card for one stored rule: name, badge (Uit when inactive, otherwise Proefmodus or Actief),
    ''' sentence, last-change info and buttons. The card's handlers change the rule object held by
    ''' the card and save it directly, without the editor dialog.
    ''' </summary>
    Private Function Regelkaart(r As AutoRegel) As Control
        Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        Dim tekst As New StackPanel With {.Spacing = 3}
        Dim kop As New StackPanel With {.Orientation = Avalonia.Layout.Orientation.Horizontal, .Spacing = 8}
        kop.Children.Add(New TextBlock With {.Text = r.Naam, .FontWeight = FontWeight.SemiBold, .FontSize = 14})
        kop.Children.Add(Kaart.Badge(If(Not r.Actief, "Uit", If(r.Proef, "Proefmodus", "Actief"))))
        tekst.Children.Add(kop)
        tekst.Children.Add(New TextBlock With {.Text = Zin(r), .TextWrapping = TextWrapping.Wrap})
        If r.GewijzigdOp.HasValue Then tekst.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"Gewijzigd {r.GewijzigdOp.Value:dd/MM/yyyy HH:mm} door {r.GewijzigdDoor}"), "Muted"))
        rij.Children.Add(tekst)
        Dim knoppen As New StackPanel With {.Orientation = Avalonia.Layout.Orientation.Horizontal, .Spacing = 6, .VerticalAlignment = Avalonia.Layout.VerticalAlignment.Top}
        Dim bewerk As New Button With {.Content = "Bewerken"}
        bewerk.Classes.Add("Secondary")
        AddHandler bewerk.Click, Async Sub(s, e) Await BewerkAsync(r)
        knoppen.Children.Add(bewerk)
        ' Only active rules still in trial mode get the button that takes them out of trial mode.
        If r.Proef AndAlso r.Actief Then
            Dim echt As New Button With {.Content = "Echt uitvoeren"}
            echt.Classes.Add("Primary")
            ToolTip.SetTip(echt, "Uit proefmodus: vanaf nu voert de regel zijn acties echt uit. Kijk eerst in het logboek wat hij zou doen.")
            AddHandler echt.Click, Async Sub(s, e)
                                       ' VraagAsync returns the index of the pressed button, and
                                       ' only 1, the second button, goes on.
                                       If Await Dialoog.VraagAsync(Me, "Echt uitvoeren?", VertaalFuncties.VtF($"""{r.Naam}"" voert vanaf nu zijn acties echt uit."),
                                                                   {"Annuleren", "Echt uitvoeren"}) <> 1 Then Return
                                       ' The flag changes before saving so the stored rule carries
                                       ' it. On failure it is set back, so the card's object
                                       ' matches storage, and the error goes to the status line
                                       ' with no reload.
                                       r.Proef = False
                                       Try
                                           Await _diensten.Automatisatie.BewaarRegelAsync(r)
                                       Catch ex As Exception
                                           r.Proef = True
                                           _staat.Text = VertaalFuncties.Vt("Bewaren lukte niet: ") & ex.Message
                                           Return
                                       End Try
                                       ' The reload rebuilds all cards, so this card and its
                                       ' buttons are replaced by ones that reflect the saved
                                       ' flags.
                                       Await LaadAsync()
                                   End Sub
            knoppen.Children.Add(echt)
        End If
        Dim schakel As New Button With {.Content = If(r.Actief, "Uitzetten", "Aanzetten")}
        schakel.Classes.Add("Ghost")
        ' Toggle with the same save-then-revert pattern; flipping a second time restores the
        ' original value when the save fails.
        AddHandler schakel.Click, Async Sub(s, e)
                                      r.Actief = Not r.Actief
                                      Try
                                          Await _diensten.Automatisatie.BewaarRegelAsync(r)
                                      Catch ex As Exception
                                          r.Actief = Not r.Actief
                                          _staat.Text = VertaalFuncties.Vt("Bewaren lukte niet: ") & ex.Message
                                          Return
                                      End Try
                                      Await LaadAsync()
                                  End Sub
        knoppen.Children.Add(schakel)
        Grid.SetColumn(knoppen, 1)
        rij.Children.Add(knoppen)
        Dim rand As New Border With {.Child = rij, .Padding = New Thickness(16, 12)}
        rand.Classes.Add("Card")
        Return rand
    End Function

    ' Statusnummer van de eerste status op dit document waarvan de naam een van de woorden bevat; leeg als er geen is.
    Private Function StatusMet(soortSleutel As String, ParamArray woorden() As String) As String
        ' Order follows the kind's status list, not the word order. With statuses (1, Besteld)
        ' then (2, Gewonnen), the call with gewonnen, goedgekeurd, besteld, akkoord returns 1,
        ' because Besteld comes first and contains one of the words. Matching ignores case and
        ' accepts substrings.
        Dim status = Soort(soortSleutel).Statussen.FirstOrDefault(Function(x) woorden.Any(Function(w) x.Item2.Contains(w, StringComparison.OrdinalIgnoreCase)))
        ' A result without a name counts as no match and gives an empty value. The example rule
        ' then has no target status until the user picks one.
        Return If(Not String.IsNullOrEmpty(status.Item2), CStr(status.Item1), "")
    End Function

    ''' <summary>
    ''' Built-in example rules, created anew on every call. StatusMet reads _soorten, so the results
    ''' depend on the last load. Some examples leave fields for the user: the mail recipient is
    ''' empty and the project status is 0, which the save checks in BewerkAsync refuse until they
    ''' are filled in (unless 0 is one of that kind's statuses).
    ''' </summary>
    Private Function Voorbeelden() As List(Of (Naam As String, Uitleg As String, Regel As AutoRegel))
        ' Helper that makes a task action with the given text; the @-words are the field
        ' placeholders that the editor's info text describes.
        Dim taak = Function(tekst As String) New AutoActie With {.Soort = "taak", .Tekst = tekst}
        Return New List(Of (Naam As String, Uitleg As String, Regel As AutoRegel)) From {
            ("Werkbon afgewerkt → factureren", "Wie de werkbon afwerkt (of de boekhouding: vul een login in) krijgt een taak om te factureren.",
             New AutoRegel With {.Naam = VertaalFuncties.Vt("Werkbon afgewerkt → factureren"), .Soort = "werkbon", .Veld = "toestand", .Naar = "Afgewerkt",
                .Acties = New List(Of AutoActie) From {taak(VertaalFuncties.Vt("Factureren: werkbon @nummer (@klant)"))}}),
            ("Offerte opvolgen na 14 dagen", "Twee weken na het versturen van een offerte: een taak om de klant te bellen.",
             New AutoRegel With {.Naam = VertaalFuncties.Vt("Offerte opvolgen na 14 dagen"), .Trigger = "tijd", .Soort = "offerte", .Datum = "verstuurd", .Dagen = 14,
                .Acties = New List(Of AutoActie) From {taak(VertaalFuncties.Vt("Offerte @nummer opvolgen bij @klant (@omschrijving)"))}}),
            ("Opvolgdatum offerte bereikt", "Op de opvolgdatum van een offerte: een taak voor wie de offerte laatst wijzigde.",
             New AutoRegel With {.Naam = VertaalFuncties.Vt("Opvolgdatum offerte"), .Trigger = "tijd", .Soort = "offerte", .Datum = "opvolgen", .Dagen = 0,
                .Acties = New List(Of AutoActie) From {taak(VertaalFuncties.Vt("Opvolgen: offerte @nummer (@klant)"))}}),
            ("Offerte gewonnen → orderbevestiging", "Krijgt een offerte de status ""gewonnen"" (kies de juiste status), dan maakt het ERP de orderbevestiging (met dossier).",
             New AutoRegel With {.Naam = VertaalFuncties.Vt("Offerte gewonnen → orderbevestiging"), .Soort = "offerte", .Veld = "status",
                .Naar = StatusMet("offerte", "gewonnen", "goedgekeurd", "besteld", "akkoord"),
                .Acties = New List(Of AutoActie) From {New AutoActie With {.Soort = "order"}, taak(VertaalFuncties.Vt("Orderbevestiging gemaakt uit offerte @nummer (@klant)"))}}),
            ("Factuur 15 dagen vervallen", "Een factuur die 15 dagen over de vervaldag nog open staat: een mail naar de boekhouding (vul het adres in).",
             New AutoRegel With {.Naam = VertaalFuncties.Vt("Factuur 15 dagen vervallen"), .Trigger = "tijd", .Soort = "factuur", .Datum = "vervaldag", .Dagen = 15, .Veld = "toestand", .Naar = "Open",
                .Acties = New List(Of AutoActie) From {New AutoActie With {.Soort = "mail", .Aan = "", .Onderwerp = VertaalFuncties.Vt("Vervallen factuur @nummer (@klant)"),
                                                                           .Tekst = VertaalFuncties.Vt("Factuur @nummer van @klant staat 15 dagen na de vervaldag nog open.")}}}),
            ("Onderhoudsbeurt → werkbon 14 dagen vooraf", "Twee weken voor een geplande onderhoudsbeurt zonder werkbon: de werkbon maken (zoals Doorboeken → Werkbon).",
             New AutoRegel With {.Naam = VertaalFuncties.Vt("Onderhoudsbeurt → werkbon"), .Trigger = "tijd", .Soort = "onderhoud", .Datum = "beurt", .Dagen = -14,
                .Acties = New List(Of AutoActie) From {New AutoActie With {.Soort = "werkbon"}}}),
            ("Orderbevestiging afgewerkt → factureren", "Een afgewerkte orderbevestiging: een taak om te factureren.",
             New AutoRegel With {.Naam = VertaalFuncties.Vt("Order afgewerkt → factureren"), .Soort = "orderbevestiging", .Veld = "toestand", .Naar = "Afgewerkt",
                .Acties = New List(Of AutoActie) From {taak(VertaalFuncties.Vt("Factureren: orderbevestiging @nummer (@klant)"))}}),
            ("Werkbon afgewerkt → project bijwerken", "Een afgewerkte werkbon zet het gekoppelde project op een status naar keuze (bv. ""Te factureren"").",
             New AutoRegel With {.Naam = VertaalFuncties.Vt("Werkbon afgewerkt → project"), .Soort = "werkbon", .Veld = "toestand", .Naar = "Afgewerkt",
                .Acties = New List(Of AutoActie) From {New AutoActie With {.Soort = "status", .Doel = "project", .Status = 0}}})
        }
    End Function

    ''' <summary>
    ''' Rebuilds the examples tab from scratch: an intro line, then one card per example with a
    ''' button that opens it in the editor.
    ''' </summary>
    Private Sub ToonVoorbeelden()
        _voorbeelden.Children.Clear()
        Dim ondertitel = Kaart.CreateTextBlock("Een voorbeeld opent als nieuwe regel in proefmodus: pas aan wat nodig is (statussen, adressen, wie de taak krijgt) en bewaar.", "Muted")
        ondertitel.TextWrapping = TextWrapping.Wrap
        _voorbeelden.Children.Add(ondertitel)
        For Each voorbeeld In Voorbeelden()
            ' The loop variable is copied to a local for the click lambda.
            Dim v = voorbeeld
            Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
            Dim tekst As New StackPanel With {.Spacing = 3}
            tekst.Children.Add(New TextBlock With {.Text = v.Naam, .FontWeight = FontWeight.SemiBold, .FontSize = 14})
            Dim uitleg As New TextBlock With {.Text = v.Uitleg, .TextWrapping = TextWrapping.Wrap}
            tekst.Children.Add(uitleg)
            rij.Children.Add(tekst)
            Dim gebruik As New Button With {.Content = "Gebruiken…", .VerticalAlignment = Avalonia.Layout.VerticalAlignment.Top}
            gebruik.Classes.Add("Secondary")
            AddHandler gebruik.Click, Async Sub(s, e)
                                          ' The example is reset to an active trial rule with Id 0
                                          ' so the editor shows it as new and the save inserts it.
                                          ' BewerkAsync edits a clone, so only these three fields
                                          ' change on the example object itself.
                                          Dim kopie = v.Regel
                                          kopie.Proef = True
                                          kopie.Actief = True
                                          kopie.Id = 0
                                          Await BewerkAsync(kopie)
                                      End Sub
            Grid.SetColumn(gebruik, 1)
            rij.Children.Add(gebruik)
            Dim rand = New Border With {.Child = rij, .Padding = New Thickness(16, 12)}
            rand.Classes.Add("Card")
            _voorbeelden.Children.Add(rand)
        Next
    End Sub

    ' De keuzes voor de status of de toestand van een soort document, eventueel met een lege keuze vooraan.
    Private Function Opties(soortSleutel As String, veld As String, metLeeg As String) As List(Of Optie)
        Dim s = Soort(soortSleutel)
        ' States are plain strings used as both value and label. Statuses keep the number as text
        ' in Waarde and show the name.
        Dim lijstOpties = If(veld = "toestand",
                             s.Toestanden.Select(Function(t) New Optie With {.Waarde = t, .Tekst = t}).ToList(),
                             s.Statussen.Select(Function(x) New Optie With {.Waarde = CStr(x.Item1), .Tekst = x.Item2}).ToList())
        ' Optional leading choice with an empty Waarde, used for "no condition" or "any". Gekozen
        ' then returns an empty string, which the rule stores as no value.
        If metLeeg <> "" Then lijstOpties.Insert(0, New Optie With {.Waarde = "", .Tekst = metLeeg})
        Return lijstOpties
    End Function

    ' Kiest in de combobox de optie met die waarde (anders de eerste).
    Private Shared Sub Kies(c As ComboBox, waarde As String)
        ' A missing or non-Optie list clears the selection. A value that is not in the list
        ' selects index 0, because FindIndex gives -1 and Math.Max raises it to 0.
        Dim d = TryCast(c.ItemsSource, List(Of Optie))
        c.SelectedIndex = If(d Is Nothing, -1, Math.Max(0, d.FindIndex(Function(o) o.Waarde = waarde)))
    End Sub

    ''' <summary>
    ''' Value of the selected option, or an empty string when nothing or a non-Optie item is
    ''' selected.
    ''' </summary>
    Private Shared Function Gekozen(c As ComboBox) As String
        Return If(TryCast(c.SelectedItem, Optie)?.Waarde, "")
    End Function

    ''' <summary>
    ''' Arguments come in value, label pairs: Lijst("na", "dagen na de", "voor", "dagen voor de")
    ''' gives two options, so the count has to be even.
    ''' </summary>
    Private Shared Function Lijst(ParamArray paren() As String) As List(Of Optie)
        Dim r As New List(Of Optie)
        For i = 0 To paren.Length - 1 Step 2
            r.Add(New Optie With {.Waarde = paren(i), .Tekst = paren(i + 1)})
        Next
        Return r
    End Function

    ' Bouwt de actielijst van het bewerkvenster opnieuw op.
    Private Sub VulActies(paneel As StackPanel, r As AutoRegel, soortSleutel As String)
        ' Runs again after every add or remove, so the panel always mirrors r.Acties. The editors
        ' write straight into the action objects of the rule being edited.
        paneel.Children.Clear()
        ' Iterates a snapshot list; removals happen later, in click handlers that rebuild the
        ' whole panel.
        For Each a In r.Acties.ToList()
            Dim act = a
            Dim blok As New StackPanel With {.Spacing = 6}
            Dim kop As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
            kop.Children.Add(Kaart.CreateTextBlock(ActieTitel(a.Soort, soortSleutel), "FieldLabel"))
            Dim weg As New Button With {.Content = "✕"}
            weg.Classes.Add("Ghost")
            AddHandler weg.Click, Sub(s, e)
                                      r.Acties.Remove(act)
                                      VulActies(paneel, r, soortSleutel)
                                  End Sub
            Grid.SetColumn(weg, 1)
            kop.Children.Add(weg)
            blok.Children.Add(kop)
            Select Case a.Soort
                Case "status"
                    ' Target choices: the document itself first, then one entry per related kind
                    ' of the current kind.
                    Dim welkeSoort = New List(Of Optie) From {New Optie With {.Waarde = "zelf", .Tekst = "Dit document zelf"}}
                    welkeSoort.AddRange(Soort(soortSleutel).Verwant.Select(Function(v) New Optie With {.Waarde = v, .Tekst = VertaalFuncties.VtF($"Het gekoppelde {VertaalFuncties.Vt(Soort(v).Naam).ToLowerInvariant()}")}))
                    Dim doel As New ComboBox With {.ItemsSource = welkeSoort, .MinWidth = 220}
                    Dim status As New ComboBox With {.MinWidth = 220}
                    ' Status choices depend on the target: empty or zelf uses the rule's own kind,
                    ' otherwise the chosen related kind.
                    Dim vulStatus = Sub()
                                        Dim bij = If(Gekozen(doel) = "zelf" OrElse Gekozen(doel) = "", soortSleutel, Gekozen(doel))
                                        status.ItemsSource = Opties(bij, "status", "")
                                        Kies(status, CStr(a.Status))
                                    End Sub
                    ' The initial selections happen before the handlers are attached, so they do
                    ' not write back into the action.
                    Kies(doel, a.Doel)
                    vulStatus()
                    AddHandler doel.SelectionChanged, Sub(s, e)
                                                          a.Doel = Gekozen(doel)
                                                          vulStatus()
                                                      End Sub
                    AddHandler status.SelectionChanged, Sub(s, e)
                                                            Dim i As Integer
                                                            If Integer.TryParse(Gekozen(status), i) Then a.Status = i
                                                        End Sub
                    ' Because the handler was not attached yet, the shown status is copied into
                    ' the action here. If the stored number is not in the list, Kies shows the
                    ' first status and the action takes it: with statuses 2 and 5 and a stored 0,
                    ' the action becomes 2. With no statuses nothing is selected, the value stays,
                    ' and the save check refuses it.
                    Dim nr As Integer
                    If Integer.TryParse(Gekozen(status), nr) Then a.Status = nr
                    Dim rij As New StackPanel With {.Orientation = Avalonia.Layout.Orientation.Horizontal, .Spacing = 8}
                    rij.Children.Add(doel)
                    rij.Children.Add(New TextBlock With {.Text = "op status", .VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center})
                    rij.Children.Add(status)
                    blok.Children.Add(rij)
                Case "mail"
                    ' Each field gets a label, the current text, a setter fed on every change, the
                    ' multi-line flag and the field-picker flag; the recipient field has no
                    ' picker.
                    blok.Children.Add(Vak("Aan (e-mailadressen, gescheiden door ;)", a.Aan, Sub(t) act.Aan = t, False, False))
                    blok.Children.Add(Vak("Onderwerp", a.Onderwerp, Sub(t) act.Onderwerp = t, False, True))
                    blok.Children.Add(Vak("Tekst", a.Tekst, Sub(t) act.Tekst = t, True, True))
                Case "taak"
                    blok.Children.Add(Vak("Voor (login in TALTENIX; leeg = wie het document laatst wijzigde)", a.Aan, Sub(t) act.Aan = t, False, False))
                    blok.Children.Add(Vak("Tekst", a.Tekst, Sub(t) act.Tekst = t, True, True))
                Case "slack"
                    blok.Children.Add(Vak("Kanaal-id (leeg = de webhook uit Instellingen)", a.Aan, Sub(t) act.Aan = t, False, False))
                    blok.Children.Add(Vak("Bericht", a.Tekst, Sub(t) act.Tekst = t, True, True))
                Case "opvolgen"
                    ' Only whole numbers are taken; text that does not parse leaves the previous
                    ' Dagen.
                    blok.Children.Add(Vak("Opvolgdatum = vandaag + aantal dagen", CStr(a.Dagen), Sub(t)
                                                                                                    Dim d As Integer
                                                                                                    If Integer.TryParse(t.Trim(), d) Then act.Dagen = d
                                                                                                End Sub, False, False))
                Case "order"
                    If soortSleutel = "offerte" Then
                        ' Dagen doubles as the project flag for order actions, with 1 meaning also
                        ' create a project and 0 meaning not. The checkbox appears only on offerte
                        ' rules.
                        Dim project As New CheckBox With {.Content = "Ook een project maken (als de offerte er nog geen heeft)", .IsChecked = (a.Dagen = 1)}
                        AddHandler project.IsCheckedChanged, Sub(s, e) act.Dagen = If(project.IsChecked.GetValueOrDefault(), 1, 0)
                        blok.Children.Add(project)
                    End If
                    blok.Children.Add(Kaart.CreateTextBlock("Zoals Doorboeken in TALTENIX: met de goedgekeurde posten, een dossier als er nog geen is, en de offerte op goedgekeurd.", "Muted"))
                Case "werkbon"
                    blok.Children.Add(Kaart.CreateTextBlock("Zoals Doorboeken → Werkbon bij het contract: klant, adres en componenten van het contract, op de datum van de beurt.", "Muted"))
            End Select
            ' Each action sits in its own bordered box with a remove button in its header.
            Dim blokKaart = New Border With {.Child = blok, .Padding = New Thickness(12, 8), .CornerRadius = New CornerRadius(6), .BorderThickness = New Thickness(1),
                                             .BorderBrush = Thema.Borstel("#D5DBE1")}
            paneel.Children.Add(blokKaart)
        Next
        ' Hint text when the rule has no actions; the save checks do not require any action.
        If r.Acties.Count = 0 Then paneel.Children.Add(Kaart.CreateTextBlock("Nog geen acties: voeg er hieronder een toe.", "Muted"))
    End Sub

    ''' <summary>
    ''' Heading for each action box. The order heading depends on the rule's kind, as in ActieZin,
    ''' and any unknown action kind is labeled as a task.
    ''' </summary>
    Private Shared Function ActieTitel(soort As String, soortSleutel As String) As String
        Select Case soort
            Case "status" : Return "Status zetten"
            Case "mail" : Return "Mail sturen (via Outlook van de pc die de regels uitvoert)"
            Case "slack" : Return "Slack-bericht"
            Case "opvolgen" : Return "Opvolgdatum zetten"
            Case "order" : Return If(soortSleutel = "orderbevestiging", "Werkvoorbereiding maken", "Orderbevestiging maken")
            Case "werkbon" : Return "Werkbon maken voor de onderhoudsbeurt"
            Case Else : Return "Taak maken (in Mijn werk)"
        End Select
    End Function

    ''' <summary>
    ''' Labeled text box wired through the setter: every TextChanged passes the text, or an empty
    ''' string when null, to zet. Multi-line boxes accept Enter, wrap and are taller (70 instead of
    ''' 36). With velden set, Veldkeuze.Met wraps the box with the automation field list.
    ''' </summary>
    Private Shared Function Vak(label As String, waarde As String, zet As Action(Of String), Optional meerdere As Boolean = False, Optional velden As Boolean = False) As Control
        Dim blok As New StackPanel With {.Spacing = 2}
        blok.Children.Add(Kaart.CreateTextBlock(label, "Muted"))
        Dim velt As New TextBox With {.Text = waarde, .AcceptsReturn = meerdere,
                                      .TextWrapping = If(meerdere, TextWrapping.Wrap, TextWrapping.NoWrap), .MinHeight = If(meerdere, 70, 36)}
        AddHandler velt.TextChanged, Sub(s, e) zet(If(velt.Text, ""))
        blok.Children.Add(If(velden, Veldkeuze.Met(velt, MailVelden.Automatisatie), velt))
        Return blok
    End Function

    ''' <summary>
    ''' Replaces the grid rows with what LogboekAsync(500) returns. A failure goes to the status
    ''' line, so the exception does not escape the async event handlers that call this.
    ''' </summary>
    Private Async Function LaadLogAsync() As Task
        Try
            _log.ItemsSource = Await _diensten.Automatisatie.LogboekAsync(500)
        Catch ex As Exception
            _staat.Text = VertaalFuncties.Vt("Logboek laden mislukt: ") & ex.Message
        End Try
    End Function

    ' Het regelvenster: bewaren, verwijderen of annuleren.
    Private Async Function BewerkAsync(bron As AutoRegel) As Task
        ' Works on a copy made by a JSON round trip. Edits in the dialog, including added and
        ' removed actions, reach storage only on a successful save, and cancelling discards them.
        Dim r = JsonSerializer.Deserialize(Of AutoRegel)(JsonSerializer.Serialize(bron))
        ' The Id comes from the source so a save updates the existing rule; in this method 0 marks
        ' a new one.
        r.Id = bron.Id
        Dim naam As New TextBox With {.Text = r.Naam, .Watermark = "Naam, bv. ""Werkbon afgewerkt → project te factureren"""}
        Dim trigger As New ComboBox With {.ItemsSource = Lijst("wijziging", "Bij een wijziging", "tijd", "Op een datum"), .MinWidth = 170}
        Dim soortKeuze As New ComboBox With {.ItemsSource = _soorten, .MinWidth = 170}
        ' An unknown or empty kind key selects the first kind. With _soorten empty nothing is
        ' selected, and gekozenSoort falls back to werkbon.
        soortKeuze.SelectedIndex = Math.Max(0, _soorten.FindIndex(Function(x) x.Sleutel = r.Soort))
        Dim veld As New ComboBox With {.ItemsSource = Lijst("status", "de status", "toestand", "de toestand"), .MinWidth = 120}
        Dim naar As New ComboBox With {.MinWidth = 200}
        Dim van As New ComboBox With {.MinWidth = 200}
        Dim datum As New ComboBox With {.MinWidth = 200}
        ' Days are edited as a positive number plus a direction; the save rebuilds the sign.
        Dim dagen As New TextBox With {.Text = CStr(Math.Abs(r.Dagen)), .Width = 60, .TextAlignment = TextAlignment.Right}
        Dim richting As New ComboBox With {.ItemsSource = Lijst("na", "dagen na de", "voor", "dagen voor de"), .MinWidth = 130}
        Kies(richting, If(r.Dagen < 0, "voor", "na"))
        Dim ookNieuw As New CheckBox With {.Content = "Ook bij een nieuw document dat meteen zo staat", .IsChecked = r.OokNieuw}
        Dim ookVerleden As New CheckBox With {.Content = "Ook voor wat al voorbij was toen de regel gemaakt werd (anders enkel vanaf nu)", .IsChecked = r.OokVerleden}
        Dim proef As New CheckBox With {.Content = "Proefmodus (enkel in het logboek zetten wat de regel zou doen)", .IsChecked = r.Proef}
        Dim actief As New CheckBox With {.Content = "Actief", .IsChecked = r.Actief}
        Dim acties As New StackPanel With {.Spacing = 8}
        Dim actieKnoppen As New WrapPanel With {.Orientation = Avalonia.Layout.Orientation.Horizontal}
        ' Defaults to werkbon when no kind is selected.
        Dim gekozenSoort = Function() If(TryCast(soortKeuze.SelectedItem, AutoSoort)?.Sleutel, "werkbon")
        Dim isTijd = Function() Gekozen(trigger) = "tijd"
        Dim statusRij As New WrapPanel With {.Orientation = Avalonia.Layout.Orientation.Horizontal}
        Dim tijdRij As New WrapPanel With {.Orientation = Avalonia.Layout.Orientation.Horizontal}
        Dim wanneer = Kaart.CreateTextBlock("wanneer")
        Dim wordt = Kaart.CreateTextBlock("wordt")
        Dim vanLabel = Kaart.CreateTextBlock("van")
        ' Refreshes the condition controls for the selected kind and trigger. With behoud the
        ' stored rule's values are selected again (first display). After the user changes kind,
        ' field or trigger, every list jumps to its first option instead. Kinds without states are
        ' forced to status, and the field box is disabled.
        Dim verversVelden = Sub(behoud As Boolean)
                                Dim s = Soort(gekozenSoort())
                                If s.Toestanden.Count = 0 Then Kies(veld, "status")
                                veld.IsEnabled = s.Toestanden.Count > 0
                                Dim welkVeld = Gekozen(veld)
                                ' Only time rules get the empty "no condition" choice, so a change
                                ' rule always names a target value.
                                naar.ItemsSource = Opties(s.Sleutel, welkVeld, If(isTijd(), "(geen voorwaarde)", ""))
                                van.ItemsSource = Opties(s.Sleutel, welkVeld, "(om het even)")
                                datum.ItemsSource = s.Datums.Select(Function(x) New Optie With {.Waarde = x.Item1, .Tekst = x.Item2}).ToList()
                                If behoud Then
                                    Kies(naar, r.Naar)
                                    Kies(van, r.Van)
                                    Kies(datum, r.Datum)
                                Else
                                    naar.SelectedIndex = 0
                                    van.SelectedIndex = 0
                                    datum.SelectedIndex = 0
                                End If
                                ' Time rules show the days row and the past option and hide the
                                ' from-value and the new-document option; change rules do the
                                ' reverse.
                                tijdRij.IsVisible = isTijd()
                                wanneer.Text = If(isTijd(), "als", "wanneer")
                                wordt.Text = If(isTijd(), "nog is:", "wordt")
                                vanLabel.IsVisible = Not isTijd()
                                van.IsVisible = Not isTijd()
                                ookNieuw.IsVisible = Not isTijd()
                                ookVerleden.IsVisible = isTijd()
                            End Sub
        ' Rebuilds the add-action buttons: status, mail and task always, Slack only when a Slack
        ' service is set, and follow-up, order and work order only when the kind lists that
        ' action.
        Dim verversActies = Sub()
                                actieKnoppen.Children.Clear()
                                Dim s = Soort(gekozenSoort())
                                Dim voegKnopToe = Sub(tekst As String, maak As Func(Of AutoActie))
                                                      Dim knop As New Button With {.Content = tekst, .Margin = New Thickness(0, 0, 6, 6)}
                                                      knop.Classes.Add("Secondary")
                                                      AddHandler knop.Click, Sub(o, e)
                                                                                 ' Adding appends to the clone's list and redraws the
                                                                                 ' action boxes for the kind selected at that moment.
                                                                                 r.Acties.Add(maak())
                                                                                 VulActies(acties, r, gekozenSoort())
                                                                             End Sub
                                                      actieKnoppen.Children.Add(knop)
                                                  End Sub
                                voegKnopToe("+ Status zetten", Function() New AutoActie With {.Soort = "status", .Doel = "zelf"})
                                voegKnopToe("+ Mail", Function() New AutoActie With {.Soort = "mail", .Onderwerp = "@soort @nummer: @status", .Tekst = VertaalFuncties.Vt("@soort @nummer (@klant) staat nu op @status.")})
                                voegKnopToe("+ Taak", Function() New AutoActie With {.Soort = "taak", .Tekst = "@soort @nummer (@klant): @status"})
                                If _diensten.Slack IsNot Nothing Then voegKnopToe("+ Slack", Function() New AutoActie With {.Soort = "slack", .Tekst = "@soort @nummer (@klant): @status"})
                                If s.Acties.Contains("opvolgen") Then voegKnopToe("+ Opvolgdatum", Function() New AutoActie With {.Soort = "opvolgen", .Dagen = 7})
                                If s.Acties.Contains("order") Then voegKnopToe(If(s.Sleutel = "orderbevestiging", "+ Werkvoorbereiding maken", "+ Orderbevestiging maken"), Function() New AutoActie With {.Soort = "order"})
                                If s.Acties.Contains("werkbon") Then voegKnopToe("+ Werkbon maken (beurt)", Function() New AutoActie With {.Soort = "werkbon"})
                            End Sub
        ' The initial selections come before the handlers below are attached, so
        ' verversVelden(True) applies the stored values and nothing gets reset.
        Kies(trigger, If(r.Trigger = "tijd", "tijd", "wijziging"))
        Kies(veld, If(r.Veld = "", "status", r.Veld))
        verversVelden(True)
        verversActies()
        ' Changing the kind resets the conditions, the buttons and the action boxes. Existing
        ' actions stay in the list even when the new kind does not offer them.
        AddHandler soortKeuze.SelectionChanged, Sub(s, e)
                                                    verversVelden(False)
                                                    verversActies()
                                                    VulActies(acties, r, gekozenSoort())
                                                End Sub
        AddHandler veld.SelectionChanged, Sub(s, e) verversVelden(False)
        AddHandler trigger.SelectionChanged, Sub(s, e) verversVelden(False)
        VulActies(acties, r, gekozenSoort())

        ' Places controls in a wrapping row, centered vertically, with the same right and bottom
        ' spacing.
        Dim vulRij = Sub(rij As Panel, delen As Control())
                         For Each deel In delen
                             deel.VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center
                             deel.Margin = New Thickness(0, 0, 6, 6)
                             rij.Children.Add(deel)
                         Next
                     End Sub
        Dim eersteRij As New WrapPanel With {.Orientation = Avalonia.Layout.Orientation.Horizontal}
        vulRij(eersteRij, New Control() {trigger, Kaart.CreateTextBlock("van een"), soortKeuze})
        vulRij(tijdRij, New Control() {dagen, richting, datum})
        vulRij(statusRij, New Control() {wanneer, veld, wordt, naar, vanLabel, van})

        Dim formulier As New StackPanel With {.Spacing = 8}
        formulier.Children.Add(naam)
        formulier.Children.Add(eersteRij)
        formulier.Children.Add(tijdRij)
        formulier.Children.Add(statusRij)
        formulier.Children.Add(ookNieuw)
        formulier.Children.Add(ookVerleden)
        formulier.Children.Add(Kaart.CreateTextBlock("Dan:", "FieldLabel"))
        formulier.Children.Add(acties)
        formulier.Children.Add(actieKnoppen)
        Dim info = Kaart.CreateTextBlock("Velden zoals het nummer of de klant kies je met ‘@ Veld’ naast onderwerp en tekst; ze worden ingevuld voor het document.", "Muted")
        info.TextWrapping = TextWrapping.Wrap
        formulier.Children.Add(info)
        formulier.Children.Add(proef)
        formulier.Children.Add(actief)

        ' One scroll viewer holds the form for every pass of the loop, so values typed before a
        ' refused save are still there when the dialog reopens.
        Dim scroll As New ScrollViewer With {.Content = formulier, .MaxHeight = 660}
        ' The loop ends only on cancel, on delete or on a successful save; a declined delete or a
        ' failed save shows the form again.
        Do
            ' New rules have no delete button, so the same index points at different buttons:
            ' index 1 is Bewaren for a new rule but Annuleren for an existing one. A negative
            ' result, meaning the dialog was closed, counts as cancel.
            Dim knoppen = If(r.Id = 0, {"Annuleren", "Bewaren"}, {"Verwijderen", "Annuleren", "Bewaren"})
            Dim keuze = Await Dialoog.ToonAsync(Me, If(r.Id = 0, "Nieuwe regel", "Regel bewerken"), scroll, 920, knoppen)
            Dim knop = If(keuze < 0, "Annuleren", knoppen(keuze))
            If knop = "Annuleren" Then Return
            If knop = "Verwijderen" Then
                If Await Dialoog.VraagAsync(Me, "Regel verwijderen?", VertaalFuncties.VtF($"""{r.Naam}"" verwijderen? Het logboek blijft."), {"Annuleren", "Verwijderen"}) <> 1 Then Continue Do
                ' After confirmation the rule is deleted by Id and the cards reload.
                Await _diensten.Automatisatie.VerwijderRegelAsync(r.Id)
                Await LaadAsync()
                Return
            End If
            ' A days text that does not parse leaves aantal at 0, which turns a time rule into "on
            ' the date".
            Dim aantal As Integer
            Integer.TryParse(If(dagen.Text, "").Trim(), aantal)
            r.Naam = If(naam.Text, "").Trim()
            r.Trigger = Gekozen(trigger)
            r.Soort = gekozenSoort()
            r.Veld = Gekozen(veld)
            r.Naar = Gekozen(naar)
            ' Fields that do not apply to the chosen trigger are cleared: time rules keep no
            ' from-value, and change rules keep no date key.
            r.Van = If(isTijd(), "", Gekozen(van))
            r.Datum = If(isTijd(), Gekozen(datum), "")
            ' The sign encodes the direction: 14 with voor becomes -14, and with na it becomes 14.
            ' A typed -14 passes through Math.Abs first, so the direction box alone decides.
            r.Dagen = If(Gekozen(richting) = "voor", -Math.Abs(aantal), Math.Abs(aantal))
            r.OokNieuw = ookNieuw.IsChecked.GetValueOrDefault()
            r.OokVerleden = ookVerleden.IsChecked.GetValueOrDefault()
            r.Proef = proef.IsChecked.GetValueOrDefault()
            r.Actief = actief.IsChecked.GetValueOrDefault()
            Dim fout = ""
            Try
                ' These checks run before saving and share one error path with the save itself. A
                ' mail action needs an @ in its recipient, and every status action has to name a
                ' status that exists for its target kind (its own kind for zelf).
                If r.Acties.Any(Function(a) a.Soort = "mail" AndAlso Not a.Aan.Contains("@"c)) Then Throw New InvalidOperationException("Vul bij de mail een e-mailadres in.")
                If r.Acties.Any(Function(a) a.Soort = "status" AndAlso Not Opties(If(a.Doel = "zelf", r.Soort, a.Doel), "status", "").Any(Function(o) o.Waarde = CStr(a.Status))) Then
                    Throw New InvalidOperationException("Kies bij ""Status zetten"" een status.")
                End If
                ' The returned Id becomes the rule's Id, and on success the loop ends right after
                ' a reload.
                r.Id = Await _diensten.Automatisatie.BewaarRegelAsync(r)
            Catch ex As Exception
                fout = ex.Message
            End Try
            If fout = "" Then
                Await LaadAsync()
                Return
            End If
            ' The error appears in its own dialog, then the loop shows the form again.
            Await Dialoog.VraagAsync(Me, "Niet bewaard", fout, {"Terug"})
        Loop
    End Function

    ' Windows Taakplanner op deze pc: elke 5 minuten één ronde.
    Private Function TaakplannerKaart() As Control
        Dim blok As New StackPanel With {.Spacing = 6}
        blok.Children.Add(Kaart.CreateTextBlock("Ook als niemand het ERP openheeft: Windows Taakplanner", "SectionTitle"))
        Dim t = Kaart.CreateTextBlock("Op een pc die altijd aanstaat (met Outlook, voor de mails): elke 5 minuten één ronde. Dit is de opdracht:", "Muted")
        t.TextWrapping = TextWrapping.Wrap
        blok.Children.Add(t)
        ' Shows the exact command line for a scheduled run: the quoted path of the running
        ' executable followed by the arguments the automation module supplies. It is selectable
        ' text, so it can be copied.
        blok.Children.Add(New SelectableTextBlock With {.Text = $"""{Environment.ProcessPath}"" {Automatisaties.TaakplannerArgumenten()}",
                                                        .FontFamily = New FontFamily("Consolas"), .FontSize = 12, .TextWrapping = TextWrapping.Wrap})
        Dim zet As New Button With {.Content = "Op deze pc in Taakplanner zetten (elke 5 minuten)", .HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Left}
        zet.Classes.Add("Secondary")
        ' After confirmation, InTaakplanner returns an empty string on success or else the error
        ' text. The result dialog shows that text, or on success points to the log file path.
        AddHandler zet.Click, Async Sub(s, e)
                                  If Await Dialoog.VraagAsync(Me, "In Taakplanner zetten?", "Een taak in Windows Taakplanner voor jouw Windows-gebruiker: elke 5 minuten één ronde, zolang je aangemeld bent. Verwijderen kan in Taakplanner (""PRIVONIX automatisaties"").", {"Annuleren", "In Taakplanner zetten"}) <> 1 Then Return
                                  Dim fout = Automatisaties.InTaakplanner()
                                  Await Dialoog.VraagAsync(Me, "Taakplanner", If(fout = "", VertaalFuncties.VtF($"De taak staat in Taakplanner. Wat ze doet, zie je in het logboek en in {Automatisaties.Logbestand}."), VertaalFuncties.Vt("Niet gelukt: ") & fout), {"Sluiten"})
                              End Sub
        blok.Children.Add(zet)
        Dim rand = New Border With {.Child = blok, .Padding = New Thickness(16, 12)}
        rand.Classes.Add("Card")
        Return rand
    End Function

    ''' <summary>
    ''' Kinds load before the rules because the cards' sentences look up names through Soort. The
    ''' examples tab is rebuilt afterwards for the same reason, since StatusMet picks target
    ''' statuses from the fresh kinds.
    ''' </summary>
    Private Async Function LaadAsync() As Task
        Try
            _soorten = Await _diensten.Automatisatie.SoortenAsync()
            Dim regels = Await _diensten.Automatisatie.RegelsAsync()
            _regels.Children.Clear()
            ' An empty rule list shows a hint card instead of a blank tab.
            If regels.Count = 0 Then _regels.Children.Add(Kaart.Leeg("Nog geen regels. Begin bij Voorbeelden, of maak een nieuwe regel.", "klok"))
            For Each r In regels
                _regels.Children.Add(Regelkaart(r))
            Next
            ToonVoorbeelden()
        Catch ex As Exception
            ' Any failure replaces the rule cards with the error text, and the examples tab is not
            ' rebuilt in that case.
            _regels.Children.Clear()
            _regels.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.Vt("Laden mislukt: ") & ex.Message, "Muted"))
        End Try
    End Function
End Class
