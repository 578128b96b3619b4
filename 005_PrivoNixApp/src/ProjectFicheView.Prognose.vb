Imports PrivoNix.Contract
Imports PrivoNix.Aanmelding
Imports PrivoNix.Data.Routes
Imports PrivoNix.Projecten
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media

Partial Public Class ProjectFicheView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

    ' de velden en knoppen van de prognosekaart

    ''' <summary>
    ''' Prognosekaart: '% af', resterende uren en bedrijfskost per uur, de status
    ''' en de project- en werfleider in een raster van 3 kolommen; daaronder het
    ''' werfadres met de afstand, de bewaarknop en de verwachte eindkost. Zonder
    ''' wijzigingsrecht zijn de afstand en de bewaarknop onbedienbaar.
    ''' </summary>
    Private Function Prognosekaart(p As ProjectKort) As Control
        ' This right only enables the distance field and the save button.
        Dim heeftBewerken = _diensten.Mag(38, Toegang.ALLES)
        Dim werk As New StackPanel() With {.Spacing = 8}
        ' Lijsten met de (0 = geen) die leeg mag blijven
        Dim statussen = New List(Of (Waarde As Integer, Naam As String)) From {(0, "(geen)")}
        statussen.AddRange(_keuzes.Statussen)

        ' "(geen)" comes first so that list index 0 always stands for value 0.
        Dim Mensen = New List(Of (Waarde As Integer, Naam As String)) From {(0, "(geen)")}
        Mensen.AddRange(_keuzes.Medewerkers)

        ' Status, projectleider en werfleider staan onder de prognosevelden;
        ' de werfleider staat naast de projectleider
        _status = New ComboBox() With {.ItemsSource = statussen.Select(Function(x) x.Naam).ToList, .HorizontalAlignment = HorizontalAlignment.Stretch,
                    .SelectedIndex = Math.Max(0, statussen.FindIndex(Function(x) x.Waarde = p.StatusCode))}
        ' FindIndex gives -1 for an id that is not in the list. Math.Max turns that into index
        ' 0, "(geen)", and the same holds for the status and site leader boxes.
        _leider = New ComboBox() With {.ItemsSource = Mensen.Select(Function(x) x.Naam).ToList, .HorizontalAlignment = HorizontalAlignment.Stretch,
                    .SelectedIndex = Math.Max(0, Mensen.FindIndex(Function(x) x.Waarde = p.ProjectleiderId))}
        ' The site leader comes from the loaded sheet, not from the project summary like the
        ' other fields.
        _werfleider = New ComboBox() With {.ItemsSource = Mensen.Select(Function(x) x.Naam).ToList, .HorizontalAlignment = HorizontalAlignment.Stretch,
                    .SelectedIndex = Math.Max(0, Mensen.FindIndex(Function(x) x.Waarde = _fiche.WerfleiderId))}

        ' A missing percentage shows as 0.
        _pct = New NumericUpDown() With {.Minimum = 0, .Maximum = 100, .Increment = 5, .FormatString = "0", .HorizontalAlignment = HorizontalAlignment.Stretch, .Value = p.PctLeider.GetValueOrDefault()}
        _uren = New NumericUpDown() With {.Minimum = 0, .Maximum = 1000000, .Increment = 8, .FormatString = "0.##", .HorizontalAlignment = HorizontalAlignment.Stretch, .Value = p.UrenLeider}
        _werking = New NumericUpDown() With {.Minimum = 0, .Maximum = 10000, .Increment = 1, .FormatString = "0.00", .HorizontalAlignment = HorizontalAlignment.Stretch, .Value = p.BedrijfskostPerUur}

        ' Resterende uren leeg (0) = begroot min gepresteerd
        Dim raster As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,12,*,12,*"), .RowDefinitions = New RowDefinitions("Auto,Auto,Auto,Auto")}
        ' Fields sit in grid columns 0, 2 and 4; columns 1 and 3 are the 12-pixel gaps.
        Dim indeling As New DetailsLayout With {.Project = p, .DetailGrid = raster, .IsEditable = True}
        Dim veld = New Action(Of String, String, Control, Integer, Integer)(AddressOf indeling.AddField)
        veld("% af (projectleider)", "Hoe ver staat het werk? Stuurt de voortgang voor de facturatie en de waarschuwing 'Uren lopen voor'.", _pct, 0, 0)
        veld("Resterende uren", "Hoeveel uren nog nodig zijn. Leeg (0) = begroot min gepresteerd.", _uren, 2, 0)
        veld("Bedrijfskost per uur", "Werkingskost per uur; telt mee in TALTENIX's eigen prognose.", _werking, 4, 0)
        veld("Status", "Status van het project (TALTENIX codes).", _status, 0, 2)
        veld("Projectleider", "", _leider, 2, 2)
        veld("Werfleider", "", _werfleider, 4, 2)
        werk.Children.Add(raster)

        ' Werf: het adres uit Werfadres; de afstand in km, enkele rit
        Dim werf As Routeadres = Werfadres()
        ' A missing address and an empty address both show "geen adres".
        Dim werfLabel = Kaart.CreateTextBlock(VertaalFuncties.Vt("Werf: ") & If(werf Is Nothing OrElse werf.IsLeeg, VertaalFuncties.Vt("geen adres"), werf.ToString), "FieldLabel")
        werfLabel.TextWrapping = TextWrapping.Wrap
        ToolTip.SetTip(werfLabel, "Het leveringsadres van het project (anders het adres van de klant). De afstand is in km van je bedrijf naar de werf, enkele rit.")
        werk.Children.Add(werfLabel)

        ' The address is passed as a method rather than as a value.
        _afstand = New AfstandVeld(_diensten, AddressOf Werfadres) With {.IsEnabled = heeftBewerken}
        _afstand.Km = _fiche.Afstand
        werk.Children.Add(_afstand)

        _bewaar = New Button() With {.Content = "Bewaren (Ctrl+S)", .IsEnabled = heeftBewerken, .HorizontalAlignment = HorizontalAlignment.Left}
        _bewaar.Classes.Add("Primary")
        AddHandler _bewaar.Click, Async Sub(o As Object, e As RoutedEventArgs)
                                      Await BewarenAsync()
                                  End Sub
        Dim knoppenrij As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 12}
        knoppenrij.Children.Add(_bewaar)
        knoppenrij.Children.Add(Midden(Kaart.Detach(_melding)))
        werk.Children.Add(knoppenrij)
        If Not heeftBewerken Then
            werk.Children.Add(Kaart.CreateTextBlock("Je hebt in TALTENIX geen recht om projecten te wijzigen.", "Muted"))
        End If
        ' Verwachte eindkost: geboekt, besteld en nog te maken samen
        werk.Children.Add(Kaart.CreateTextBlock("Verwachte eindkost", "FieldLabel"))
        ' The three parts are sums over the cost types, so an empty list gives 0. The total is
        ' passed separately as VerwachteEindkost, not added up here.
        werk.Children.Add(Kaart.SumRow({Tuple.Create("geboekt", p.Kost, "#E3A21A"),
                                     Tuple.Create("besteld", p.Kostsoorten.Sum(Function(k) k.Besteld), "#0A72C2"),
                                     Tuple.Create("nog te maken", p.Kostsoorten.Sum(Function(k) k.NogTeMaken), "#B8C0CA")}, "eindkost", p.VerwachteEindkost))
        Return werk
    End Function

    ''' <summary>Boekt de uren van de ploeg voor de lopende week (vanaf maandag)
    ''' en vult daarna de urenlijnen opnieuw met de melding 'Uren geboekt.'.</summary>
    Private Async Sub OnBookHoursClick(s As Object, e As RoutedEventArgs)
        ' Steps back to Monday because DayOfWeek counts Sunday as 0. On a Wednesday (3), (3 +
        ' 6) Mod 7 = 2 days back. On a Sunday (0), it is 6 days back, to the Monday before.
        Dim maandag = Date.Today.AddDays(-((CInt(Date.Today.DayOfWeek) + 6) Mod 7))
        ' The hour lines are reloaded only when the dialog returns True, so cancelling leaves
        ' the list and the message as they were.
        If Await UrenDialogen.PloegAsync(Me, _diensten, maandag, _id) Then
            Await VulUrenAsync("Uren geboekt.")
        End If
    End Sub
End Class
