' Builds the line-related parts of the purchase order view: the receive action row, row layout
' helpers, the totals summary, adding and removing lines, switching the order's project, the
' print-option flyout and a JSON snapshot of the lines. The rows live in _rijen and the order in
' _bon. Every line edit reaches RijGewijzigd, which marks the view as changed through Gewijzigd
' and rebuilds the summary through ToonSom. LijnenStand and ZetLijnenStand turn the lines plus the
' project into a string and back through the private BonStand class, and restoring rebuilds every
' row.
Imports System.Collections.ObjectModel
Imports System.Text.Json
Imports Avalonia
Imports Avalonia.Layout
Imports Avalonia.Threading
Imports Avalonia.Input
Imports PrivoNix.Afdrukken
Imports PrivoNix.Aankoop
Imports PrivoNix.Aanmelding
Imports PrivoNix.Bank1
Imports PrivoNix.Contract
Imports PrivoNix.Data
Imports PrivoNix.Favorieten
Imports PrivoNix.Voorraad
Imports Avalonia.Controls
Imports Avalonia.Media
Imports Avalonia.Interactivity

Partial Public Class BestelbonView
    Inherits UserControl
    Implements ILaadbaar, IHerkenbaar

    'Net als onder Opties in TALTENIX - "OrderSettings.xml"

        Private Function Acties(b As Bestelbon) As Control
            ' A line counts as open only when ordered minus delivered exceeds 0.000001, which
            ' ignores floating-point leftovers. For example, Besteld 5 and Geleverd 5 is closed,
            ' while Geleverd 4.5 leaves 0.5 open.
            Dim openLijnen = b.Lijnen _
                .Where(Function(l) l.Besteld - l.Geleverd > 0.000001).ToList()
            Dim rij As New StackPanel With {
                .Orientation = Orientation.Horizontal, .Spacing = 8, .Margin = New Thickness(0, 8, 0, 0)}
            'Een bewaarde bestelbon met open lijnen kan binnenkomen: zoals
            'in TALTENIX 'doorboeken naar project' / 'doorboeken naar voorraad'.
            'Wat niet ontvangen wordt, blijft open als backorder.
            If _mag AndAlso b.Nummer <> "" AndAlso openLijnen.Count > 0 Then
                ' These buttons exist only for a saved order (non-empty Nummer) with at least one
                ' open line, and only when _mag is set.
                Dim naarProject = New Button With {.Content = "Ontvangen naar project"}
                naarProject.Classes.Add("Primary")
                ToolTip.SetTip(naarProject, "Zoals 'doorboeken naar project' in TALTENIX: de ontvangen hoeveelheid wordt projectkost (nacalculatie, bron bestelbon). Wat je niet ontvangt, wordt backorder.")
                Dim naarVoorraad As New Button With {.Content = "Ontvangen in voorraad"}
                naarVoorraad.Classes.Add("Secondary")
                ToolTip.SetTip(naarVoorraad, "Zoals 'doorboeken naar voorraad' in TALTENIX: materiaal en materieel komen in voorraad (standaardlocatie). Wat je niet ontvangt, wordt backorder.")
                ' Both receive buttons stay disabled while a receipt runs, so a second click
                ' cannot start a parallel receipt. Finally re-enables them even when
                ' ReceiveAsync throws.
                Dim ontvang = Async Function(naar As OntvangstNaar) As Task
                                  naarProject.IsEnabled = False
                                  naarVoorraad.IsEnabled = False
                                  Try
                                      ' Each click builds a new ReceiptButtons that gets both
                                      ' buttons and this view as Owner. The OntvangstNaar value
                                      ' decides between project and stock.
                                      Await (New ReceiptButtons With {.ToProjectButton = naarProject, .ToStockButton = naarVoorraad, .Owner = Me}).ReceiveAsync(naar)
                                  Finally
                                      naarProject.IsEnabled = True
                                      naarVoorraad.IsEnabled = True
                                  End Try
                              End Function
                ' Both handlers share the ontvang function and differ only in the OntvangstNaar
                ' value they pass.
                AddHandler naarProject.Click,
                    Async Sub() Await ontvang(OntvangstNaar.Project)
                AddHandler naarVoorraad.Click,
                    Async Sub() Await ontvang(OntvangstNaar.Voorraad)
                rij.Children.Add(naarProject)
                rij.Children.Add(naarVoorraad)
                ' The direct-to-customer button also requires write access for code 34 through
                ' _diensten.Mag.
                If _diensten.Mag(34, Toegang.Schrijven) Then
                    Dim rechtstreeks = New Button With {.Content = "Rechtstreeks geleverd aan klant…"}
                    rechtstreeks.Classes.Add("Secondary")
                    ToolTip.SetTip(rechtstreeks, "De leverancier leverde rechtstreeks bij de klant (zoals Doorboeken › Leveringsbon in TALTENIX): een leveringsbon voor de klant van het project, aan de verkoopprijs.")
                    AddHandler rechtstreeks.Click,
                        Async Sub()
                            ' Same guard as the receive buttons, for this single button: it stays
                            ' disabled while NaarKlantAsync runs and comes back on even if that
                            ' call throws.
                            rechtstreeks.IsEnabled = False
                            Try
                                Await NaarKlantAsync(rechtstreeks)
                            Finally
                                rechtstreeks.IsEnabled = True
                            End Try
                        End Sub
                    rij.Children.Add(rechtstreeks)
                End If
                ' The hint about adjusting 'Nu binnen' sits inside the branch, so it appears only
                ' together with the receive buttons.
                rij.Children.Add(Midden(Kaart.CreateTextBlock("Pas 'Nu binnen' aan als er minder binnenkwam.", "Muted")))
            End If
            ' _melding is always added, even without buttons. It goes through Kaart.Detach first
            ' because Acties builds a new row each time and an Avalonia control can have only one
            ' parent.
            rij.Children.Add(Midden(Kaart.Detach(_melding)))
            Return rij
        End Function

        ''' <summary>
        ''' Builds a two-column row: title and subtitle fill the star column, and the right-aligned
        ''' pair goes in the Auto column. That right column is left out when both right-hand strings
        ''' are empty.
        ''' </summary>
        Private Shared Function Regel(titel As String, onder As String, rechts As String, rechtsOnder As String) As Control
            Dim rij As New Grid With {
                .ColumnDefinitions = New ColumnDefinitions("*,Auto"),
                .Margin = New Thickness(4, 2),
                .MinWidth = 520}
            Dim tekst As New StackPanel
            tekst.Children.Add(New TextBlock With {.Text = titel, .FontWeight = FontWeight.SemiBold, .TextTrimming = TextTrimming.CharacterEllipsis, .MaxWidth = 420})
            tekst.Children.Add(New TextBlock With {.Text = onder, .FontSize = 11, .Foreground = Thema.Borstel("#5F6773")})
            rij.Children.Add(tekst)
            If rechts <> "" OrElse rechtsOnder <> "" Then
                Dim getal As New StackPanel With {.HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(16, 0, 0, 0)}
                getal.Children.Add(New TextBlock With {.Text = rechts, .FontWeight = FontWeight.SemiBold, .HorizontalAlignment = HorizontalAlignment.Right})
                getal.Children.Add(New TextBlock With {.Text = rechtsOnder, .FontSize = 11, .Foreground = Thema.Borstel("#5F6773"), .HorizontalAlignment = HorizontalAlignment.Right})
                Grid.SetColumn(getal, 1)
                rij.Children.Add(getal)
            End If
            Return rij
        End Function

        ''' <summary>
        ''' Changes the given control in place and returns that same instance, so it can be used
        ''' inline in Children.Add. It overwrites any margin the control already had.
        ''' </summary>
        Private Shared Function Midden(c As Control) As Control
            c.VerticalAlignment = VerticalAlignment.Center
            c.Margin = New Thickness(8, 0, 0, 0)
            Return c
        End Function

        ''' <summary>
        ''' Nothing happens while _vullen is set, so filling the view from code does not mark it as
        ''' changed. Otherwise it sets _gewijzigd, shows the not-saved marker if one exists and
        ''' calls _stappen.LegStraks.
        ''' </summary>
        Private Sub Gewijzigd()
            If _vullen Then Return
            _gewijzigd = True
            If _nietBewaard IsNot Nothing Then _nietBewaard.IsVisible = True
            _stappen.LegStraks()
        End Sub

        ''' <summary>
        ''' With no order loaded this returns an empty string, and ZetLijnenStand treats an empty
        ''' string as nothing to restore.
        ''' </summary>
        Private Function LijnenStand() As String
            If _bon Is Nothing Then Return ""
            Dim stand As New BonStand With {
                .Lijnen = _rijen.Select(Function(r) r.Lijn).ToList(),
                .ProjectId = _bon.ProjectId,
                .Project = _bon.Project}
            Return JsonSerializer.Serialize(stand)
        End Function

        Private Sub ZetLijnenStand(tekst As String)
            ' Both an empty string and the JSON text "null" give Nothing here, and the method then
            ' returns without touching anything.
            Dim stand As BonStand = If(tekst = "", Nothing, JsonSerializer.Deserialize(Of BonStand)(tekst))
            If stand Is Nothing OrElse _bon Is Nothing Then Return
            ' The old selection index is kept so the same position can be selected again after
            ' every row is rebuilt.
            Dim vorigeRij = _lijnen.SelectedIndex
            _rijen.Clear()
            ' A snapshot whose Lijnen is null restores to zero rows.
            For Each l In If(stand.Lijnen, New List(Of BestelLijn))
                ' Each rebuilt row gets the shared RijGewijzigd callback and the current
                ' price-hiding state.
                _rijen.Add(New BestelRij(l, AddressOf RijGewijzigd) With {.PrijzenVerborgen = GeenPrijzen})
            Next
            _bon.ProjectId = If(stand.ProjectId, "")
            _bon.Project = If(stand.Project, "")
            _project.Tekst = _bon.ProjectId
            ToonProjectNaam()
            ' A restore counts as an edit, so the order is marked unsaved unless _vullen is set.
            Gewijzigd()
            ToonSom()
            If _rijen.Count > 0 Then
                ' The old index is clamped to the new row range. For example, index 5 with 3 rows
                ' becomes 2, and -1 (no selection) becomes 0.
                _lijnen.SelectedIndex = Math.Max(0, Math.Min(vorigeRij, _rijen.Count - 1))
                _lijnen.ScrollIntoView(_lijnen.SelectedItem, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' This is the single callback given to every BestelRij, so any cell edit updates both the
        ''' changed state and the totals.
        ''' </summary>
        Private Sub RijGewijzigd()
            Gewijzigd()
            ToonSom()
        End Sub

        ' Het totaal onder de lijnen
        Private Sub ToonSom()
            _som.Children.Clear()
            ' GeenPrijzen is read once. When it is set, only the money totals are left out; weight
            ' and the line count still show.
            Dim verborgen = GeenPrijzen
            If Not verborgen Then
                _som.Children.Add(Kaart.CreateTextBlock(VtF($"Besteld: {Fmt.Euro(_rijen.Sum(Function(r) r.Totaal))}"), "SectionTitle"))
            End If
            ' Weight is the sum of Besteld × GewichtPerEenheid. For example, 10 × 2.5 plus 4 × 0
            ' gives 25 kg. It is shown only when above zero and the ShowWeight order option is on.
            Dim gewicht As Double = _rijen.Sum(Function(r) r.Lijn.Besteld * r.Lijn.GewichtPerEenheid)
            If gewicht > 0 AndAlso Documentopties.Lees(BestelOpties, "ShowWeight") Then _
                _som.Children.Add(Kaart.CreateTextBlock(VtF($"Gewicht: {gewicht:#,##0.##} kg"), "SectionTitle"))
            ' Wat nog te ontvangen is, aan de aankoopprijs; lijnen met SeqNr 0 tellen niet.
            Dim nog = _rijen.Where(Function(r) r.Lijn.SeqNr <> 0).Sum(Function(r) Math.Max(0, r.Lijn.Besteld - r.Lijn.Geleverd) * r.Lijn.Aankoopprijs)
            ' The Max(0, …) above means over-delivery never lowers the total: Besteld 10 with
            ' Geleverd 12 adds 0. The amount is shown only for a saved order.
            If _bon.Nummer <> "" AndAlso Not verborgen Then _
                _som.Children.Add(Kaart.CreateTextBlock(VtF($"Nog te ontvangen: {Fmt.Euro(nog)}"), "SectionTitle"))
            ' Uses the same 0.000001 tolerance as Acties, so the open count matches the lines the
            ' receive buttons act on.
            Dim nogAf = _rijen.Where(Function(r) r.Lijn.Besteld - r.Lijn.Geleverd > 0.000001).Count()
            ' Example: three rows with one open on a saved order without a project gives "3
            ' lijnen, 1 nog open" plus the no-project note.
            _som.Children.Add(Midden(Kaart.CreateTextBlock(If(_rijen.Count = 0, "nog geen lijnen: zoek hierboven een artikel",
                VtF($"{_rijen.Count} lijnen") &
                If(_bon.Nummer <> "", VtF($", {nogAf} nog open"), "") &
                If(_bon.ProjectId = "", Vt(" · zonder project gaat alles naar de voorraad"), "")), "Muted")))
        End Sub

        ' Een nieuwe lijn krijgt het project uit het zoekvak.
        Private Sub VoegToe(l As BestelLijn)
            ' Reads the project box safely even when _project does not exist yet, and trims the
            ' text.
            Dim projectId = If(_project?.Tekst, "").Trim()
            l.ProjectId = projectId
            ' Doel follows whether a project id was found.
            l.Doel = If(projectId <> "", Projectnummer.Sterkte, Projectnummer.Blanco)
            ' Only a zero quantity is replaced by 1; other values are kept.
            If l.Besteld = 0 Then l.Besteld = 1
            Dim rij As New BestelRij(l, AddressOf RijGewijzigd) With {.PrijzenVerborgen = GeenPrijzen}
            _rijen.Add(rij)
            RijGewijzigd()
            _lijnen.SelectedItem = rij
            ' Column 2 is the column the new row scrolls to and later enters edit mode in.
            _lijnen.ScrollIntoView(rij, _lijnen.Columns(2))
            ' Posted at Background priority so it runs after the grid has handled the new row and
            ' selection. Only then is that cell focused and edited.
            Dispatcher.UIThread.Post(Sub()
                                         _lijnen.CurrentColumn = _lijnen.Columns(2)
                                         _lijnen.Focus()
                                         _lijnen.BeginEdit()
                                     End Sub, DispatcherPriority.Background)
        End Sub

        ''' <summary>
        ''' Removal is refused, with a message in _melding, when no row is selected or the row
        ''' reports KanWijzigen as false.
        ''' </summary>
        Private Sub VerwijderLijn()
            Dim rij = TryCast(_lijnen.SelectedItem, BestelRij)
            If rij Is Nothing Then
                _melding.Text = "Kies eerst de lijn die weg moet."
            ElseIf Not rij.KanWijzigen Then
                _melding.Text = "Van deze lijn is al iets ontvangen; ze kan niet meer weg."
            Else
                _rijen.Remove(rij)
                RijGewijzigd()
            End If
        End Sub

        Private Sub ZetProject(id As String, naam As String)
            ' The old id is kept before it is overwritten, so rows that followed the old project
            ' can still be found.
            Dim oud = _bon.ProjectId
            _bon.ProjectId = id
            _bon.Project = naam
            _project.Tekst = id
            ToonProjectNaam()
            ' Lijnen die het oude project volgden, volgen het nieuwe
            For Each rij In _rijen.Where(Function(r) r.Project = oud).ToList()
                ' The matching rows are copied by ToList before this loop, so changing their
                ' Project does not disturb the enumeration. Clearing the project sends those rows
                ' to stock.
                If id = "" Then rij.Voorraad = True Else rij.Project = id
            Next
            Gewijzigd()
            ToonSom()
        End Sub

        Private Sub ToonProjectNaam()
            ' A null project id is treated as empty, which hides the project link.
            Dim id As String = If(_bon.ProjectId, "")
            _projectNaam.IsVisible = id <> ""
            ' For example, project name "Dak" gives the text "Project openen · Dak  ›"; without a
            ' name only "Project openen  ›" remains.
            _projectNaam.Content = New TextBlock With {
                .Text = Vt("Project openen") & If(If(_bon.Project, "") <> "", " · " & _bon.Project, "") & "  ›",
                .TextTrimming = TextTrimming.CharacterEllipsis}
            ToolTip.SetTip(_projectNaam, VtF($"Project {id} openen."))
        End Sub

        ''' <summary>
        ''' Prices are hidden on the printout if the user's rights hide prices or if the per-user
        ''' setting is on (default off).
        ''' </summary>
        Private Function PrijzenVerbergen() As Boolean
            Return _rechten.PrijzenVerborgen _
                OrElse TaltenixGebruikersinstellingen.Lees(Instellingen, Scherm, "HidePriceOnPrintOut", False, "UserSettings")
        End Function

        Private Function Afdrukopties() As AfdrukOpties
            ' The supplier code setting defaults to on when nothing is stored.
            Return New AfdrukOpties With {
                .PrijzenVerbergen = PrijzenVerbergen(),
                .CodeLeverancier = TaltenixGebruikersinstellingen.Lees(Instellingen, Scherm, "UseSupplierRef", True, "UserSettings")}
        End Function

        ' De twee afdrukvinkjes van de bestelbon uit het menu Opties van TALTENIX.
        Private Function AfdrukoptiesKnop() As Button
            Dim hidePrice = New CheckBox With {.Content = "Prijzen verbergen op de afdruk"}
            Dim usePartNr = New CheckBox With {.Content = "Code van de leverancier afdrukken in plaats van onze artikelcode"}
            Dim info = Kaart.CreateTextBlock("", "Muted")
            info.TextWrapping = TextWrapping.Wrap
            info.MaxWidth = 340
            Dim inhoud As New StackPanel With {.Spacing = 8, .Margin = New Thickness(6)}
            inhoud.Children.Add(Kaart.CreateTextBlock("Afdrukopties", "SectionTitle"))
            inhoud.Children.Add(hidePrice)
            inhoud.Children.Add(usePartNr)
            inhoud.Children.Add(info)
            Dim vouwer As New Flyout With {.Content = inhoud, .Placement = PlacementMode.BottomEdgeAlignedRight}
            vouwer.FlyoutPresenterClasses.Add("Breed")
            Dim knop As New Button With {
                .Content = "Afdrukopties ▾",
                .Flyout = vouwer}
            knop.Classes.Add("Secondary")
            ToolTip.SetTip(knop, "Geldt voor jou op deze pc, net als in TALTENIX (Bestelbon, menu Opties).")
            ' Each time the flyout opens, both boxes are reloaded from the stored settings and old
            ' error text is cleared, so they show the current values.
            AddHandler knop.Click, Sub()
                                       Dim opties = Afdrukopties()
                                       hidePrice.IsChecked = opties.PrijzenVerbergen
                                       usePartNr.IsChecked = opties.CodeLeverancier
                                       info.Text = ""
                                   End Sub
            ' Each checkbox click stores its setting at once; there is no separate save step.
            AddHandler hidePrice.Click, Sub() Bewaar("HidePriceOnPrintOut", CBool(hidePrice.IsChecked), info)
            AddHandler usePartNr.Click, Sub() Bewaar("UseSupplierRef", CBool(usePartNr.IsChecked), info)
            Return knop
        End Function

        ''' <summary>
        ''' A failed save is caught and its message shown in the flyout's text block instead of
        ''' being thrown. The checkbox keeps its new state either way.
        ''' </summary>
        Private Shared Sub Bewaar(naam As String, waarde As Boolean, uitleg As TextBlock)
            Try
                TaltenixGebruikersinstellingen.Zet(Instellingen, Scherm, naam, waarde)
            Catch ex As Exception
                uitleg.Text = Vt("Bewaren lukte niet: ") & ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' A favourite exists only when an order is loaded and has a number. Its key is
        ''' "bestelbon:" plus that number, and the project id is shown below it.
        ''' </summary>
        Public Function Herkenning() As Favoriet Implements IHerkenbaar.Herkenning
            If _bon Is Nothing OrElse String.IsNullOrEmpty(_nummer) Then Return Nothing
            Return New Favoriet With {
                .Sleutel = "bestelbon:" & _nummer,
                .Titel = _nummer & "  ·  " & _bon.Leverancier,
                .Icoon = "bestelbon",
                .Soort = "Bestelbon",
                .Onder = _bon.ProjectId}
        End Function

        Private Sub CommitLijnen()
            ' Pushes any cell still being edited into its row. It does nothing when the grid has
            ' not been built.
            _lijnen?.CommitEdit()
        End Sub

        Private Function IsStartProject(p As BestelProject) As Boolean
            ' A project is the start project when its Id equals _startProject.
            Return p.Id = _startProject
        End Function

        ''' <summary>
        ''' Shape of the lines snapshot. Its public read-write properties are what System.Text.Json
        ''' writes and reads.
        ''' </summary>
        Private Class BonStand
            Public Property Lijnen As List(Of BestelLijn)
            Public Property ProjectId As String
            Public Property Project As String
        End Class

End Class
