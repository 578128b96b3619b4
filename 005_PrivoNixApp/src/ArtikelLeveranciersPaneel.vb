' Shows and edits the suppliers linked to one article as an Avalonia user control. The constructor
' builds the controls and posts LaadAsync to the UI thread; LaadAsync fetches the article's
' supplier info, restores the price-following choice and rebuilds the rows through ToonLijst. Each
' change goes through DoeAsync: price following, making a supplier preferred, removing one, or
' saving from the BewerkAsync dialog. DoeAsync shows the outcome, reloads the list and calls the
' caller's callback only when nothing failed. The _mag flag enables or disables every editing
' control, and the sales-price checkbox is read at the moment of each change.
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Templates

''' <summary>
''' De leveranciers van een artikel. Er lopen meer leveranciers tegelijk mee, met één voorkeursleverancier.
''' </summary>
Public Class ArtikelLeveranciersPaneel
    Inherits UserControl

    ''' <summary>
    ''' Passed as the style argument to Kaart.CreateTextBlock for all secondary texts in this panel.
    ''' </summary>
    Private Const Muted As String = "Muted"
    ''' <summary>
    ''' Used for every number this panel formats or parses, so decimals use a comma on screen and
    ''' when typed.
    ''' </summary>
    Private Shared ReadOnly NL As Globalization.CultureInfo = Globalization.CultureInfo.GetCultureInfo("nl-BE")

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _artikelId As Integer
    ''' <summary>
    ''' Choices for the supplier combo box. BewerkAsync may append a supplier to this list, and the
    ''' list is the caller's own instance, so that addition stays visible to the caller and to later
    ''' dialogs.
    ''' </summary>
    Private ReadOnly _leveranciers As List(Of Relaties.Keuze)
    ''' <summary>
    ''' When False, every button, combo box and checkbox that could change data is created disabled;
    ''' the list is still shown.
    ''' </summary>
    Private ReadOnly _mag As Boolean
    ''' <summary>
    ''' Awaited by DoeAsync after a change that reported no error, never after a failed one.
    ''' </summary>
    Private ReadOnly _naWijziging As Func(Of Task)

    ''' <summary>
    ''' The item order is tied to Beheer.Prijsvolging: the selected index is cast straight to the
    ''' enum when saving and back from it in LaadAsync, so items must stay in enum value order.
    ''' </summary>
    Private ReadOnly _volging As New ComboBox() With {
        .ItemsSource = New String() {"Zelf invullen",
                                    "De voorkeursleverancier volgen",
                                    "Het gemiddelde van de leveranciers"},
        .MinWidth = 260
    }
    Private ReadOnly _verkoop As New CheckBox() With {.Content = "Verkoopprijzen mee aanpassen (marge behouden)",
                                                      .IsChecked = True}
    Private ReadOnly _lijst As New StackPanel() With {.Spacing = 0}
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", Muted)

    ''' <summary>
    ''' Latest successful result of LaadAsync; it stays Nothing until the first load succeeds, and a
    ''' failed reload keeps the previous value.
    ''' </summary>
    Private _info As Beheer.ArtikelLeveranciersInfo
    ''' <summary>
    ''' True only while LaadAsync sets the combo box programmatically, so the SelectionChanged
    ''' handler does not save the value it just loaded.
    ''' </summary>
    Private _vullen As Boolean

    Public Sub New(diensten As Diensten, artikelId As Integer, leveranciers As List(Of Relaties.Keuze),
                   mag As Boolean, naWijziging As Func(Of Task))
        _diensten = diensten
        _artikelId = artikelId
        _leveranciers = leveranciers
        _mag = mag
        _naWijziging = naWijziging

        Dim toevoegen As New Button() With {.Content = "+  Leverancier", .IsEnabled = mag}
        toevoegen.Classes.Add("Secondary")
        AddHandler toevoegen.Click,
            Async Sub(s, e)
                Await BewerkAsync(Nothing)
            End Sub
        _volging.IsEnabled = mag
        _verkoop.IsEnabled = mag
        AddHandler _volging.SelectionChanged,
            Async Sub(s, e)
                ' A negative index means the selection was cleared, which has no matching
                ' price-following mode to save.
                If _vullen OrElse _volging.SelectedIndex < 0 Then Return
                Await DoeAsync(Function() _diensten.ArtikelLeveranciers.PrijsvolgingAsync(_artikelId, CType(_volging.SelectedIndex, Beheer.Prijsvolging), Verkoop()))
            End Sub

        Dim top As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto")}
        Dim label As TextBlock = Kaart.CreateTextBlock("Prijs van dit artikel", "FieldLabel")
        label.VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center
        label.Margin = New Avalonia.Thickness(0, 0, 10, 0)
        top.Children.Add(label)
        _volging.HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Left
        Grid.SetColumn(_volging, 1)
        top.Children.Add(_volging)
        Grid.SetColumn(toevoegen, 2)
        top.Children.Add(toevoegen)

        Dim tip As TextBlock = Kaart.CreateTextBlock("★ = voorkeursleverancier: daar wordt standaard besteld. Een leverancier gekoppeld aan een artikel uit zijn catalogus krijgt de nieuwe prijzen bij 'Prijzen bijwerken'.",
                                       Muted)
        tip.TextWrapping = Avalonia.Media.TextWrapping.Wrap

        Dim paneel As New StackPanel() With {.Spacing = 10}
        paneel.Children.Add(top)
        paneel.Children.Add(_verkoop)
        paneel.Children.Add(_lijst)
        paneel.Children.Add(tip)
        paneel.Children.Add(_melding)
        Content = paneel

        ' Posting defers the first load until after construction, so the constructor returns
        ' before any service call starts.
        Avalonia.Threading.Dispatcher.UIThread.Post(
            Async Sub()
                Await LaadAsync()
            End Sub)
    End Sub

    ''' <summary>
    ''' An indeterminate checkbox (Nothing) counts as unchecked. Each service call reads this at the
    ''' moment of the action, not at construction.
    ''' </summary>
    Private Function Verkoop() As Boolean
        Return _verkoop.IsChecked.GetValueOrDefault()
    End Function

