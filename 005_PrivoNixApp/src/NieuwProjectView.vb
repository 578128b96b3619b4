' Creates a project in two steps: a customer search, then a form for the project details. The
' constructor takes the return target from the services and shows the search step. Picking a
' customer stores it in _klant and swaps the content for the form, and "Andere klant" swaps it
' back. Both steps replace Me.Content completely and share the header from Kop. Saving calls
' NieuwAsync, then opens the project sheet. If a site address was filled in, it also starts an
' automatic distance calculation whose result is stored and shown on that sheet.
Imports System.Threading
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Data.Routes
Imports PrivoNix.Projecten
Imports PrivoNix.Relaties

''' <summary>
''' Nieuw project: eerst de klant kiezen, daarna de gegevens van het project.
''' </summary>
Public Class NieuwProjectView
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Taken once in the constructor. When Nothing, the back button reads "← Lijst" and opens a new
    ''' ProjectenView instead.
    ''' </summary>
    Private ReadOnly _terugNaar As Control
    ''' <summary>
    ''' Set only by the search step's Gekozen handler, right before BouwGegevens runs. BouwGegevens
    ''' reads it directly, so it must be set first.
    ''' </summary>
    Private _klant As RelatieKort

    Public Sub New(diensten As Diensten)
        _diensten = diensten
        ' Read before BouwKlant because Kop uses it to pick the back button's label and target.
        _terugNaar = diensten.NeemTerug()
        BouwKlant()
    End Sub

    ''' <summary>
    ''' Builds the page header: the back button in an Auto column, with the title and the given
    ''' subtitle filling the rest.
    ''' </summary>
    Private Function Kop(onder As String) As Control
        Dim terug As New Button With {
            .Content = If(_terugNaar IsNot Nothing, "← Terug", "← Lijst"),
            .VerticalAlignment = VerticalAlignment.Top,
            .Margin = New Thickness(0, 0, 12, 0)}
        terug.Classes.Add("Terug")
        AddHandler terug.Click, Sub(s As Object, e As RoutedEventArgs)
                                    ' The fallback ProjectenView is only created when the button
                                    ' is clicked.
                                    _diensten.Ga(If(_terugNaar, New ProjectenView(_diensten)))
                                End Sub

        Dim tekst As New StackPanel With {.Spacing = 4}
        tekst.Children.Add(Kaart.CreateTextBlock("Nieuw project", New String() {"PageTitle"}))
        Dim onderTitel As TextBlock = Kaart.CreateTextBlock(onder, New String() {"PageSubtitle"})
        onderTitel.TextWrapping = TextWrapping.Wrap
        tekst.Children.Add(onderTitel)

        Dim kopGrid As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*")}
        kopGrid.Margin = New Thickness(0, 0, 0, 14)
        kopGrid.Children.Add(terug)
        Grid.SetColumn(tekst, 1)
        kopGrid.Children.Add(tekst)
        Return kopGrid
    End Function

    ''' <summary>
    ''' Rebuilds the search step. The form and any unsaved input are discarded, while _klant keeps
    ''' the old value until a new choice.
    ''' </summary>
    Private Sub AndereKlantClick(s As Object, e As RoutedEventArgs)
        BouwKlant()
    End Sub

    ''' <summary>
    ''' Builds the form only after the choices arrive. If KeuzesAsync fails, the error is swallowed
    ''' and a default ProjectKeuzes is used so the form still appears.
    ''' </summary>
    Private Async Sub BouwGegevens()
        Dim keuzes As ProjectKeuzes
        Try
            keuzes = Await _diensten.Projecten.KeuzesAsync()
        Catch
            keuzes = New ProjectKeuzes()
        End Try

        Dim projectnaam As New TextBox With {
            .Watermark = "bv. Renovatie kantoren 2de verdieping",
            .MaxLength = 100,
            .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim werfadres As New TextBox With {
            .Watermark = "Straat en nummer" & vbLf & "Postcode en gemeente",
            .AcceptsReturn = True,
            .Height = 60,
            .TextWrapping = TextWrapping.Wrap}
        Dim referentieKlant As New TextBox With {.MaxLength = 30}
        Dim onzeReferentie As New TextBox With {.MaxLength = 30}
        ' Indexes match the ComboBox items, with entry 0 meaning no project leader (id 0). With
        ' staff (7,"An"),(9,"Bo"), choosing "Bo" gives index 2 and id 9.
        Dim projectleiders As New List(Of (Integer, String)) From {(0, "(geen)")}
        projectleiders.AddRange(keuzes.Medewerkers)
        Dim projectleider As New ComboBox With {
            .ItemsSource = projectleiders.Select(Function(x) x.Item2).ToList(),
            .SelectedIndex = 0,
            .HorizontalAlignment = HorizontalAlignment.Stretch}
        Dim budget As ProjectBudgetVelden.Velden = ProjectBudgetVelden.Maak(New ProjectBudget(), True)
        Dim status As TextBlock = Kaart.CreateTextBlock("", New String() {"Muted"})
        Dim opslaan As New Button With {.Content = "Project maken"}
        opslaan.Classes.Add("Primary")
        Dim andereKlant As New Button With {.Content = "Andere klant"}
        andereKlant.Classes.Add("Secondary")
        AddHandler andereKlant.Click, AddressOf AndereKlantClick
        AddHandler opslaan.Click,
            Async Sub(s As Object, e As RoutedEventArgs)
                Dim fiche As ProjectFicheView
                ' Lees returns Nothing when the budget fields are not numeric. In that case it
                ' stops with the button still enabled.
                Dim budgetWaarde As ProjectBudget = budget.Lees.Invoke()
                If budgetWaarde Is Nothing Then
                    status.Text = "Het budget moet uit getallen bestaan."
                    Return
                End If
                ' Disabled so a second click cannot create a duplicate while the call is pending.
                ' It is re-enabled only on failure, because success leaves this view.
                opslaan.IsEnabled = False
                ' Item1 is the new project id and Item2 an error text, with an empty error meaning
                ' success. Empty text boxes are sent as "" rather than Nothing.
                Dim resultaat As (String, String) = Await _diensten.Projecten.NieuwAsync(New NieuwProject With {
                    .KlantId = _klant.Id,
                    .Omschrijving = If(projectnaam.Text, ""),
                    .Werfadres = If(werfadres.Text, ""),
                    .ReferentieKlant = If(referentieKlant.Text, ""),
                    .OnzeReferentie = If(onzeReferentie.Text, ""),
                    .ProjectleiderId = projectleiders(Math.Max(0, projectleider.SelectedIndex)).Item1,
                    .Budget = budgetWaarde})
                If resultaat.Item2 <> "" Then
                    status.Text = VertaalFuncties.Vt("Niet gemaakt: ") & VertaalFuncties.Vt(resultaat.Item2)
                    opslaan.IsEnabled = True
                Else
                    ' Navigation happens before the distance calculation starts, so the sheet
                    ' shows up straight away and receives the result later through ToonVanzelf.
                    fiche = New ProjectFicheView(_diensten, resultaat.Item1, Nothing)
                    _diensten.Ga(fiche)
                    Dim adres As String = If(werfadres.Text, "").Trim()
                    If adres <> "" Then
                        Dim projectId As String = resultaat.Item1
                        ' CRLF is replaced before LF, otherwise a stray carriage return would
                        ' remain. "Straat 1" & vbCrLf & "9000 Gent" becomes "Straat 1, 9000 Gent".
                        ' The first callback stores the km for projectId, the second shows it on
                        ' the sheet.
                        Afstandberekening.VanzelfBerekenen(_diensten,
                            Routeadres.VanTekst(adres.Replace(vbCrLf, ", ").Replace(vbLf, ", ")), 0,
                            Function(km As Double) New SqlAfstanden(_diensten.Database).ZetProjectVanzelfAsync(projectId, km, 0),
                            Sub(km As Double?, tekstAfstand As String) fiche.ToonVanzelf(km, tekstAfstand))
                    End If
                End If
            End Sub

        ' Helper that stacks a field label above its control.
        Dim veld = Function(label As String, c As Control) As Control
                       Dim paneel As New StackPanel With {.Spacing = 3}
                       paneel.Children.Add(Kaart.CreateTextBlock(label, New String() {"FieldLabel"}))
                       paneel.Children.Add(c)
                       Return paneel
                   End Function

        Dim klantRij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 12}
        ' Shows the name, then " (number)" and " · municipality" only when those are not empty.
        Dim klantNaam As TextBlock = Kaart.CreateTextBlock(_klant.Naam &
            If(_klant.Klantnummer <> "", String.Format(" ({0})", _klant.Klantnummer), "") &
            If(_klant.Gemeente <> "", " · " & _klant.Gemeente, ""), New String() {})
        klantNaam.FontWeight = FontWeight.SemiBold
        klantNaam.VerticalAlignment = VerticalAlignment.Center
        klantRij.Children.Add(klantNaam)
        klantRij.Children.Add(andereKlant)

        ' Three equal columns at 0, 2 and 4, with 12-pixel gap columns between them.
        Dim referenties As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,12,*,12,*")}
        referenties.Children.Add(veld("Referentie van de klant", referentieKlant))
        Dim onzeRefVeld As Control = veld("Onze referentie", onzeReferentie)
        Grid.SetColumn(onzeRefVeld, 2)
        referenties.Children.Add(onzeRefVeld)
        Dim leiderVeld As Control = veld("Projectleider", projectleider)
        Grid.SetColumn(leiderVeld, 4)
        referenties.Children.Add(leiderVeld)

        Dim inhoud As New StackPanel With {
            .Spacing = 12,
            .MaxWidth = 760,
            .HorizontalAlignment = HorizontalAlignment.Left}
        inhoud.Children.Add(veld("Klant", klantRij))
        inhoud.Children.Add(veld("Naam van het project *", projectnaam))
        inhoud.Children.Add(veld("Werfadres", werfadres))
        inhoud.Children.Add(referenties)
        ' When cost prices are hidden, only the panel is left out. The budget fields are still
        ' created and read on save.
        If Not _diensten.KostprijzenVerborgen Then
            inhoud.Children.Add(veld("Budget (zonder offerte)", budget.Paneel))
        End If

        Dim knoppen As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        knoppen.Children.Add(opslaan)
        knoppen.Children.Add(status)
        status.VerticalAlignment = VerticalAlignment.Center
        inhoud.Children.Add(knoppen)

        Dim kaartRand As New Border With {.Child = inhoud}
        kaartRand.Classes.Add("Card")

        Dim pagina As New StackPanel
        pagina.Children.Add(Kop("Het nummer wordt meteen toegekend, zoals TALTENIX. Het budget kan je later nog aanpassen op de projectfiche."))
        ' Only the card scrolls; the header stays in place.
        pagina.Children.Add(New ScrollViewer With {.Content = kaartRand})
        Me.Content = pagina
        ' Posted at Background priority so the focus call runs after the new content has been
        ' attached.
        Dispatcher.UIThread.Post(Sub() projectnaam.Focus(NavigationMethod.Unspecified, KeyModifiers.None), DispatcherPriority.Background)
    End Sub

    ''' <summary>
    ''' Builds the customer search step, which is also the first screen.
    ''' </summary>
    Private Sub BouwKlant()
        Dim zoek As New ZoekVak With {
            .Watermark = "Zoek de klant: naam, klantnummer, gemeente…",
            .MaxWidth = 640,
            .HorizontalAlignment = HorizontalAlignment.Left}
        ' Searches customers only, passing the cancellation token given by ZoekVak straight
        ' through.
        zoek.Snel = Async Function(t As String, annuleer As CancellationToken) As Task(Of IList)
                        Return Await _diensten.Relaties.ZoekAsync(t, RelatieFilter.Klanten, False, 30, annuleer)
                    End Function
        ' Renders one result as a bold, trimmed name above a smaller line. Empty parts are dropped
        ' before joining, so a customer with only a municipality shows just that name and no
        ' dangling separator.
        zoek.Weergave = Function(o As Object) As Control
                            Dim relatie As RelatieKort = DirectCast(o, RelatieKort)
                            Dim regel As New StackPanel With {.Margin = New Thickness(4, 2), .MinWidth = 520}
                            regel.Children.Add(New TextBlock With {
                                .Text = relatie.Naam,
                                .FontWeight = FontWeight.SemiBold,
                                .TextTrimming = TextTrimming.CharacterEllipsis})
                            regel.Children.Add(New TextBlock With {
                                .Text = String.Join("  ·  ", New String() {relatie.Klantnummer, relatie.Gemeente}.Where(Function(x) x <> "")),
                                .FontSize = 11,
                                .Foreground = Thema.Borstel("#5F6773")})
                            Return regel
                        End Function
        ' BouwGegevens is an Async Sub and is not awaited, so the search stays visible until the
        ' project choices have loaded.
        AddHandler zoek.Gekozen, Sub(o As Object)
                                     _klant = DirectCast(o, RelatieKort)
                                     BouwGegevens()
                                 End Sub

        Dim pagina As New StackPanel
        pagina.Children.Add(Kop("Voor welke klant? Komt het project uit een offerte, zet dan liever die offerte om (Offertes › Naar project): dan komt het budget uit de offerte."))
        pagina.Children.Add(zoek)
        Me.Content = pagina
        ' Posted for the same reason as the form's focus call: the search box must be attached
        ' first.
        Dispatcher.UIThread.Post(Sub() zoek.Focus2(), DispatcherPriority.Background)
    End Sub

End Class
