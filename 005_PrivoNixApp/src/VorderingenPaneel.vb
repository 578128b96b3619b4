' Builds the "Vorderingen" tab of a project sheet as an Avalonia UserControl whose whole content
' is rebuilt from one Vorderingsdossier each time it loads. The constructor posts LaadAsync, which
' fetches the dossier through _diensten.Vorderingen and calls Bouw. Bouw stacks the step pills,
' the offers card, the price-revision card, the claims card and the shared message block into a
' scroll viewer. Every action that changes data follows the same order: call the service, await
' LaadAsync so the page is rebuilt from fresh data, then write a result into _melding. _melding is
' one TextBlock reused across rebuilds, so that message survives the rebuild.
Imports System.Globalization
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports Avalonia.VisualTree
Imports PrivoNix.Aanmelding
Imports PrivoNix.Projecten


''' <summary>Het tabblad ‘Vorderingen’ van een projectfiche: de gekoppelde
''' offertes, de prijsherziening en de vorderingen, die je opent om de
''' hoeveelheden in te vullen.</summary>
Public Class VorderingenPaneel
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _projectId As String
    ''' <summary>
    ''' Replaced on every successful load. All card builders read it, so Bouw may only run after it
    ''' has been assigned.
    ''' </summary>
    Private _dossier As Vorderingsdossier
    ''' <summary>
    ''' False until the first attachment. The constructor already starts the first load, so only
    ''' later attachments trigger another load.
    ''' </summary>
    Private _alGetoond As Boolean
    ''' <summary>
    ''' Single message block shared by every rebuild. Bouw moves it from the old page to the new one
    ''' instead of creating a fresh block, so a message set just before or after a reload stays
    ''' visible.
    ''' </summary>
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")

    Public Const MenuVorderingen As Integer = 49
    ''' <summary>
    ''' Set while LaadAsync is running. A second call during that time only sets _opnieuw, so two
    ''' loads never overlap.
    ''' </summary>
    Private _laden As Boolean
    Private _opnieuw As Boolean
    ''' <summary>
    ''' Belgian Dutch culture for basis values, so decimals are written with a comma.
    ''' </summary>
    Private Shared ReadOnly Be As CultureInfo = CultureInfo.GetCultureInfo("nl-BE")

    Private ReadOnly Property MagWijzigen As Boolean
        Get
            ' Evaluated again on every read, so each control asks at the moment it is built
            ' whether editing is allowed.
            Return _diensten.Mag(MenuVorderingen, Toegang.Wijzigen)
        End Get
    End Property

    Public Sub New(diensten As Diensten, projectId As String)
        _diensten = diensten
        _projectId = projectId
        _melding.TextWrapping = TextWrapping.Wrap
        ' Placeholder shown until the first load replaces Content.
        Content = Kaart.Laden("Vorderingen laden…")
        ' A constructor cannot await, so the first load is posted to the UI thread and runs after
        ' construction has finished.
        Dispatcher.UIThread.Post(Async Sub()
                                     Await LaadAsync()
                                 End Sub)
    End Sub

    Protected Overrides Sub OnAttachedToVisualTree(e As VisualTreeAttachmentEventArgs)
        MyBase.OnAttachedToVisualTree(e)
        ' Each later attachment, such as when the control is placed back into the visual tree,
        ' reloads the dossier so changed totals and states show.
        If _alGetoond Then Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
        _alGetoond = True
    End Sub

    ''' <summary>Het hele scherm ineens opbouwen: eerst de rij stappen, dan de
    ''' offertes links en de herziening rechts, en daaronder de vorderingen.</summary>
    Private Sub Bouw()
        ' An Avalonia control can have only one parent. The shared message block must leave the
        ' previous page before it is added to the new one, otherwise adding it fails.
        TryCast(_melding.Parent, Panel)?.Children.Remove(_melding)
        Dim pagina As New StackPanel With {.Spacing = 14, .Margin = New Thickness(0, 0, 14, 14)}
        pagina.Children.Add(Stappen())
        ' Three columns: offers take three fifths of the width, a fixed 16-pixel gap, and the
        ' revision card two fifths in column 2. The offers card stays in the default column 0.
        Dim kast As New Grid With {.ColumnDefinitions = New ColumnDefinitions("3*,16,2*")}
        kast.Children.Add(OffertesKaart())
        Dim rechts = HerzieningKaart()
        Grid.SetColumn(rechts, 2)
        kast.Children.Add(rechts)
        pagina.Children.Add(kast)
        pagina.Children.Add(VorderingenKaart())
        ' The message block goes last, below the claims card.
        pagina.Children.Add(Ouder.Los(_melding))
        Dim scroll As New ScrollViewer
        scroll.Content = pagina
        Content = scroll
    End Sub

    Private Sub Melding(t As String)
        _melding.Text = t
    End Sub

    ''' <summary>De drie stappen als pilletjes; een pil kleurt groen zodra de
    ''' stap klaar is.</summary>
    Private Function Stappen() As Control
        ' Step 1 counts as done as soon as any linked offer has posts in the claims.
        Dim offertes = _dossier.Offertes.Any(Function(o) o.InVordering)
        Dim herziening = _dossier.Formule.Ingevuld
        Dim vorderingen = _dossier.Vorderingen.Count > 0
        Dim wrap As New WrapPanel With {.Orientation = Orientation.Horizontal}
        Dim stap = Sub(nr As Integer, tekst As String, klaar As Boolean)
                       Dim pil As New Border With {.CornerRadius = New CornerRadius(14)}
                       pil.Padding = New Thickness(12, 5)
                       pil.Margin = New Thickness(0, 0, 8, 0)
                       pil.Background = Thema.Borstel(If(klaar, "#EAF5D7", "#FFFFFF"))
                       pil.Child = New TextBlock With {.Text = If(klaar, "✓  ", $"{nr}.  ") & Vt(tekst),
                                                        .FontSize = 13, .FontWeight = FontWeight.SemiBold,
                                                        .Foreground = Thema.Borstel(If(klaar, "#4E7A0F", "#1F2933"))}
                       wrap.Children.Add(pil)
                   End Sub
        stap(1, "Offertes koppelen (basis, meerwerk, extra)", offertes)
        ' Step 2 is only shown as done when step 1 is also done, so a filled-in formula without
        ' linked offers stays open.
        stap(2, "Prijsherziening kiezen", offertes AndAlso herziening)
        stap(3, "Vorderen", vorderingen)
        ' The colour of the outer card depends only on whether at least one claim exists.
        Dim kaart As New Border With {.Child = wrap, .CornerRadius = New CornerRadius(10),
                                      .Padding = New Thickness(14, 10),
                                      .Background = Thema.Borstel(If(vorderingen, "#F0F8E4", "#E8F2FA")),
                                      .BorderBrush = Thema.Borstel(If(vorderingen, "#CDE6A8", "#BFD9EC")),
                                      .BorderThickness = New Thickness(1)}
        Return kaart
    End Function

    ''' <summary>
    ''' Wraps content in a "Card" border with a section title. The optional control on the right is
    ''' docked first because a DockPanel lets its last child fill the remaining space, which must be
    ''' the title.
    ''' </summary>
    Private Shared Function KaartRand(titel As String, inhoud As Control, Optional rechts As Control = Nothing) As Border
        Dim inner As New StackPanel With {.Spacing = 10}
        Dim kop As New DockPanel
        If rechts IsNot Nothing Then
            DockPanel.SetDock(rechts, Dock.Right)
            kop.Children.Add(rechts)
        End If
        kop.Children.Add(Kaart.CreateTextBlock(titel, "SectionTitle"))
        inner.Children.Add(kop)
        inner.Children.Add(inhoud)
        Dim rand As New Border With {.Child = inner}
        rand.Classes.Add("Card")
        Return rand
    End Function

    ''' <summary>De naam van een soort werk.</summary>
    Private Shared Function SoortNaam(s As WerkSoort) As String
        ' Any value other than Meerwerk and Basis is named "Extra".
        Select Case s
            Case WerkSoort.Meerwerk : Return "Meerwerk"
            Case WerkSoort.Basis : Return "Basis"
            Case Else : Return "Extra"
        End Select
    End Function

    ''' <summary>Een offerte die al aan het project hangt: de soort kies je zelf
    ''' (basis en meerwerk worden herzien, extra niet), en ze is los te koppelen
    ''' zolang er niets van gevorderd werd.</summary>
    Private Function OfferteRegel(o As ProjectOfferte) As Control
        Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("130,*,Auto,Auto")}
        ' The index is the kind's value minus one, and the handler below converts back with plus
        ' one. The three strings must therefore stay in the order of the WerkSoort values. An
        ' offer without a kind is shown as Basis.
        Dim soort As New ComboBox With {.ItemsSource = New String() {"Basis", "Meerwerk", "Extra"},
                                        .SelectedIndex = CInt(If(o.Soort, WerkSoort.Basis)) - 1,
                                        .IsEnabled = MagWijzigen, .MinWidth = 120, .Margin = New Thickness(0, 0, 10, 0)}
        ToolTip.SetTip(soort, "Basis en meerwerk worden herzien; extra werk niet.")
        ' The handler is added after SelectedIndex is set, so building the row does not itself
        ' trigger a save.
        AddHandler soort.SelectionChanged, Async Sub(s, e)
                                               Dim nw = CType(soort.SelectedIndex + 1, WerkSoort)
                                               ' Nothing is stored when the choice equals the
                                               ' stored kind, with a missing kind counting as
                                               ' Basis.
                                               If nw = If(o.Soort, WerkSoort.Basis) Then Return
                                               Try
                                                   Await _diensten.Vorderingen.ZetSoortAsync(_projectId, o.Id, nw)
                                                   ' The reload rebuilds this row with the new kind.
                                                   ' The message is set afterwards so it lands in the
                                                   ' rebuilt page.
                                                   Await LaadAsync()
                                                   Melding(VtF($"Offerte {o.Id} is nu {Vt(SoortNaam(nw)).ToLowerInvariant}."))
                                               Catch ex As Exception
                                                   Melding(Vt("Lukte niet: ") & ex.Message)
                                               End Try
                                           End Sub
        rij.Children.Add(soort)
        Dim tekst As New StackPanel With {.VerticalAlignment = VerticalAlignment.Center}
        tekst.Children.Add(New TextBlock With {.Text = $"{o.Id}  ·  {If(o.Omschrijving = "", Vt(""), o.Omschrijving)}",
                                               .FontWeight = FontWeight.SemiBold, .TextTrimming = TextTrimming.CharacterEllipsis})
        ' The date and separator are only prefixed when the offer has a date.
        tekst.Children.Add(Kaart.CreateTextBlock($"{If(o.Datum.HasValue, Fmt.Datum(o.Datum) & "  ·  ", "")}{Vt(If(o.InVordering, "posten beschikbaar om te vorderen", "nog niet in de vorderingen"))}",
                                                 "Muted"))
        Grid.SetColumn(tekst, 1)
        rij.Children.Add(tekst)
        Dim bedrag As New TextBlock With {.Text = Fmt.Prijs(o.Bedrag), .VerticalAlignment = VerticalAlignment.Center,
                                          .FontWeight = FontWeight.SemiBold, .Margin = New Thickness(10, 0)}
        Grid.SetColumn(bedrag, 2)
        rij.Children.Add(bedrag)
        Dim los As New Button With {.Content = Iconen.Maak("verwijder", 14, ""), .Padding = New Thickness(8, 4), .IsEnabled = MagWijzigen}
        los.Classes.Add("Ghost")
        ToolTip.SetTip(los, "Los van het project (enkel zolang er niets van gevorderd werd)")
        AddHandler los.Click, Async Sub(s, e)
                                  ' The cancel and unlink captions are passed in that order. Only
                                  ' a result of 1 continues; any other result leaves everything as
                                  ' it is.
                                  If Not Await Dialoog.VraagAsync(Me, VtF($"Offerte {o.Id} loskoppelen?"),
                                                                  "De offerte en haar posten gaan uit de vorderingen van dit project. De offerte zelf blijft bestaan.",
                                                                  "Annuleren", "Loskoppelen") = 1 Then Return
                                  ' The service reports failure as a returned text rather than an
                                  ' exception: empty means success. The page is reloaded in both
                                  ' cases.
                                  Dim fout = Await _diensten.Vorderingen.OntkoppelAsync(_projectId, o.Id)
                                  Await LaadAsync()
                                  Melding(If(fout = "", VtF($"Offerte {o.Id} is losgekoppeld."), Vt(fout)))
                              End Sub
        Grid.SetColumn(los, 3)
        rij.Children.Add(los)
        Return rij
    End Function

    ''' <summary>Een offerte in de keuzelijst van ‘koppel een offerte’: hoe ze
    ''' heet, wanneer ze gedateerd is, of ze goedgekeurd is en of ze al aan het
    ''' project hangt.</summary>
    Private Shared Function OfferteKeuze(o As ProjectOfferte) As Control
        Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        Dim links As New StackPanel
        links.Children.Add(New TextBlock With {.Text = $"{o.Id}  ·  {If(o.Omschrijving = "", Vt(""), o.Omschrijving)}", .FontWeight = FontWeight.SemiBold})
        ' The muted line joins the date, the approval state and, when the offer already has a
        ' kind, the note that it is attached to the project.
        links.Children.Add(Kaart.CreateTextBlock($"{If(o.Datum.HasValue, Fmt.Datum(o.Datum), "")}{Vt(If(o.Goedgekeurd, "  ·  goedgekeurd", "  ·  niet goedgekeurd"))}{If(o.Soort.HasValue, Vt("  ·  al aan het project"), "")}",
                                                 "Muted"))
        rij.Children.Add(links)
        Dim bedrag As New TextBlock With {.Text = Fmt.Prijs(o.Bedrag), .VerticalAlignment = VerticalAlignment.Center,
                                          .FontWeight = FontWeight.SemiBold}
        Grid.SetColumn(bedrag, 1)
        rij.Children.Add(bedrag)
        Return rij
    End Function

    ''' <summary>Een basiswaarde als getal, nergens in wetenschappelijke vorm.</summary>
    Private Shared Function Getal(w As Double) As String
        ' Zero is shown as an empty box, so unfilled basis values look blank instead of "0".
        ' LeesVak turns an empty box back into 0.
        If w = 0 Then Return ""
        ' Custom format with at most five decimals and never an exponent. For example, 0.123456
        ' becomes "0,12346" and 1234.5 becomes "1234,5". Values below 0.000005 round to "0".
        Return w.ToString("0.#####", Be)
    End Function

    Private Shared Function LeesVak(t As TextBox) As Double
        ' The result of Fichevelden.LeesGetal is ignored. Whatever it leaves in w is returned,
        ' which is 0 if it does not assign it.
        Dim w As Double : Fichevelden.LeesGetal(t.Text, w) : Return w
    End Function

    ''' <summary>Een veld van de formule: label, vak, uitleg als tooltip. Een
    ''' tekst gaat links uitgelijnd, een getal rechts.</summary>
    Private Function Blok(label As String, tekst As String, uitleg As String,
                          rechts As Boolean) As (Control, TextBox)
        ' Without write access the box becomes read-only. The box is returned next to the layout
        ' so the caller can read its text when saving.
        Dim vak As New TextBox With {.Text = tekst, .IsReadOnly = Not MagWijzigen,
                                     .HorizontalContentAlignment = If(rechts, HorizontalAlignment.Right, HorizontalAlignment.Left)}
        If uitleg <> "" Then ToolTip.SetTip(vak, uitleg)
        Dim kol As New StackPanel With {.Spacing = 4}
        kol.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
        kol.Children.Add(vak)
        Return (kol, vak)
    End Function

    ''' <summary>Een rij velden, naast elkaar en even breed.</summary>
    Private Shared Function NaastElkaar(items As IList(Of Control)) As Grid
        ' Builds star columns separated by 10-pixel gaps. Three items give "*,10,*,10,*" and sit
        ' in columns 0, 2 and 4. An empty list still gets one "*" column but no children.
        Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions(
            String.Join(",10,", Enumerable.Repeat("*", Math.Max(1, items.Count))))}
        For i = 0 To items.Count - 1
            Grid.SetColumn(items(i), i * 2)
            rij.Children.Add(items(i))
        Next
        Return rij
    End Function

    ''' <summary>De prijsherziening: de formule, haar basiswaarden (eventueel
    ''' opgezocht bij de indexen per maand), de aftrek en de controles bij het
    ''' bewaren.</summary>
    Private Function HerzieningKaart() As Control
        ' Every edit ends up in f: text fields, values, coefficients, code and wage series. The
        ' save handler then stores the whole dossier.
        Dim f = _dossier.Formule
        Dim inhoud As New StackPanel With {.Spacing = 8}
        ' A formula this app cannot compute only gets an explanation. It gets no fields and no
        ' save button, so nothing in it can be changed here.
        If Not f.Rekenbaar Then
            Dim onbekend = Kaart.CreateTextBlock(VtF($"Dit project gebruikt een onbekende formule ({f.Naam.ToLowerInvariant}). Die rekent deze app niet: maak de vorderingen met herziening in TALTENIX. ") &
                                                 Vt("Vorderingen zonder herziening kunnen hier wel."),
                                                 "Muted")
            onbekend.TextWrapping = TextWrapping.Wrap
            inhoud.Children.Add(onbekend)
            Return KaartRand("2. Prijsherziening", inhoud)
        End If
        Dim codes = Herzieningsformule.Codes.ToList
        Dim keuze As New ComboBox With {.ItemsSource = codes.Select(Function(c) Herzieningsformule.KeuzeTekst(c)).ToList,
                                        .SelectedIndex = Math.Max(0, codes.IndexOf(f.Code)),
                                        .HorizontalAlignment = HorizontalAlignment.Stretch,
                                        .IsEnabled = MagWijzigen}
        inhoud.Children.Add(keuze)
        Dim velden As New StackPanel With {.Spacing = 8}
        inhoud.Children.Add(velden)
        ' Maps "nothing selected" (−1) to the first code as well, so the rest of the card always
        ' has a code to work with.
        Dim gekozenCode = Function() codes(Math.Max(0, keuze.SelectedIndex))
        ' Only wage series are offered. The stored LoonReeks selects one, and an unknown series
        ' falls back to the first.
        Dim reeksen = IndexReeks.Alle.Where(Function(r) r.IsLoon).ToList
        ' De loonindexreeks waarmee ‘Neem de indexen’ de basiswaarden met reeks LOON zoekt.
        Dim kwartaalKeuze As New ComboBox With {
            .ItemsSource = reeksen.Select(Function(r) r.Naam).ToList,
            .HorizontalAlignment = HorizontalAlignment.Stretch,
            .SelectedIndex = Math.Max(0, reeksen.FindIndex(Function(r) r.Code = f.LoonReeks)),
            .IsEnabled = MagWijzigen}
        Dim kwartaalBlok As New StackPanel With {.Spacing = 4}
        kwartaalBlok.Children.Add(Kaart.CreateTextBlock("Loonindex s", "FieldLabel"))
        kwartaalBlok.Children.Add(kwartaalKeuze)
        ' Maand van de offerte waarvoor ‘Neem de indexen’ de basiswaarden zoekt.
        Dim offerteMaand As New CalendarDatePicker With {.SelectedDate = Date.Today,
                                                         .SelectedDateFormat = CalendarDatePickerFormat.Custom,
                                                         .CustomDateFormatString = "MM/yyyy",
                                                         .Width = 130, .IsEnabled = MagWijzigen}
        Dim indexen As New Button With {.Content = "Neem de indexen", .IsEnabled = MagWijzigen}
        indexen.Classes.Add("Secondary")
        ToolTip.SetTip(indexen, "De basiswaarden met een indexreeks opzoeken bij ‘Indexen per maand’ (de andere vul je met de hand in).")
        Dim indexBalk As New WrapPanel With {.Orientation = Orientation.Horizontal, .ItemSpacing = 8, .LineSpacing = 6}
        indexBalk.Children.Add(Kaart.CreateTextBlock("Maand van de offerte", "Muted"))
        indexBalk.Children.Add(offerteMaand)
        indexBalk.Children.Add(indexen)
        ' Each formula field paired with its text box. It is refilled by every rebuild of the
        ' fields and read by both the save and the index lookup.
        Dim vakken As New List(Of (FormuleVeld, TextBox))
        ' Coefficient rows of formula 6: number, b box and X box.
        Dim punten As New List(Of (Nr As Integer, B As TextBox, X As TextBox))
        ' True only while the formula-6 coefficient rows are on screen. This way coefficients are
        ' never overwritten from a stale or empty list.
        Dim puntenBezig As Boolean = False
        ' The code whose fields are currently built. The combo handler compares against it to
        ' avoid a needless rebuild.
        Dim codeGeladen As Integer = f.Code
        ' Copies the boxes into f: text trimmed, numbers through LeesVak. Coefficients are
        ' replaced only while formula 6 is shown, and rows with both b and X zero are dropped. For
        ' example, rows b1=0,4/X1=110 and an empty row 2 keep only row 1.
        Dim bewaarVelden = Sub()
                               For Each v In vakken
                                   If v.Item1.Soort = FormuleVeldSoort.Tekst Then
                                       f.Teksten(v.Item1.Kolom) = If(v.Item2.Text, "").Trim
                                   Else
                                       f.ZetWaarde(v.Item1.Kolom, LeesVak(v.Item2))
                                   End If
                               Next
                               If puntenBezig Then
                                   f.Coefficienten250 = punten.Select(Function(r) New Coefficient250 With {.Id = r.Nr, .B = LeesVak(r.B), .X = LeesVak(r.X)}).
                                                               Where(Function(c) c.B <> 0 OrElse c.X <> 0).ToList
                               End If
                           End Sub
        ' Rebuilds the fields for one code. The lists are cleared first because bewaarVelden and
        ' the index lookup read them afterwards. Code 0 leaves only the combo, without wage choice
        ' or index bar.
        Dim bouwVelden = Sub(code As Integer)
                             velden.Children.Clear()
                             vakken.Clear()
                             punten.Clear()
                             puntenBezig = False
                             codeGeladen = code
                             ' De loonkeuze en de balk komen onderaan terug zodra er
                             ' een formule gekozen is.
                             TryCast(kwartaalBlok.Parent, Panel)?.Children.Remove(kwartaalBlok)
                             TryCast(indexBalk.Parent, Panel)?.Children.Remove(indexBalk)
                             If code <> 0 Then
                                 ' Fields are grouped by Groep. The group without a name gets the
                                 ' muted formula text. Named groups get a label whose text depends
                                 ' on whether the group is "Fase a".
                                 For Each groep In Herzieningsformule.Velden(code).GroupBy(Function(v) v.Groep)
                                     Dim kop = Kaart.CreateTextBlock(If(groep.Key = "",
                                                                        Herzieningsformule.FormuleTekst(code, True),
                                                                        Herzieningsformule.FormuleTekst(code, groep.Key = "Fase a")),
                                                                     If(groep.Key = "", "Muted", "FieldLabel"))
                                     kop.TextWrapping = TextWrapping.Wrap
                                     If groep.Key <> "" Then kop.Margin = New Thickness(0, 6, 0, 0)
                                     velden.Children.Add(kop)
                                     ' Fields sharing a Rij value are laid out side by side at
                                     ' equal width.
                                     For Each rij In groep.GroupBy(Function(v) v.Rij)
                                         Dim controls As New List(Of Control)
                                         For Each v In rij
                                             ' Values come from f, so values saved into f before a
                                             ' switch of formula reappear wherever the new formula
                                             ' uses the same column.
                                             Dim waarde = If(v.Soort = FormuleVeldSoort.Tekst, f.Tekst(v.Kolom), Getal(f.Waarde(v.Kolom)))
                                             Dim veld = Blok(v.Label, waarde, v.Uitleg, v.Soort <> FormuleVeldSoort.Tekst)
                                             ' Text fields are limited to 10 characters.
                                             If v.Soort = FormuleVeldSoort.Tekst Then veld.Item2.MaxLength = 10
                                             vakken.Add((v, veld.Item2))
                                             controls.Add(veld.Item1)
                                         Next
                                         velden.Children.Add(NaastElkaar(controls))
                                     Next
                                 Next
                                 ' Formule 6 heeft een vrij aantal coëfficiënten b, elk
                                 ' met een basiswaarde X.
                                 If code = 6 Then
                                     puntenBezig = True
                                     Dim coefPaneel As New StackPanel With {.Spacing = 6}
                                     ' The X label is read from the text stored in f when the
                                     ' fields are built.
                                     Dim naam = Herzieningsformule.NaamX(f.Tekst("X_text_value"))
                                     Dim voegToe As Action(Of Coefficient250) = Nothing
                                     voegToe = Sub(c250 As Coefficient250)
                                                   Dim b = Blok($"b{c250.Id}", Getal(c250.B), "Coëfficiënt", True)
                                                   Dim x = Blok(VtF($"{naam.ToUpperInvariant}{c250.Id} (basis)"), Getal(c250.X), "De index bij de offerte", True)
                                                   Dim weg As New Button With {.Content = Iconen.Maak("verwijder", 14, ""), .Padding = New Thickness(8, 4),
                                                                                .IsEnabled = MagWijzigen, .VerticalAlignment = VerticalAlignment.Bottom}
                                                   weg.Classes.Add("Ghost")
                                                   Dim paar = NaastElkaar(New List(Of Control) From {b.Item1, x.Item1})
                                                   Dim dok As New DockPanel
                                                   DockPanel.SetDock(weg, Dock.Right)
                                                   dok.Children.Add(weg)
                                                   dok.Children.Add(paar)
                                                   ' Each coefficient row is registered in punten,
                                                   ' which bewaarVelden reads.
                                                   punten.Add((c250.Id, b.Item2, x.Item2))
                                                   coefPaneel.Children.Add(dok)
                                                   AddHandler weg.Click, Sub(s, e)
                                                                             ' Removing the row from punten as well as from the
                                                                             ' panel makes bewaarVelden drop that coefficient on
                                                                             ' the next save.
                                                                             punten.RemoveAll(Function(r) r.Nr = c250.Id)
                                                                             coefPaneel.Children.Remove(dok)
                                                                         End Sub
                                               End Sub
                                     For Each coef In f.Coefficienten250.OrderBy(Function(c) c.Id)
                                         voegToe(coef)
                                     Next
                                     Dim extraB As New Button With {.Content = "+  Coëfficiënt", .IsEnabled = MagWijzigen}
                                     extraB.Classes.Add("Secondary")
                                     AddHandler extraB.Click, Sub(s, e)
                                                                  ' The next number is one above the highest existing
                                                                  ' one, or 1 when there are none. Ids 1, 2 and 4 give
                                                                  ' 5; gaps left by deleted rows are not reused.
                                                                  Dim volgend = If(punten.Count = 0, 1, punten.Max(Function(r) r.Nr) + 1)
                                                                  voegToe(New Coefficient250 With {.Id = volgend})
                                                              End Sub
                                     velden.Children.Add(Kaart.CreateTextBlock(VtF($"Coëfficiënten b en hun basis {naam.ToUpperInvariant}"), "FieldLabel"))
                                     velden.Children.Add(coefPaneel)
                                     velden.Children.Add(extraB)
                                 End If
                                 ' The wage choice and index bar always come after the fields of
                                 ' the chosen formula.
                                 velden.Children.Add(kwartaalBlok)
                                 velden.Children.Add(indexBalk)
                             End If
                         End Sub
        bouwVelden(f.Code)
        ' When the choice really changes, the current boxes are first saved into f and then the
        ' fields of the new code are built. Typed values for shared columns are therefore kept.
        AddHandler keuze.SelectionChanged, Sub(s, e)
                                               If gekozenCode() <> codeGeladen Then
                                                   bewaarVelden()
                                                   bouwVelden(gekozenCode())
                                               End If
                                           End Sub
        ' For every basis field with a series, the value is looked up for the offer month shifted
        ' by the field's MaandVerschuiving. A March offer with shift −1 looks up February, and
        ' January with −1 gives December of the year before. Series "LOON" is replaced by the
        ' chosen wage series.
        AddHandler indexen.Click, Async Sub(s, e)
                                      Dim datum = If(offerteMaand.SelectedDate, Date.Today)
                                      Dim loonReeks = GekozenLoonReeks(kwartaalKeuze)
                                      Dim gevonden As New List(Of String), ontbrekend As New List(Of String)
                                      For Each w In vakken.Where(Function(x) x.Item1.Soort = FormuleVeldSoort.Basis AndAlso x.Item1.Reeks <> "").ToList
                                          Dim reeks = If(w.Item1.Reeks = "LOON", loonReeks.Code, w.Item1.Reeks)
                                          Dim maand = datum.AddMonths(w.Item1.MaandVerschuiving)
                                          Dim waarde = Await _diensten.Vorderingen.ReeksWaardeAsync(reeks, maand.Year, maand.Month)
                                          ' The first word of the label identifies the field in
                                          ' the message.
                                          Dim kort = w.Item1.Label.Split(" "c)(0)
                                          If waarde.HasValue Then
                                              ' Only the box is filled, not f. The value is stored
                                              ' only when the user presses save.
                                              w.Item2.Text = waarde.Value.ToString("0.#####", Be)
                                              gevonden.Add(VtF($"{kort} van {maand:MM/yyyy}"))
                                          ElseIf w.Item1.Reeks <> "I_OUD" Then
                                              ontbrekend.Add($"{kort} ({IndexReeks.Van(reeks).Naam}, {maand:MM/yyyy})")
                                          End If
                                      Next
                                      ' Three outcomes: no looked-up fields at all, some missing
                                      ' (with any found ones added), or all found.
                                      If gevonden.Count = 0 AndAlso ontbrekend.Count = 0 Then
                                          Melding("Deze formule heeft geen basiswaarden om op te zoeken: vul ze met de hand in.")
                                      ElseIf ontbrekend.Count > 0 Then
                                          Melding(VtF($"Nog geen waarden voor {String.Join(", ", ontbrekend)}. Vul ze in bij ‘Indexen per maand’ of met de hand.") &
                                                  If(gevonden.Count > 0, VtF($" Wel genomen: {String.Join(", ", gevonden)}."), ""))
                                      Else
                                          Melding(VtF($"Basiswaarden genomen: {String.Join(", ", gevonden)}. Nog bewaren."))
                                      End If
                                  End Sub
        Dim basis = Blok("Basis %", Getal(_dossier.AftrekBasis), "Procent dat van het te vorderen bedrag afgetrokken wordt", True)
        Dim meerwerk = Blok("Meerwerk %", Getal(_dossier.AftrekMeerwerk), "", True)
        Dim extra = Blok("Extra %", Getal(_dossier.AftrekExtra), "", True)
        Dim aftrek = NaastElkaar(New List(Of Control) From {basis.Item1, meerwerk.Item1, extra.Item1})
        ' The deductions expander starts open only when at least one percentage is non-zero.
        inhoud.Children.Add(New Expander With {.Header = "Aftrek op te vorderen bedragen", .Content = aftrek,
                                               .HorizontalAlignment = HorizontalAlignment.Stretch,
                                               .IsExpanded = _dossier.AftrekBasis <> 0 OrElse _dossier.AftrekMeerwerk <> 0 OrElse _dossier.AftrekExtra <> 0})
        ' Bewaren, en het scherm met de indexen per maand.
        Dim knoppen As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        ' Without write access the save button is hidden, not just disabled.
        Dim bewaar As New Button With {.Content = "Bewaren", .IsVisible = MagWijzigen}
        bewaar.Classes.Add("Primary")
        Dim indexenBasis As New Button With {.Content = "Indexen per maand…"}
        indexenBasis.Classes.Add("Secondary")
        ToolTip.SetTip(indexenBasis, "De loonindex s en de index I-2021 per maand; ophalen bij de FOD Economie.")
        AddHandler indexenBasis.Click, Sub(a, e)
                                           ' Opens the monthly index screen with the enclosing
                                           ' ProjectFicheView passed as the place to return to.
                                           _diensten.GaMetTerug(Function() As Control
                                                                    Return New IndexenView(_diensten)
                                                                End Function,
                                                                Me.FindAncestorOfType(Of ProjectFicheView)())
                                       End Sub
        knoppen.Children.Add(bewaar)
        knoppen.Children.Add(indexenBasis)
        inhoud.Children.Add(knoppen)
        AddHandler bewaar.Click, Async Sub(s, e)
                                     ' Order matters. Boxes, code, wage series and deductions are
                                     ' written into the dossier first, and only then checked and
                                     ' stored.
                                     bewaarVelden()
                                     f.Code = gekozenCode()
                                     f.LoonReeks = GekozenLoonReeks(kwartaalKeuze).Code
                                     _dossier.AftrekBasis = LeesVak(basis.Item2)
                                     _dossier.AftrekMeerwerk = LeesVak(meerwerk.Item2)
                                     _dossier.AftrekExtra = LeesVak(extra.Item2)
                                     ' Bij formule 3 moeten a+b+c samen 1 zijn en S en I
                                     ' ingevuld; anders wordt niet bewaard.
                                     If f.Code = 3 Then
                                         ' The sum is allowed to differ from 1 by at most 0.0001.
                                         ' For example, 0.2 + 0.5 + 0.3 passes, while 0.2 + 0.5 +
                                         ' 0.35 stops with the sum shown to four decimals.
                                         If Math.Abs(f.A + f.B + f.C - 1) > 0.0001 Then Melding(VtF($"a + b + c moet 1 zijn (nu {f.A + f.B + f.C:0.####}).")) : Return
                                         If f.BasisS <= 0 OrElse f.BasisI2021 <= 0 Then Melding("Vul de basiswaarden S en I in (of neem de indexen van de maand van de offerte).") : Return
                                     End If
                                     ' The warnings are collected before saving and reloading, so
                                     ' they describe the formula as it was stored.
                                     Dim waarschuwing = String.Join(" ", f.Waarschuwingen())
                                     Try
                                         Await _diensten.Vorderingen.BewaarDossierAsync(_dossier)
                                         Await LaadAsync()
                                         ' Set after the reload so the message appears in the
                                         ' rebuilt page.
                                         Melding(Vt("Prijsherziening bewaard.") & If(waarschuwing = "", "", Vt(" Let op: ") & waarschuwing))
                                     Catch ex As Exception
                                         Melding(Vt("Bewaren lukte niet: ") & ex.Message)
                                     End Try
                                 End Sub
        Return KaartRand("2. Prijsherziening", inhoud)
    End Function

    ''' <summary>De loonreeks die in de keuzelijst staat, anders S_BOUW.</summary>
    Private Shared Function GekozenLoonReeks(c As ComboBox) As IndexReeks
        ' Matches on the displayed name. When nothing is selected or no series has that name,
        ' S_BOUW is returned.
        Dim naam = TryCast(c.SelectedItem, String)
        Return If(IndexReeks.Alle.FirstOrDefault(Function(r) r.Naam = naam), IndexReeks.Van("S_BOUW"))
    End Function

    ''' <summary>De vorderingen: een knop voor een nieuwe, de lijst met het
    ''' totaal; enkel de laatste kan verwijderd worden.</summary>
    Private Function VorderingenKaart() As Control
        Dim dossier = _dossier
        Dim inhoud As New StackPanel With {.Spacing = 10}
        Dim knoppen As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        ' A new claim needs write access and at least one offer whose posts are in the claims.
        Dim nieuw As New Button With {.Content = If(dossier.Vorderingen.Count = 0, "+  Eerste vordering maken", "+  Nieuwe vordering"),
                                      .IsEnabled = MagWijzigen AndAlso dossier.Offertes.Any(Function(o) o.InVordering)}
        nieuw.Classes.Add("Primary")
        ' The new-claim button opens the claim screen with number 0.
        AddHandler nieuw.Click, Sub(s, e) Open(0)
        knoppen.Children.Add(nieuw)
        ' The delete button is offered for the last element of the list, and only to users with
        ' write access. It is disabled once that claim is invoiced.
        If dossier.Vorderingen.Count > 0 AndAlso MagWijzigen Then
            Dim laatste = dossier.Vorderingen.Last
            Dim weg As New Button With {.Content = VtF($"Vordering {laatste.Nr} verwijderen"),
                                        .IsEnabled = Not laatste.Gefactureerd}
            weg.Classes.Add("Secondary")
            ToolTip.SetTip(weg, "Enkel de laatste kan weg; de vorige gaat dan weer open.")
            AddHandler weg.Click, Async Sub(s, e)
                                      If Not Await Dialoog.VraagAsync(Me, VtF($"Vordering {laatste.Nr} verwijderen?"),
                                                                      "De vordering en haar hoeveelheden gaan weg; de vorige vordering kan je daarna weer aanpassen.",
                                                                      "Annuleren", "Verwijderen") = 1 Then Return
                                      ' Only the project is passed; the service removes its last
                                      ' claim. An empty returned text means success.
                                      Dim fout = Await _diensten.Vorderingen.VerwijderLaatsteAsync(_projectId)
                                      Await LaadAsync()
                                      Melding(If(fout = "", VtF($"Vordering {laatste.Nr} is verwijderd."), Vt(fout)))
                                  End Sub
            knoppen.Children.Add(weg)
        End If
        If dossier.Vorderingen.Count = 0 Then
            Dim niets = Kaart.CreateTextBlock(If(dossier.Offertes.Any(Function(o) o.InVordering),
                                                 "Nog geen vorderingen. Maak de eerste: per post vul je in hoeveel er deze periode uitgevoerd werd.",
                                                 "Koppel eerst een offerte; daarna kan je vorderen."),
                                              "Muted")
            niets.TextWrapping = TextWrapping.Wrap
            inhoud.Children.Add(niets)
        Else
            ' Newest claim first. The grid is read-only with single selection, and its height is
            ' capped at 420 so the page scroll handles the rest.
            Dim dataGrid As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True,
                                               .SelectionMode = DataGridSelectionMode.Single,
                                               .ItemsSource = dossier.Vorderingen.OrderByDescending(Function(v) v.Nr).ToList,
                                               .MaxHeight = 420}
            dataGrid.Columns.Add(Kolom.Tekst("Nr", "Nr", 60, 0, Nothing))
            dataGrid.Columns.Add(Kolom.Tekst("Van", "Van", 105, 0, "{0:dd/MM/yyyy}"))
            dataGrid.Columns.Add(Kolom.Tekst("Tot", "Tot", 105, 0, "{0:dd/MM/yyyy}"))
            dataGrid.Columns.Add(Kolom.Tekst("Datum", "Datum", 105, 0, "{0:dd/MM/yyyy}"))
            ' Negatieve bedragen tonen met een min-teken.
            dataGrid.Columns.Add(Kolom.Rechts("Te vorderen excl.", "Totaal", "{0:€ #,##0.00;−€ #,##0.00;€ 0}", 150, False))
            dataGrid.Columns.Add(Kolom.Badge(Of VorderingKort)("Toestand", Function(v) v.Toestand, 130))
            dataGrid.Columns.Add(Kolom.Tekst("Herzien", "HerzienTekst", 80, 0, Nothing))
            dataGrid.Columns.Add(Kolom.Lang("Opmerking", "Opmerking", 120, Nothing, 1, True))
            EnterOpent.Aan(dataGrid)
            ' A double tap opens the selected claim; without a selection nothing happens.
            AddHandler dataGrid.DoubleTapped, Sub(s, e)
                                                  Dim rij = TryCast(dataGrid.SelectedItem, VorderingKort)
                                                  If rij IsNot Nothing Then Open(rij.Nr)
                                              End Sub
            inhoud.Children.Add(dataGrid)
            ' The footer counts the claims and sums their Totaal values, excluding VAT.
            inhoud.Children.Add(Kaart.CreateTextBlock(VtF($"{dossier.Vorderingen.Count} vorderingen  ·  samen {Fmt.Prijs(dossier.Vorderingen.Sum(Function(v) v.Totaal))} excl. btw  ·  dubbelklik opent een vordering"),
                                                      "Muted"))
        End If
        Return KaartRand("3. Vorderingen", inhoud, knoppen)
    End Function

    Private Sub Open(nr As Integer)
        ' The enclosing project sheet is the place to return to. When there is none, this panel
        ' itself is used.
        Dim terugNaar = Me.FindAncestorOfType(Of ProjectFicheView)()
        _diensten.GaMetTerug(Function() As Control
                                 Return New VorderingView(_diensten, _projectId, nr)
                             End Function, If(terugNaar, CType(Me, Control)))
    End Sub

    ''' <summary>De offertes van het project per soort (basis, meerwerk, extra)
    ''' met hun totaal, en een knop om een offerte te koppelen.</summary>
    Private Function OffertesKaart() As Control
        Dim inhoud As New StackPanel With {.Spacing = 6}
        ' With no offers, an explanation is shown; the link button is still added below.
        If _dossier.Offertes.Count = 0 Then
            Dim niets = Kaart.CreateTextBlock(Vt("Nog geen offertes aan dit project. Koppel de offerte van de aanneming " &
                                                 "als basis; latere offertes als meerwerk (herzienbaar) of extra werk (niet herzienbaar)."), "Muted")
            niets.TextWrapping = TextWrapping.Wrap
            inhoud.Children.Add(niets)
        End If
        ' Offers are grouped by kind, with a missing kind treated as Basis, and the groups are
        ' ordered by kind value. Each group header shows the kind in capitals and the sum of its
        ' offer amounts.
        For Each groep In _dossier.Offertes.GroupBy(Function(o) o.Soort.GetValueOrDefault(WerkSoort.Basis)).OrderBy(Function(g) g.Key)
            inhoud.Children.Add(New TextBlock With {
                .Text = $"{Vt(SoortNaam(groep.Key)).ToUpperInvariant}  ·  {Fmt.Prijs(groep.Sum(Function(o) o.Bedrag))}",
                .FontSize = 12, .FontWeight = FontWeight.SemiBold,
                .Foreground = Thema.Borstel("#5F6773"), .Margin = New Thickness(0, 6, 0, 0)})
            For Each o In groep
                inhoud.Children.Add(OfferteRegel(o))
            Next
        Next
        Dim koppel As New Button With {.Content = "+  Offerte koppelen…", .IsEnabled = MagWijzigen}
        ' The link button is styled as the primary action while the project has no offers yet.
        koppel.Classes.Add(If(_dossier.Offertes.Count = 0, "Primary", "Secondary"))
        AddHandler koppel.Click, Async Sub(s, e) Await KoppelAsync()
        Return KaartRand("1. Offertes van het project", inhoud, koppel)
    End Function

    ''' <summary>Een offerte aan het project koppelen: zoeken, kiezen en zeggen
    ''' als welke soort.</summary>
    Private Async Function KoppelAsync() As Task
        Dim kandidaten As List(Of ProjectOfferte)
        Try
            ' Only offers that are not yet in the claims are offered. A load error ends the method
            ' with a message.
            kandidaten = (Await _diensten.Vorderingen.BeschikbareOffertesAsync(_projectId)).Where(Function(o) Not o.InVordering).ToList
        Catch ex As Exception
            Melding(Vt("Offertes laden lukte niet: ") & ex.Message)
            Return
        End Try
        ' Without candidates only an informational dialog with one button is shown.
        If kandidaten.Count = 0 Then
            Await Dialoog.VraagAsync(Me, "Geen offertes om te koppelen",
                                     "Er zijn geen andere offertes van deze klant of van dit project.", "OK")
            Return
        End If
        Dim zoek As New TextBox With {.Watermark = "Zoek op nummer of omschrijving…"}
        Dim lijst As New ListBox With {.Height = 300, .SelectionMode = SelectionMode.Single}
        ' Filters on number plus description, case-insensitive. An empty search shows all
        ' candidates, and each item carries its offer in Tag.
        Dim vul = Sub()
                      Dim zoekstuk = (If(zoek.Text, "")).Trim.ToLowerInvariant
                      lijst.ItemsSource = kandidaten.Where(Function(o) zoekstuk = "" OrElse
                                                                       (o.Id & " " & o.Omschrijving).ToLowerInvariant.Contains(zoekstuk)).
                                                     Select(Function(o) New ListBoxItem With {.Tag = o, .Content = OfferteKeuze(o)}).ToList
                  End Sub
        vul()
        AddHandler zoek.TextChanged, Sub(s, e) vul()
        ' De soort bepaalt of de offerte herzien wordt: basis en meerwerk wel,
        ' extra werk niet.
        Dim samen As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 16}
        ' A fresh GUID name keeps these three radio buttons in a group of their own.
        Dim soortGroep = "soort" & Guid.NewGuid.ToString("N")
        Dim gewoon As New RadioButton With {.Content = "Basis (herzienbaar)", .GroupName = soortGroep,
                                            .IsChecked = Not _dossier.Offertes.Any(Function(o) o.Soort.GetValueOrDefault = WerkSoort.Basis)}
        Dim meerwerk As New RadioButton With {.Content = "Meerwerk (herzienbaar)", .GroupName = soortGroep,
                                              .IsChecked = Not gewoon.IsChecked.GetValueOrDefault}
        Dim extra As New RadioButton With {.Content = "Extra werk (niet herzienbaar)", .GroupName = soortGroep}
        samen.Children.Add(gewoon)
        samen.Children.Add(meerwerk)
        samen.Children.Add(extra)
        Dim inhoud As New StackPanel With {.Spacing = 10}
        inhoud.Children.Add(zoek)
        inhoud.Children.Add(lijst)
        inhoud.Children.Add(Kaart.CreateTextBlock("Toevoegen als", "FieldLabel"))
        inhoud.Children.Add(samen)
        Dim uitleg = Kaart.CreateTextBlock("De goedgekeurde posten van de offerte (zonder varianten) komen in de vorderingen; titels en teksten gaan mee.", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        inhoud.Children.Add(uitleg)
        Dim gekozen As ProjectOfferte = Nothing
        Dim soort As WerkSoort
        ' Dialog 720 wide. Any result other than 1 cancels without a message.
        If Await Dialoog.ToonAsync(Me, VtF($"Offerte koppelen aan project {_projectId}"),
                                   inhoud, 720, "Annuleren", "Koppelen") <> 1 Then Return
        ' The chosen offer is read back from the Tag of the selected list item.
        gekozen = TryCast(TryCast(lijst.SelectedItem, ListBoxItem)?.Tag, ProjectOfferte)
        If gekozen Is Nothing Then Melding("Er werd geen offerte gekozen.") : Return
        ' The kind follows the checked radio button, with Extra when neither of the other two is
        ' checked.
        soort = If(gewoon.IsChecked.GetValueOrDefault, WerkSoort.Basis, If(meerwerk.IsChecked.GetValueOrDefault, WerkSoort.Meerwerk, WerkSoort.Extra))
        Try
            Await _diensten.Vorderingen.KoppelAsync(_projectId, gekozen.Id, soort)
            Await LaadAsync()
            Melding(VtF($"Offerte {gekozen.Id} hangt nu als {Vt(SoortNaam(soort)).ToLowerInvariant} aan het project; haar posten staan klaar om te vorderen."))
        Catch ex As Exception
            Melding(Vt("Koppelen lukte niet: ") & ex.Message)
        End Try
    End Function

    ''' <summary>Het dossier (opnieuw) laden en het scherm opbouwen; wie vraagt
    ''' tijdens het laden, laat daarna nog eens laden.</summary>
    Private Async Function LaadAsync() As Task
        ' A call during a running load only asks for one more pass and returns at once. Several
        ' such calls still cause just one extra pass.
        If _laden Then
            _opnieuw = True
            Return
        End If
        _laden = True
        Try
            ' Loops as long as a new request arrived during the previous pass, so the last
            ' requested state is always loaded.
            Do
                _opnieuw = False
                Try
                    _dossier = Await _diensten.Vorderingen.DossierAsync(_projectId)
                    ' The dossier is assigned before Bouw, which reads it everywhere.
                    Bouw()
                Catch ex As Exception
                    ' On failure the whole page is replaced by the error text, without the message
                    ' block.
                    Content = Kaart.CreateTextBlock(Vt("Laden mislukt: ") & ex.Message, "Muted")
                End Try
            Loop While _opnieuw
        Finally
            ' Reset in Finally so that a failed pass never blocks future loads.
            _laden = False
        End Try
    End Function

End Class