#Region "Tonen en wijzigen"

    ''' <summary>
    ''' Rebuilds all rows from _info on each call, after clearing the previous ones. It must only
    ''' run after LaadAsync has filled _info.
    ''' </summary>
    Private Sub ToonLijst()
        _lijst.Children.Clear()
        If _info.Lijst.Count = 0 Then
            _lijst.Children.Add(Kaart.CreateTextBlock("Nog geen leveranciers. Voeg er een toe, bv. met het artikel uit zijn catalogus.", Muted))
            Return
        End If
        ' VB gives each For Each iteration its own lijn variable, so the click handlers below each
        ' act on their own row's supplier.
        For Each lijn As Beheer.ArtikelLeverancier In _info.Lijst

            Dim ster As Control
            ' The preferred supplier shows a plain star; every other row gets a clickable outline
            ' star that makes that supplier preferred.
            If lijn.IsVoorkeur Then
                Dim sterTb As New TextBlock() With {.Text = "★", .FontSize = 18, .Foreground = Avalonia.Media.Brushes.Goldenrod}
                sterTb.VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center
                sterTb.HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Center
                ToolTip.SetTip(sterTb, "Voorkeursleverancier: daar wordt standaard besteld")
                ster = sterTb
            Else
                Dim sterKnop As New Button() With {
                    .Content = "☆", .FontSize = 18, .Padding = New Avalonia.Thickness(4, 0),
                    .Background = Avalonia.Media.Brushes.Transparent, .BorderThickness = New Avalonia.Thickness(0),
                    .Foreground = Avalonia.Media.Brushes.Gray, .IsEnabled = _mag
                }
                sterKnop.VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center
                ToolTip.SetTip(sterKnop, "Voorkeursleverancier maken")
                AddHandler sterKnop.Click,
                    Async Sub(s, e)
                        Await DoeAsync(Function() _diensten.ArtikelLeveranciers.VoorkeurAsync(_artikelId, lijn.LeverancierId, Verkoop()))
                    End Sub
                ster = sterKnop
            End If

            Dim naam As New TextBlock() With {
                .Text = lijn.Leverancier, .FontWeight = If(lijn.IsVoorkeur, Avalonia.Media.FontWeight.SemiBold, Avalonia.Media.FontWeight.Normal),
                .TextTrimming = Avalonia.Media.TextTrimming.CharacterEllipsis
            }
            Dim soort As TextBlock = Kaart.CreateTextBlock(Vt("prijs: ") + Vt(lijn.Bron), Muted)
            soort.TextTrimming = Avalonia.Media.TextTrimming.CharacterEllipsis
            Dim koppen As New DockPanel()
            DockPanel.SetDock(soort, Dock.Right)
            soort.Margin = New Avalonia.Thickness(10, 0, 0, 0)
            koppen.Children.Add(soort)
            koppen.Children.Add(naam)

            ' Empty parts are left out. For example, code "A1", bruto 20, korting 12.5 gives "A1 ·
            ' bruto … · 12,5 %"; with no code and zero prices only "(geen code)" remains.
            Dim details As New List(Of String) From {If(lijn.Code <> "", lijn.Code, Vt("(geen code)"))}
            If lijn.Brutoprijs <> 0 Then details.Add(Vt("bruto ") + Fmt.Prijs(lijn.Brutoprijs))
            If lijn.Korting <> 0 Then details.Add(lijn.Korting.ToString("0.##", NL) + " %")
            Dim prijzen As New WrapPanel()
            prijzen.Children.Add(Kaart.CreateTextBlock(String.Join("  ·  ", details) + Vt("  ·  aankoop "), Muted))
            prijzen.Children.Add(New TextBlock() With {.Text = Fmt.Prijs(lijn.Aankoopprijs), .FontWeight = Avalonia.Media.FontWeight.SemiBold})
            ' The date is shown only when the line has one; otherwise the row ends at the purchase
            ' price.
            If lijn.Datum.HasValue Then prijzen.Children.Add(Kaart.CreateTextBlock($"  ·  {lijn.Datum:dd/MM/yyyy}", Muted))
            If lijn.Omschrijving <> "" Then ToolTip.SetTip(prijzen, lijn.Omschrijving)

            Dim tekst As New StackPanel() With {.Spacing = 2, .Margin = New Avalonia.Thickness(6, 0, 6, 0)}
            tekst.Children.Add(koppen)
            tekst.Children.Add(prijzen)

            Dim knoppen As New StackPanel() With {.Orientation = Avalonia.Layout.Orientation.Horizontal, .Spacing = 2}
            knoppen.VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center
            Dim wijzigen As New Button() With {.Content = "Wijzigen", .IsEnabled = _mag, .Padding = New Avalonia.Thickness(8, 2)}
            wijzigen.Classes.Add("Ghost")
            AddHandler wijzigen.Click,
                Async Sub(s, e)
                    Await BewerkAsync(lijn)
                End Sub
            knoppen.Children.Add(wijzigen)
            Dim weg As New Button() With {.Content = "×", .IsEnabled = _mag, .Padding = New Avalonia.Thickness(8, 2)}
            weg.Classes.Add("Ghost")
            ToolTip.SetTip(weg, "Deze leverancier weghalen bij dit artikel")
            AddHandler weg.Click,
                Async Sub(s, e)
                    ' Result 1 corresponds to the second button, "Weghalen"; cancelling or closing
                    ' leaves the supplier in place.
                    Dim bevestiging = Await Dialoog.VraagAsync(Me, "Leverancier weghalen?",
                        VtF($"{lijn.Leverancier} ({lijn.Code}) weghalen bij dit artikel?") +
                        If(lijn.IsVoorkeur, vbLf + Vt("Het is de voorkeursleverancier: de volgende in de lijst wordt de voorkeur."), ""),
                        "Annuleren", "Weghalen")
                    If bevestiging = 1 Then Await DoeAsync(Function() _diensten.ArtikelLeveranciers.VerwijderAsync(_artikelId, lijn.LeverancierId, Verkoop()))
                End Sub
            knoppen.Children.Add(weg)

            Dim rij As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("30,*,Auto")}
            rij.Margin = New Avalonia.Thickness(0, 6)
            rij.Children.Add(ster)
            Grid.SetColumn(tekst, 1)
            rij.Children.Add(tekst)
            Grid.SetColumn(knoppen, 2)
            rij.Children.Add(knoppen)

            ' Each row gets only a top border line, which separates it from the row above.
            _lijst.Children.Add(New Border() With {.Child = rij,
                                                    .BorderBrush = Thema.Borstel("#33888888"),
                                                    .BorderThickness = New Avalonia.Thickness(0, 1, 0, 0)})
        Next
    End Sub

    ''' <summary>
    ''' Parses a price typed in nl-BE notation. Spaces are removed first so "1 234,5" reads as
    ''' 1234.5. Without a comma, a dot that starts no group of three digits is the decimal point,
    ''' so "12.50" reads as 12.5 and "1.250" as 1250.
    ''' Nothing or unreadable text gives 0, never an error.
    ''' </summary>
    Private Shared Function Lees(t As String) As Double
        Dim waarde As Double
        Dim s = If(t, "").Trim().Replace(" ", "")
        ' A string without dots passes the test because All over an empty sequence is True. For
        ' example, "1.234.567" keeps its dots as group separators and reads as 1234567.
        If Not s.Contains(","c) AndAlso Not s.Split("."c).Skip(1).All(Function(g) g.Length = 3) Then s = s.Replace(".", ",")
        ' NumberStyles.Number accepts nl-BE group dots, a decimal comma, a leading sign and
        ' surrounding white space, but no currency symbol.
        If Not Double.TryParse(s, Globalization.NumberStyles.Number, NL, waarde) Then Return 0
        Return waarde
    End Function

    ''' <summary>
    ''' Turns a thrown exception into a result with Fout set, so the message line, the reload and
    ''' the callback decision all follow one path. In VB a Fout of Nothing compares equal to "", so
    ''' it counts as success.
    ''' </summary>
    Private Async Function DoeAsync(actie As Func(Of Task(Of Relaties.BewaarResultaat))) As Task
        Dim resultaat As Relaties.BewaarResultaat
        Try
            resultaat = Await actie()
        Catch ex As Exception
            resultaat = New Relaties.BewaarResultaat() With {.Fout = ex.Message}
        End Try
        _melding.Text = If(resultaat.Fout <> "", Vt("Niet bewaard: ") + resultaat.Fout, resultaat.Melding)
        ' The list is reloaded even after a failure, so the screen shows what the server actually
        ' holds.
        Await LaadAsync()
        If resultaat.Fout = "" Then Await _naWijziging()
    End Function

    ''' <summary>
    ''' Opens the add dialog when bestaand is Nothing, otherwise the edit dialog for that line. It
    ''' loops until the input validates or the user cancels, and then saves through DoeAsync.
    ''' </summary>
    Private Async Function BewerkAsync(bestaand As Beheer.ArtikelLeverancier) As Task
        Dim catalogi As List(Of Beheer.CatalogusKeuze)
        Try
            ' If the catalogs cannot be loaded, no dialog opens at all; the error goes to the
            ' panel's message line.
            catalogi = Await CatalogiAsync(_diensten)
        Catch ex As Exception
            _melding.Text = Vt("Catalogi laden lukte niet: ") & ex.Message
            Return
        End Try

        Dim leverancier As New ComboBox() With {
            .ItemsSource = _leveranciers, .HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Stretch,
            .IsTextSearchEnabled = True, .PlaceholderText = "Kies een leverancier"
        }
        Dim catalogus As New ComboBox() With {
            .ItemsSource = catalogi, .HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Stretch,
            .PlaceholderText = "Catalogus van de leverancier"
        }
        Dim uitCatalogus As New RadioButton() With {.GroupName = "bron",
            .Content = "Artikel uit de catalogus van de leverancier (prijzen volgen die catalogus)", .IsChecked = True}
        Dim zelf As New RadioButton() With {.GroupName = "bron", .Content = "Zelf invullen"}
        Dim zoek As New TextBox() With {.Watermark = "Zoek op code of woorden uit de omschrijving…"}
        Dim resultaten As New ListBox() With {.Height = 200}
        Dim status As TextBlock = Kaart.CreateTextBlock("", Muted)
        status.TextWrapping = Avalonia.Media.TextWrapping.Wrap
        Dim code As New TextBox() With {.MaxLength = 50}
        Dim omschrijving As New TextBox() With {.MaxLength = 255}
        Dim bruto As New TextBox() With {.Width = 110, .HorizontalContentAlignment = Avalonia.Layout.HorizontalAlignment.Right}
        Dim korting As New TextBox() With {.Width = 70, .HorizontalContentAlignment = Avalonia.Layout.HorizontalAlignment.Right}
        Dim aankoop As New TextBox() With {.Width = 110, .HorizontalContentAlignment = Avalonia.Layout.HorizontalAlignment.Right,
                                           .Watermark = "bruto − korting"}
        Dim fout As TextBlock = Kaart.CreateTextBlock("", Muted)
        fout.Foreground = Avalonia.Media.Brushes.IndianRed
        Dim gekozen As Beheer.CatalogusArtikel = Nothing

        ' The two combo boxes fill each other in, but only while the other one is still empty.
        ' Picking a supplier preselects its first catalog, and picking a catalog preselects its
        ' supplier, without ever overwriting a choice already made.
        AddHandler leverancier.SelectionChanged,
            Sub(s, e)
                Dim lev = TryCast(leverancier.SelectedItem, Relaties.Keuze)
                If lev IsNot Nothing Then
                    Dim cat = catalogi.FirstOrDefault(Function(x) x.LeverancierId = lev.Waarde)
                    If cat IsNot Nothing AndAlso catalogus.SelectedItem Is Nothing Then catalogus.SelectedItem = cat
                End If
            End Sub
        AddHandler catalogus.SelectionChanged,
            Sub(s, e)
                Dim cat = TryCast(catalogus.SelectedItem, Beheer.CatalogusKeuze)
                If cat IsNot Nothing AndAlso cat.LeverancierId <> 0 AndAlso leverancier.SelectedItem Is Nothing Then
                    leverancier.SelectedItem = _leveranciers.FirstOrDefault(Function(x) x.Waarde = cat.LeverancierId)
                End If
            End Sub

        ' Holds the token source of the most recent search. Each new keystroke cancels the
        ' previous one, so only the last input within 300 ms reaches the service.
        Dim zoekCts As System.Threading.CancellationTokenSource = Nothing
        Dim zoeken = Async Function() As Task
                         zoekCts?.Cancel()
                         Dim cts As New System.Threading.CancellationTokenSource()
                         zoekCts = cts
                         Try
                             ' A cancelled delay throws; catching it ends this superseded search
                             ' silently.
                             Await Task.Delay(300, cts.Token)
                         Catch
                             Return
                         End Try
                         Dim cat = TryCast(catalogus.SelectedItem, Beheer.CatalogusKeuze)
                         ' Without a catalog or with fewer than two non-space characters, no
                         ' search runs and earlier results are cleared.
                         If cat Is Nothing OrElse If(zoek.Text, "").Trim().Length < 2 Then
                             resultaten.ItemsSource = Nothing
                             Return
                         End If
                         Try
                             Dim rijen = Await _diensten.Beheer.ZoekAsync(Beheer.BeheerSoort.CatalogusArtikelen,
                                 New Beheer.BeheerFilter() With {.Tekst = zoek.Text.Trim(), .CatalogusId = cat.Id, .Maximum = 40},
                                 cts.Token)
                             ' Results of a search that was superseded while awaiting are
                             ' discarded, so older answers never overwrite newer ones.
                             If Not cts.IsCancellationRequested Then resultaten.ItemsSource = rijen
                         Catch ex As Exception
                             If Not cts.IsCancellationRequested Then status.Text = Vt("Zoeken lukte niet: ") & ex.Message
                         End Try
                     End Function
        AddHandler zoek.TextChanged,
            Async Sub(s, e)
                Await zoeken()
            End Sub
        ' This is a second handler on the catalog combo box, next to the supplier-syncing one, so
        ' changing the catalog also reruns the search for the current text.
        AddHandler catalogus.SelectionChanged,
            Async Sub(s, e)
                Await zoeken()
            End Sub

        resultaten.ItemTemplate = New FuncDataTemplate(Of Beheer.BeheerRij)(
            Function(r, ns) New TextBlock() With {.Text = String.Format("{0}  ·  {1}", r.Code, r.Omschrijving),
                                                  .TextTrimming = Avalonia.Media.TextTrimming.CharacterEllipsis},
            False)
        AddHandler resultaten.SelectionChanged,
            Async Sub(s, e)
                Dim rij = TryCast(resultaten.SelectedItem, Beheer.BeheerRij)
                If rij Is Nothing Then Return
                ' The list row carries only code and description; the full catalog article with
                ' prices and supplier is fetched by id. It is kept in gekozen for the save step.
                gekozen = Await _diensten.ArtikelLeveranciers.CatalogusArtikelAsync(rij.Id)
                If gekozen IsNot Nothing Then
                    status.Text = VtF($"Gekozen: {gekozen.Code} – {gekozen.Omschrijving}{vbLf}bruto {Fmt.Prijs(gekozen.Brutoprijs)}, korting {gekozen.Korting.ToString("0.##", NL)} %, aankoop {Fmt.Prijs(gekozen.Aankoopprijs)}") +
                        If(gekozen.Datum.HasValue, VtF($" (prijs van {gekozen.Datum:dd/MM/yyyy})"), "")
                    ' As with the combo boxes, the supplier is filled in from the article only
                    ' when none is chosen yet.
                    If leverancier.SelectedItem Is Nothing AndAlso gekozen.LeverancierId <> 0 Then
                        leverancier.SelectedItem = _leveranciers.FirstOrDefault(Function(x) x.Waarde = gekozen.LeverancierId)
                    End If
                End If
            End Sub

        Dim catPaneel As New StackPanel() With {.Spacing = 6, .Margin = New Avalonia.Thickness(26, 0, 0, 0)}
        catPaneel.Children.Add(zoek)
        catPaneel.Children.Add(resultaten)
        catPaneel.Children.Add(status)

        Dim details As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("120,*"),
                                        .RowDefinitions = New RowDefinitions("Auto,6,Auto,6,Auto"),
                                        .Margin = New Avalonia.Thickness(26, 0, 0, 0)}
        ' Places a label in column 0 and its control in column 1 of the given grid row. Rows 1 and
        ' 3 are 6-pixel spacers, which is why the calls use rows 0, 2 and 4.
        Dim rijMet = Sub(r As Integer, label As String, c As Control)
                         Dim lbl As TextBlock = Kaart.CreateTextBlock(label, "FieldLabel")
                         lbl.VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center
                         Grid.SetRow(lbl, r)
                         details.Children.Add(lbl)
                         Grid.SetRow(c, r)
                         Grid.SetColumn(c, 1)
                         details.Children.Add(c)
                     End Sub
        Dim prijzen As New StackPanel() With {.Orientation = Avalonia.Layout.Orientation.Horizontal, .Spacing = 8}
        For Each veld As (String, Control) In New (String, Control)() {("Bruto", bruto), ("Korting %", korting), ("Aankoop", aankoop)}
            Dim veldLabel As TextBlock = Kaart.CreateTextBlock(veld.Item1, Muted)
            veldLabel.VerticalAlignment = Avalonia.Layout.VerticalAlignment.Center
            prijzen.Children.Add(veldLabel)
            prijzen.Children.Add(veld.Item2)
        Next
        rijMet(0, "Zijn code", code)
        rijMet(2, "Omschrijving", omschrijving)
        rijMet(4, "Prijzen", prijzen)

        ' Exactly one of the two panels is visible: the catalog search when linking to a catalog
        ' article, the manual fields otherwise.
        Dim toonJuiste = Sub()
                             catPaneel.IsVisible = uitCatalogus.IsChecked.GetValueOrDefault()
                             details.IsVisible = Not catPaneel.IsVisible
                         End Sub
        AddHandler uitCatalogus.IsCheckedChanged,
            Sub(s, e)
                toonJuiste()
            End Sub

        If bestaand IsNot Nothing Then
            leverancier.SelectedItem = _leveranciers.FirstOrDefault(Function(x) x.Waarde = bestaand.LeverancierId)
            ' The edited line's supplier may not be among the choices. It is then added, and a
            ' copied list is assigned as ItemsSource, so the combo box picks up the new item and
            ' can select it.
            If leverancier.SelectedItem Is Nothing Then
                _leveranciers.Add(New Relaties.Keuze() With {.Waarde = bestaand.LeverancierId, .Tekst = bestaand.Leverancier})
                leverancier.ItemsSource = _leveranciers.ToList()
                leverancier.SelectedItem = _leveranciers.Last()
            End If
            ' The supplier of an existing line cannot be changed here; only its price source and
            ' details can.
            leverancier.IsEnabled = False
            code.Text = bestaand.Code
            omschrijving.Text = bestaand.Omschrijving
            ' The "0.00##" format round-trips through Lees. For example, 12.5 shows as "12,50" and
            ' reads back as 12.5.
            bruto.Text = bestaand.Brutoprijs.ToString("0.00##", NL)
            korting.Text = bestaand.Korting.ToString("0.##", NL)
            aankoop.Text = bestaand.Aankoopprijs.ToString("0.00##", NL)
            If bestaand.GekoppeldId <> 0 Then
                gekozen = Await _diensten.ArtikelLeveranciers.CatalogusArtikelAsync(bestaand.GekoppeldId)
                If gekozen IsNot Nothing Then
                    ' Selecting the catalog also fires the search handler. With the search box
                    ' still empty, that only clears the result list.
                    catalogus.SelectedItem = catalogi.FirstOrDefault(Function(x) x.Id = gekozen.CatalogusId)
                    status.Text = VtF($"Nu gekoppeld aan: {gekozen.Code} – {gekozen.Omschrijving} (aankoop {Fmt.Prijs(gekozen.Aankoopprijs)}). Zoek hierboven om een ander artikel te kiezen.")
                End If
            Else
                ' Checking this radio button unchecks uitCatalogus in the same group, and its
                ' IsCheckedChanged handler switches the panels.
                zelf.IsChecked = True
            End If
        End If
        ' Needed for the default case, where uitCatalogus is checked from the start and no change
        ' event has fired yet.
        toonJuiste()

        Dim koppen As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,12,*"),
                                       .RowDefinitions = New RowDefinitions("Auto,4,Auto")}
        Dim levLabel As TextBlock = Kaart.CreateTextBlock("Leverancier", "FieldLabel")
        koppen.Children.Add(levLabel)
        Dim catLabel As TextBlock = Kaart.CreateTextBlock("Catalogus", "FieldLabel")
        Grid.SetColumn(catLabel, 2)
        koppen.Children.Add(catLabel)
        Grid.SetRow(leverancier, 2)
        koppen.Children.Add(leverancier)
        Grid.SetRow(catalogus, 2)
        Grid.SetColumn(catalogus, 2)
        koppen.Children.Add(catalogus)

        Dim inhoud As New StackPanel() With {.Spacing = 10, .Width = 720}
        inhoud.Children.Add(koppen)
        inhoud.Children.Add(uitCatalogus)
        inhoud.Children.Add(catPaneel)
        inhoud.Children.Add(zelf)
        inhoud.Children.Add(details)
        inhoud.Children.Add(fout)

        ' The same content is shown again after a validation error, so the user's input and the
        ' red message stay in place. Any button other than "Bewaren" (result 1) ends the dialog
        ' without saving.
        Do
            Dim resultaat As Beheer.ArtikelLeverancier
            Dim gekozenLeverancier As Relaties.Keuze
            Dim ok As Boolean
            Dim keuze As Integer = Await Dialoog.ToonAsync(Me, If(bestaand Is Nothing, "Leverancier toevoegen", "Leverancier wijzigen"),
                                                           inhoud, 780, "Annuleren", "Bewaren")
            If keuze <> 1 Then Return
            gekozenLeverancier = TryCast(leverancier.SelectedItem, Relaties.Keuze)
            ' A missing supplier becomes 0, which the check further down rejects.
            resultaat = New Beheer.ArtikelLeverancier() With {.LeverancierId = If(gekozenLeverancier?.Waarde, 0)}
            ok = True
            If uitCatalogus.IsChecked.GetValueOrDefault() Then
                If gekozen Is Nothing Then
                    fout.Text = "Zoek en kies het artikel in de catalogus van de leverancier (of kies 'Zelf invullen')."
                    ok = False
                Else
                    resultaat.GekoppeldId = gekozen.Id
                    ' The existing code and description are carried over only when the line keeps
                    ' the same catalog link. With a different article they stay empty, and only
                    ' the link id is sent.
                    If bestaand IsNot Nothing AndAlso bestaand.GekoppeldId = gekozen.Id Then
                        resultaat.Code = bestaand.Code
                        resultaat.Omschrijving = bestaand.Omschrijving
                    End If
                End If
            Else
                resultaat.Code = If(code.Text, "").Trim()
                resultaat.Omschrijving = If(omschrijving.Text, "").Trim()
                ' Lees turns empty or unreadable input into 0, so these fields never block saving.
                ' Only an empty code does.
                resultaat.Brutoprijs = Lees(bruto.Text)
                resultaat.Korting = Lees(korting.Text)
                resultaat.Aankoopprijs = Lees(aankoop.Text)
                If resultaat.Code = "" Then
                    fout.Text = "Geef de code van de leverancier."
                    ok = False
                End If
            End If
            ' This check runs last, so its message replaces any earlier one. For example, with no
            ' supplier and no code the user sees "Kies een leverancier.".
            If resultaat.LeverancierId = 0 Then
                fout.Text = "Kies een leverancier."
                ok = False
            End If
            If ok Then
                Await DoeAsync(Function() _diensten.ArtikelLeveranciers.BewaarAsync(_artikelId, resultaat, Verkoop()))
                Return
            End If
        Loop
    End Function

#End Region

#Region "Laden"

    ''' <summary>
    ''' Reloads the info and refreshes both the price-following choice and the row list. On a failed
    ''' read, the message is shown and the screen is left as it was.
    ''' </summary>
    Private Async Function LaadAsync() As Task
        Try
            _info = Await _diensten.ArtikelLeveranciers.LeesAsync(_artikelId)
        Catch ex As Exception
            _melding.Text = Vt("Leveranciers laden lukte niet: ") + ex.Message
            Return
        End Try
        _vullen = True
        _volging.SelectedIndex = CInt(_info.Prijsvolging)
        _vullen = False
        ToonLijst()
    End Function

    ''' <summary>
    ''' Shared across all panels: the catalog list is fetched once and reused for every later dialog
    ''' in the process. A failed fetch leaves it Nothing, so the next dialog tries again.
    ''' </summary>
    Private Shared _catalogi As List(Of Beheer.CatalogusKeuze)

    Private Shared Async Function CatalogiAsync(diensten As Diensten) As Task(Of List(Of Beheer.CatalogusKeuze))
        If _catalogi Is Nothing Then _catalogi = Await diensten.ArtikelLeveranciers.CatalogiAsync()
        Return _catalogi
    End Function

#End Region

End Class
