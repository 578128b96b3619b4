' Lists, creates, edits and deletes the buttons of one custom table, and shows their log. The
' constructor builds the frame and posts LaadAsync, which fills _tabellen and turns each button
' into a card through Knopkaart. Both the new-button action and each card's Bewerken lead to
' BewerkAsync. BewerkAsync edits a copy in a dialog, with VulStappen and VulStap building one
' editor per step. It then saves or deletes through the services and reloads the list with
' LaadAsync. Several methods share _tabellen, _gebruikers and the status line _melding. Because
' _tabellen is filled only by LaadAsync, a "rij" step edited before the first load has no other
' tables to offer.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Platform.Storage
Imports Avalonia.Threading

''' <summary>De knoppen en acties van een eigen tabel: de lijst, het bewerken en het logboek.</summary>
Public Class EigenKnoppenPaneel
    Inherits UserControl

    Private ReadOnly _d As Diensten
    ''' <summary>
    ''' The table this panel serves: its Id selects the buttons and log lines, and its Velden supply
    ''' every field choice in the form.
    ''' </summary>
    Private ReadOnly _tabel As Eigen.EigenTabel
    Private ReadOnly _lijst As New StackPanel With {.Spacing = 8}
    ''' <summary>
    ''' One status line shared by log-load errors, delete errors and the automation warning.
    ''' LaadAsync clears it only when it holds exactly that warning, so other messages stay visible.
    ''' </summary>
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>
    ''' All custom tables, replaced on every successful LaadAsync. NieuweStap and the "rij" step
    ''' editor use it to offer a table other than _tabel.
    ''' </summary>
    Private _tabellen As New List(Of Eigen.EigenTabel)
    ''' <summary>
    ''' User names for the "Voor" choice of a task step. They are fetched lazily in BewerkAsync, and
    ''' an empty list means the fetch has to be tried again on the next edit.
    ''' </summary>
    Private _gebruikers As New List(Of String)
    ''' <summary>
    ''' Used only to lowercase the field-type label shown in the "rij" step editor.
    ''' </summary>
    Private Shared ReadOnly Nl As Globalization.CultureInfo = Globalization.CultureInfo.GetCultureInfo("nl-BE")

    ''' <summary>
    ''' Builds the fixed frame. The button list starts empty and is filled by the posted LaadAsync.
    ''' </summary>
    Public Sub New(d As Diensten, tabel As Eigen.EigenTabel)
        _d = d
        _tabel = tabel
        _melding.TextWrapping = TextWrapping.Wrap

        Dim paneel As New StackPanel With {.Spacing = 8}
        paneel.Children.Add(Kaart.CreateTextBlock("Knoppen en acties", "SectionTitle"))
        Dim uitleg = Kaart.CreateTextBlock("Een knop doet iets met een rij: een veld zetten, een taak, werkbon of offerte maken, mailen, een PDF, een webhook, … Met een klik (op de fiche, of in de lijst voor de gekozen rijen), bij het bewaren, elke dag, of als een datum nadert. Elke keer komt er een regel in het logboek.", "Muted")
        uitleg.TextWrapping = TextWrapping.Wrap
        paneel.Children.Add(uitleg)
        paneel.Children.Add(_lijst)

        Dim nieuw As New Button With {.Content = "+  Nieuwe knop"}
        nieuw.Classes.Add("Secondary")
        AddHandler nieuw.Click, Async Sub()
                                    ' A new button starts clickable and in trial mode for its own
                                    ' table. Id is not set here; BewerkAsync treats Id = 0 as new,
                                    ' which titles the dialog "Nieuwe knop" and leaves out
                                    ' Verwijderen.
                                    Await BewerkAsync(New Eigen.EigenKnop With {.TabelId = _tabel.Id, .Klik = True, .Proef = True})
                                End Sub

        Dim logboek As New Button With {.Content = "Logboek…"}
        logboek.Classes.Add("Secondary")
        ToolTip.SetTip(logboek, "Wat de knoppen van deze tabel deden (de laatste 500 regels).")
        AddHandler logboek.Click, Async Sub() Await LogboekAsync()

        Dim rij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        rij.Children.Add(nieuw)
        rij.Children.Add(logboek)
        paneel.Children.Add(rij)
        paneel.Children.Add(_melding)

        Dim kader As New Border With {.Child = paneel}
        kader.Classes.Add("Card")
        Me.Content = kader

        ' A constructor cannot await, so loading is queued on the UI thread and runs after
        ' construction returns.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    ''' <summary>
    ''' Builds one card: name, status badge, readable summary, change info and an edit action.
    ''' </summary>
    Private Function Knopkaart(kn As Eigen.EigenKnop) As Control
        Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        Dim midden As New StackPanel With {.Spacing = 3}
        Dim hoofd As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        hoofd.Children.Add(New TextBlock With {.Text = kn.Naam, .FontWeight = FontWeight.SemiBold, .FontSize = 14})
        ' Badge rule: inactive gives "Uit". Trial mode shows "Proefmodus" only when Wanneer is
        ' non-empty, because trial mode affects only automatic runs. For example, Proef = True
        ' with Wanneer = "" shows "Actief".
        hoofd.Children.Add(Kaart.Badge(If(Not kn.Actief, "Uit", If(kn.Proef AndAlso kn.Wanneer <> "", "Proefmodus", "Actief"))))
        midden.Children.Add(hoofd)
        midden.Children.Add(New TextBlock With {.Text = Eigen.KnopRegels.Zin(kn, _tabel), .TextWrapping = TextWrapping.Wrap})
        If kn.GewijzigdOp.HasValue Then
            ' The "last ran automatically" part is appended only when LaatsteDag has a value. Both
            ' parts go through VtF.
            midden.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.VtF($"Gewijzigd {kn.GewijzigdOp.Value:dd/MM/yyyy HH:mm} door {kn.GewijzigdDoor}") _
                                      & If(kn.LaatsteDag.HasValue, VertaalFuncties.VtF($" · laatst vanzelf gelopen op {kn.LaatsteDag.Value:dd/MM/yyyy}"), ""), "Muted"))
        End If
        rij.Children.Add(midden)
        Dim bew As New Button With {.Content = "Bewerken", .VerticalAlignment = VerticalAlignment.Top}
        bew.Classes.Add("Secondary")
        ' Passes the loaded instance; BewerkAsync works on a copy of it, so cancelling the dialog
        ' leaves this card's data untouched.
        AddHandler bew.Click, Async Sub()
                                  Await BewerkAsync(kn)
                              End Sub
        Grid.SetColumn(bew, 1)
        rij.Children.Add(bew)

        Dim kader As New Border With {.Child = rij, .Padding = New Thickness(12, 8), .CornerRadius = New CornerRadius(6), .BorderThickness = New Thickness(1)}
        kader.BorderBrush = Thema.Borstel("#D5DBE1")
        Return kader
    End Function

    ' ── Hulp voor de formuliervelden ──

    Private Class Optie
        ''' <summary>
        ''' An item for a ComboBox: Waarde is what gets stored, and Tekst is what the list shows
        ''' through ToString.
        ''' </summary>
        Public Property Waarde As String = ""
        Public Property Tekst As String = ""
        Public Overrides Function ToString() As String
            Return Tekst
        End Function
    End Class

    ''' <summary>
    ''' Selects the option whose Waarde matches, ignoring case. A missing value makes FindIndex
    ''' return -1, which Math.Max turns into 0, so the first option is selected. A ComboBox not
    ''' filled with List(Of Optie) gets no selection (-1).
    ''' </summary>
    Private Shared Sub Kies(c As ComboBox, waarde As String)
        Dim lijst = TryCast(c.ItemsSource, List(Of Optie))
        c.SelectedIndex = If(lijst Is Nothing, -1, Math.Max(0, lijst.FindIndex(Function(o) String.Equals(o.Waarde, waarde, StringComparison.OrdinalIgnoreCase))))
    End Sub

    ''' <summary>
    ''' Returns "" when nothing is selected, so callers can compare with "" instead of checking for
    ''' Nothing.
    ''' </summary>
    Private Shared Function Gekozen(c As ComboBox) As String
        Return If(TryCast(c.SelectedItem, Optie)?.Waarde, "")
    End Function

    ''' <summary>
    ''' Arguments alternate stored value and shown text. For example, Lijst("is", "is", "niet", "is
    ''' niet") gives two options with the values "is" and "niet".
    ''' </summary>
    Private Shared Function Lijst(ParamArray paren As String()) As List(Of Optie)
        Dim o As New List(Of Optie)
        For i = 0 To paren.Length - 1 Step 2
            o.Add(New Optie With {.Waarde = paren(i), .Tekst = paren(i + 1)})
        Next
        Return o
    End Function

    ''' <summary>
    ''' Lists the table's fields as options, limited to one Soort when one is given. With leeg, a
    ''' placeholder with Waarde "" goes first, so Kies("") selects it and Gekozen returns "".
    ''' </summary>
    Private Function VeldOpties(Optional soort As String = Nothing, Optional leeg As String = Nothing) As List(Of Optie)
        Dim o = _tabel.Velden.Where(Function(v) soort Is Nothing OrElse v.Soort = soort).Select(Function(v) New Optie With {.Waarde = v.Sleutel, .Tekst = v.Label}).ToList()
        If leeg IsNot Nothing Then o.Insert(0, New Optie With {.Waarde = "", .Tekst = leeg})
        Return o
    End Function

    ' Kopie via JSON, zodat nieuwe velden niet verloren gaan.
    Private Shared Function Kopie(k As Eigen.EigenKnop) As Eigen.EigenKnop
        ' Identity and ownership fields are copied directly and the rest comes from a JSON round
        ' trip into r. Because r is a new object, the form never writes to the caller's instance.
        Dim r = New Eigen.EigenKnop With {.Id = k.Id, .TabelId = k.TabelId, .Naam = k.Naam, .Actief = k.Actief, .Volgorde = k.Volgorde, .DoorId = k.DoorId, .DoorNaam = k.DoorNaam}
        PrivoNix.Data.Eigen.SqlEigenKnoppen.UitJson(PrivoNix.Data.Eigen.SqlEigenKnoppen.NaarJson(k), r)
        Return r
    End Function

    ''' <summary>Een lege stap van een soort, met een nuttige grondtekst.</summary>
    Private Function NieuweStap(soort As String) As Eigen.KnopStap
        ' Only the default fields of a step change per kind. "veld" takes the first field key, or
        ' "" for a table without fields. "rij" takes the first other table, or "" when _tabellen
        ' has none. Kinds without a case, such as "webhook", get only their Soort.
        Dim s As New Eigen.KnopStap With {.Soort = soort}
        Select Case soort
            Case "veld" : s.Veld = If(_tabel.Velden.FirstOrDefault()?.Sleutel, "")
            Case "taak" : s.Tekst = "@enkelvoud @id (@klant): …"
            Case "werkbon" : s.Tekst = "@enkelvoud @id"
            Case "offerte" : s.Tekst = "@enkelvoud @id"
            Case "mail" : s.Onderwerp = "@enkelvoud @id" : s.Tekst = "Beste," & vbLf & vbLf & "…" & vbLf & vbLf & "Met vriendelijke groeten"
            Case "chat" : s.Tekst = "@enkelvoud @id (@klant): …"
            Case "pdf" : s.Tekst = "@enkelvoud @id"
            Case "rij" : s.Tabel = If(_tabellen.FirstOrDefault(Function(x) x.Id <> _tabel.Id)?.Sleutel, "")
            Case "excel" : s.Bestand = "@tabel @datum"
        End Select
        Return s
    End Function

    ''' <summary>Een label boven een tekstvak; met ‘velden’ ook de “@ Veld”-keuze.</summary>
    Private Function Vak(label As String, waarde As String, zetWaarde As Action(Of String), Optional meerdere As Boolean = False,
                         Optional velden As Boolean = False, Optional watermerk As String = "") As Control
        ' Builds a label over a text box whose every edit is pushed into the model through
        ' zetWaarde. There is no separate save step for step fields.
        Dim kolom As New StackPanel With {.Spacing = 2}
        kolom.Children.Add(Kaart.CreateTextBlock(label, "Muted"))
        Dim box As New TextBox With {.Text = waarde, .AcceptsReturn = meerdere, .TextWrapping = If(meerdere, TextWrapping.Wrap, TextWrapping.NoWrap),
                                     .MinHeight = If(meerdere, 70, 36), .Watermark = watermerk}
        ' A Nothing text is stored as "", so the model never receives Nothing from this box.
        AddHandler box.TextChanged, Sub() zetWaarde(If(box.Text, ""))
        ' With velden, the box is wrapped by Veldkeuze.Met, which is given a function for the
        ' table's fields instead of a fixed list.
        kolom.Children.Add(If(velden, Veldkeuze.Met(box, Function() Eigen.KnopRegels.Velden(_tabel)), CType(box, Control)))
        Return kolom
    End Function

    Private Shared Function Uitleg(tekst As String) As TextBlock
        Dim t = Kaart.CreateTextBlock(tekst, "Muted")
        t.TextWrapping = TextWrapping.Wrap
        Return t
    End Function

    ' ── De stappen van een knop ──

    Private Sub VulStappen(paneel As StackPanel, k As Eigen.EigenKnop)
        ' Rebuilds the whole step list from k.Stappen. The move, delete and add handlers all end
        ' by calling this, so numbering and arrow states follow the current order.
        paneel.Children.Clear()
        For i = 0 To k.Stappen.Count - 1
            Dim nu = k.Stappen(i)

            Dim kolom As New StackPanel With {.Spacing = 6}
            Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
            ' Steps are shown numbered from 1, while plaats below keeps the 0-based index.
            rij.Children.Add(Kaart.CreateTextBlock($"{i + 1}. {Eigen.StapSoort.Label(nu.Soort)}", "FieldLabel"))
            Dim pijlen As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 4}
            ' The first step cannot move up and the last cannot move down. This keeps plaats - 1
            ' and plaats + 1 inside the list bounds.
            Dim omhoog As New Button With {.Content = "↑", .Padding = New Thickness(8, 2), .IsEnabled = i > 0}
            Dim omlaag As New Button With {.Content = "↓", .Padding = New Thickness(8, 2), .IsEnabled = i < k.Stappen.Count - 1}
            Dim weg As New Button With {.Content = "✕", .Padding = New Thickness(8, 2)}
            For Each knop In {omhoog, omlaag, weg}
                knop.Classes.Add("Ghost")
                pijlen.Children.Add(knop)
            Next
            ' The handlers capture plaats (a copy of i: the loop variable itself is shared by
            ' all iterations) and nu from this build. That holds only because every
            ' change rebuilds the whole panel. For example, moving the third step up removes
            ' index 2, inserts it at index 1, and then everything is renumbered.
            Dim plaats = i
            AddHandler omhoog.Click, Sub()
                                         k.Stappen.RemoveAt(plaats)
                                         k.Stappen.Insert(plaats - 1, nu)
                                         VulStappen(paneel, k)
                                     End Sub
            AddHandler omlaag.Click, Sub()
                                         k.Stappen.RemoveAt(plaats)
                                         k.Stappen.Insert(plaats + 1, nu)
                                         VulStappen(paneel, k)
                                     End Sub
            AddHandler weg.Click, Sub()
                                      ' Removes by reference, not by index, so it removes exactly
                                      ' the step this editor was built for.
                                      k.Stappen.Remove(nu)
                                      VulStappen(paneel, k)
                                  End Sub
            Grid.SetColumn(pijlen, 1)
            rij.Children.Add(pijlen)
            kolom.Children.Add(rij)

            ' Adds the kind-specific fields beneath the header row.
            VulStap(kolom, nu)

            Dim kader As New Border With {.Child = kolom, .Padding = New Thickness(12, 8), .CornerRadius = New CornerRadius(6), .BorderThickness = New Thickness(1), .BorderBrush = Thema.Borstel("#D5DBE1")}
            paneel.Children.Add(kader)
        Next
        ' Shown only for an empty list, in place of any step editor.
        If k.Stappen.Count = 0 Then paneel.Children.Add(Kaart.CreateTextBlock("Nog geen stappen: voeg er hieronder een toe.", "Muted"))
    End Sub

    ''' <summary>
    ''' Adds the editors for one step according to its Soort, writing each change straight back into
    ''' stap. A kind without a case gets only the header row added by VulStappen.
    ''' </summary>
    Private Sub VulStap(rij As StackPanel, stap As Eigen.KnopStap)
        Select Case stap.Soort
            Case "veld"
                Dim o = VeldOpties(Nothing)
                Dim veld As New ComboBox With {.ItemsSource = o, .MinWidth = 220}
                ' If the saved field no longer exists, Kies falls back to the first field, and the
                ' next line stores that choice. This keeps stap.Veld equal to what is shown.
                Kies(veld, stap.Veld)
                stap.Veld = Gekozen(veld)
                AddHandler veld.SelectionChanged, Sub() stap.Veld = Gekozen(veld)
                rij.Children.Add(veld)
                rij.Children.Add(Vak("Nieuwe waarde (leeg = leegmaken)", stap.Waarde, Sub(w) stap.Waarde = w, False, True, "bv. Afgehandeld, vandaag, vandaag+30, ja, of tekst met @velden"))
            Case "taak"
                Dim aan As New ComboBox With {.MinWidth = 260}
                ' The first option has Waarde "", which the hint text describes as the person who
                ' clicks or, when run automatically, the button's creator.
                Dim gebruikers As New List(Of Optie) From {New Optie With {.Waarde = "", .Tekst = "(wie op de knop klikt; vanzelf: wie de knop maakte)"}}
                gebruikers.AddRange(_gebruikers.Select(Function(x) New Optie With {.Waarde = x, .Tekst = x}))
                ' A saved name missing from the fetched users is added as an option. Otherwise
                ' Kies would fall back to index 0 and show the clicker option. Unlike the "veld"
                ' case, no value is written back here until the selection changes.
                If stap.Aan <> "" AndAlso Not gebruikers.Any(Function(o) o.Waarde = stap.Aan) Then
                    gebruikers.Add(New Optie With {.Waarde = stap.Aan, .Tekst = stap.Aan})
                End If
                aan.ItemsSource = gebruikers
                Kies(aan, stap.Aan)
                AddHandler aan.SelectionChanged, Sub() stap.Aan = Gekozen(aan)
                rij.Children.Add(Kaart.CreateTextBlock("Voor", "Muted"))
                rij.Children.Add(aan)
                rij.Children.Add(Vak("Wat er moet gebeuren", stap.Tekst, Sub(w) stap.Tekst = w, True, True))
                rij.Children.Add(Vak("Klaar tegen: vandaag + zoveel dagen (0 = geen einddatum)", stap.Dagen.ToString(Globalization.CultureInfo.InvariantCulture),
                                     Sub(w)
                                         Dim getal As Integer
                                         ' Input that is not an integer becomes 0, which the label
                                         ' describes as no due date. For example, " 30 " is
                                         ' trimmed to 30, and "abc" gives 0.
                                         stap.Dagen = If(Integer.TryParse(w.Trim(), getal), getal, 0)
                                     End Sub))
                rij.Children.Add(Uitleg("Een ticket van TALTENIX: het staat bij Taken (en in TALTENIX bij Ticketten), met de klant en het project van de rij."))
            Case "werkbon"
                rij.Children.Add(Vak("Omschrijving van het werk", stap.Tekst, Sub(w) stap.Tekst = w, True, True))
                rij.Children.Add(Uitleg("Voor de klant van de rij (of van het project), met de opties van een nieuwe werkbon. Heeft de rij een project, dan wordt het gekoppeld."))
            Case "offerte"
                rij.Children.Add(Vak("Opmerking op de offerte (hooguit 100 tekens)", stap.Tekst, Sub(w) stap.Tekst = w, False, True))
                rij.Children.Add(Uitleg("Een lege verkoopofferte voor de klant van de rij; de lijnen vul je zelf aan. Heeft de rij een project, dan wordt het gekoppeld."))
            Case "mail"
                rij.Children.Add(Vak("Aan (leeg = het e-mailadres van de klant)", stap.Aan, Sub(w) stap.Aan = w, False, True, "e-mailadressen, gescheiden door ;"))
                rij.Children.Add(Vak("Onderwerp", stap.Onderwerp, Sub(w) stap.Onderwerp = w, False, True))
                rij.Children.Add(Vak("Tekst", stap.Tekst, Sub(w) stap.Tekst = w, True, True))
                rij.Children.Add(Uitleg("Met een klik of bij het bewaren opent de mail als concept in je mailprogramma: nakijken en zelf versturen. Elke dag of datum: de mail vertrekt meteen via Outlook van de pc die de automatisaties uitvoert. Een PDF van een stap hiervoor gaat mee als bijlage."))
            Case "chat"
                rij.Children.Add(Vak("Aan", stap.Aan, Sub(w) stap.Aan = w, False, False, "login of naam van een collega, naam van een groepsgesprek, of iedereen; meerdere met ;"))
                rij.Children.Add(Vak("Bericht", stap.Tekst, Sub(w) stap.Tekst = w, True, True))
                rij.Children.Add(Uitleg("Van wie op de knop klikt; vanzelf: van wie de knop laatst bewaarde. Een groepsgesprek moet bestaan, met de afzender erin."))
            Case "pdf"
                rij.Children.Add(Vak("Titel", stap.Tekst, Sub(w) stap.Tekst = w, False, True))
                rij.Children.Add(MapVak("Map (leeg = een tijdelijke map)", stap.Map, Sub(w) stap.Map = w))
                rij.Children.Add(Vak("Bestandsnaam (zonder .pdf; leeg = enkelvoud en nummer)", stap.Bestand, Sub(w) stap.Bestand = w, False, True))
                ' Starts checked only when a template with non-blank text is already stored.
                Dim eigenSjabloon As New CheckBox With {.Content = "Eigen sjabloon (HTML met Scriban, voor wie dat kent)", .IsChecked = stap.Sjabloon.Trim() <> ""}
                Dim sjabloon As New TextBox With {.Text = stap.Sjabloon, .AcceptsReturn = True, .TextWrapping = TextWrapping.NoWrap, .Height = 200,
                                                  .FontFamily = New FontFamily("Consolas"), .FontSize = 12, .IsVisible = eigenSjabloon.IsChecked.GetValueOrDefault()}
                AddHandler sjabloon.TextChanged, Sub() stap.Sjabloon = If(sjabloon.Text, "")
                ' Ticking the box shows the editor and fills the built-in HTML template only if
                ' the editor is blank, so an existing template is never overwritten. Unticking
                ' clears the text, which through TextChanged also clears stap.Sjabloon, so an own
                ' template is discarded.
                AddHandler eigenSjabloon.IsCheckedChanged, Sub()
                                                               Dim aan = eigenSjabloon.IsChecked.GetValueOrDefault()
                                                               sjabloon.IsVisible = aan
                                                               If aan AndAlso String.IsNullOrWhiteSpace(sjabloon.Text) Then
                                                                   sjabloon.Text = "<!DOCTYPE html>" & vbLf & "<html lang=""nl""><head><meta charset=""utf-8"">" & vbLf & "<style>" & vbLf & "@page { size: A4; margin: 16mm 16mm 18mm 16mm; }" & vbLf & "body { font-family: '{{ stijl.lettertype }}', 'Segoe UI', Arial, sans-serif; font-size: {{ stijl.lettergrootte }}pt; color: #1b1f24; margin: 0; }" & vbLf & ".kop { display: flex; justify-content: space-between; align-items: flex-start; margin-bottom: 12mm; }" & vbLf & ".kop.rechts { flex-direction: row-reverse; }" & vbLf & ".logo img { height: {{ stijl.logo_hoogte }}mm; }" & vbLf & ".logo .naam { font-size: 20pt; font-weight: 700; color: {{ stijl.kleur }}; }" & vbLf & ".bedrijf { font-size: 8.5pt; color: #555; line-height: 1.45; text-align: right; }" & vbLf & ".kop.rechts .bedrijf { text-align: left; }" & vbLf & ".klant { margin: 0 0 9mm 0; line-height: 1.45; }" & vbLf & "h1 { color: {{ stijl.kleur }}; font-size: 17pt; margin: 0 0 1.5mm 0; }" & vbLf & ".sub { color: #666; margin-bottom: 7mm; }" & vbLf & "table { width: 100%; border-collapse: collapse; }" & vbLf & "td { padding: 2mm 3mm; border-bottom: 0.3mm solid #e3e6ea; vertical-align: top; }" & vbLf & "tr:first-child td { border-top: 0.6mm solid {{ stijl.kleur }}; }" & vbLf & "td.label { width: 36%; color: #555; font-weight: 600; }" & vbLf & ".voet { position: fixed; bottom: 0; left: 0; right: 0; font-size: 7.5pt; color: #777; text-align: center; }" & vbLf & "</style></head><body>" & vbLf & "<div class=""kop{{ if stijl.logo_rechts }} rechts{{ end }}"">" & vbLf & "  <div class=""logo"">{{ if stijl.logo != """" }}<img src=""{{ stijl.logo }}"">{{ else }}<div class=""naam"">{{ bedrijf.naam }}</div>{{ end }}</div>" & vbLf & "  <div class=""bedrijf"">{{ bedrijf.naam }}<br>{{ bedrijf.straat }}<br>{{ bedrijf.postcode }} {{ bedrijf.gemeente }}{{ if bedrijf.tel != """" }}<br>{{ bedrijf.tel }}{{ end }}{{ if bedrijf.email != """" }}<br>{{ bedrijf.email }}{{ end }}</div>" & vbLf & "</div>" & vbLf & "{{ if klant.naam != """" }}<div class=""klant""><strong>{{ klant.naam }}</strong><br>{{ klant.straat }}<br>{{ klant.postcode }} {{ klant.gemeente }}</div>{{ end }}" & vbLf & "<h1>{{ titel }}</h1>" & vbLf & "<div class=""sub"">{{ tabel }} · {{ datum }}{{ if project != """" }} · project {{ project }}{{ end }}</div>" & vbLf & "<table>" & vbLf & "{{ for v in velden }}<tr><td class=""label"">{{ v.label }}</td><td>{{ v.waarde }}</td></tr>" & vbLf & "{{ end }}</table>" & vbLf & "{{ if stijl.bedrijfsgegevens }}<div class=""voet"">{{ bedrijf.naam }} · {{ bedrijf.straat }}, {{ bedrijf.postcode }} {{ bedrijf.gemeente }}{{ if bedrijf.btw != """" }} · btw {{ bedrijf.btw }}{{ end }}</div>{{ end }}" & vbLf & "</body></html>"
                                                               End If
                                                               If Not aan Then sjabloon.Text = ""
                                                           End Sub
                rij.Children.Add(eigenSjabloon)
                rij.Children.Add(sjabloon)
                rij.Children.Add(Uitleg("Met het logo, de kleur en het lettertype van je eigen lay-out (Beheer › Lay-outs › Factuur en creditnota), de klant en alle velden. Na een klik opent de PDF; een mail in een stap hierna krijgt hem als bijlage."))
            Case "excel"
                rij.Children.Add(MapVak("Map (ook een gedeelde map, bv. \\server\gedeeld\keuringen)", stap.Map, Sub(w) stap.Map = w))
                rij.Children.Add(Vak("Bestandsnaam (zonder .xlsx)", stap.Bestand, Sub(w) stap.Bestand = w, False, True))
                rij.Children.Add(Uitleg("Eén bestand met de gekozen rijen (na een klik), of met alle rijen (elke dag). Een bestand met dezelfde naam wordt vervangen."))
            Case "rij"
                ' The current table is excluded, since this step creates a row in another table.
                Dim andere = _tabellen.Where(Function(x) x.Id <> _tabel.Id).ToList()
                Dim tabel As New ComboBox With {.ItemsSource = andere.Select(Function(x) New Optie With {.Waarde = x.Sleutel, .Tekst = x.Naam}).ToList(), .MinWidth = 260}
                ' Kies runs before the SelectionChanged handler is attached, so showing a saved
                ' step does not clear its stap.Waarden. A missing saved table falls back to the
                ' first other table.
                Kies(tabel, stap.Tabel)
                Dim velden As New StackPanel With {.Spacing = 4}
                ' Rebuilds the input boxes for the chosen table and stores its key in stap.Tabel.
                ' Nothing is stored when no table matches, for example when there are no other
                ' tables.
                Dim toonVelden = Sub()
                                     velden.Children.Clear()
                                     Dim doel = andere.FirstOrDefault(Function(x) x.Sleutel = Gekozen(tabel))
                                     If doel IsNot Nothing Then
                                         stap.Tabel = doel.Sleutel
                                         If doel.Koppeling <> "" Then velden.Children.Add(Uitleg(If(doel.Koppeling = "relatie", "De nieuwe rij hangt aan de klant van deze rij.", "De nieuwe rij hangt aan het project van deze rij.")))
                                         ' Een invulveld per veld; met ‘@ Veld’ komt de waarde uit deze rij.
                                         For Each veld In doel.Velden
                                             Dim vs = veld.Sleutel
                                             Dim huidig As String = Nothing
                                             ' Prefills each box from the saved value for that
                                             ' field key, or "" when that field has none.
                                             If Not stap.Waarden.TryGetValue(vs, huidig) Then huidig = ""
                                             ' The label shows " *" for a required field and the
                                             ' field type in lowercase with the nl-BE rules. Each
                                             ' box writes into stap.Waarden under its own key, vs.
                                             velden.Children.Add(Vak(veld.Label & If(veld.Verplicht, " *", "") & " (" & Eigen.VeldSoort.Label(veld.Soort).ToLower(Nl) & ")", huidig, Sub(w) stap.Waarden(vs) = w, False, True))
                                         Next
                                     End If
                                 End Sub
                AddHandler tabel.SelectionChanged, Sub()
                                                       ' Een andere eigen tabel: de velden van de vorige gelden niet meer.
                                                       stap.Waarden.Clear()
                                                       toonVelden()
                                                   End Sub
                ' First build for the table chosen by Kies above.
                toonVelden()
                rij.Children.Add(Kaart.CreateTextBlock("In de tabel", "Muted"))
                rij.Children.Add(tabel)
                rij.Children.Add(velden)
                ' Without another table, the combo box is empty and only this explanation points
                ' out why.
                If andere.Count = 0 Then rij.Children.Add(Uitleg("Er is nog geen andere eigen tabel."))
            Case "webhook"
                ' The address is trimmed on every change, so stray spaces are never stored.
                rij.Children.Add(Vak("Adres", stap.Url, Sub(w) stap.Url = w.Trim(), False, False, "https://…"))
                rij.Children.Add(Uitleg("De rij gaat als JSON (POST) naar dit adres, bv. naar Power Automate, Zapier of een eigen programma. Enkel https. Elke verzending staat in het logboek."))
        End Select
    End Sub

    ''' <summary>Een mapvak, met ‘Kiezen…’ voor een gewone map.</summary>
    Private Function MapVak(label As String, waarde As String, zetWaarde As Action(Of String)) As Control
        ' Builds a text box plus a folder picker. The box remains the only source of the value, so
        ' a typed path, including a network path, works too.
        Dim kolom As New StackPanel With {.Spacing = 2}
        kolom.Children.Add(Kaart.CreateTextBlock(label, "Muted"))
        Dim box As New TextBox With {.Text = waarde}
        AddHandler box.TextChanged, Sub() zetWaarde(If(box.Text, ""))
        Dim kiesKnop As New Button With {.Content = "Kiezen…", .Margin = New Thickness(6, 0, 0, 0)}
        kiesKnop.Classes.Add("Secondary")
        AddHandler kiesKnop.Click, Async Sub()
                                       ' A control that is not attached to a window has no
                                       ' TopLevel, and then the click does nothing.
                                       Dim top = TopLevel.GetTopLevel(Me)
                                       If top Is Nothing Then Exit Sub
                                       Dim mappen = Await top.StorageProvider.OpenFolderPickerAsync(New FolderPickerOpenOptions With {.Title = label, .AllowMultiple = False})
                                       ' A cancelled picker or a folder without a local path
                                       ' leaves the box unchanged. Setting box.Text raises
                                       ' TextChanged, which passes the path on through zetWaarde.
                                       Dim pad = If(mappen IsNot Nothing AndAlso mappen.Count > 0, mappen(0).TryGetLocalPath(), Nothing)
                                       If Not String.IsNullOrEmpty(pad) Then box.Text = pad
                                   End Sub
        Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        rij.Children.Add(box)
        Grid.SetColumn(kiesKnop, 1)
        rij.Children.Add(kiesKnop)
        kolom.Children.Add(rij)
        Return kolom
    End Function

    ' ── Laden en tonen ──

    Private Async Function LogboekAsync() As Task
        ' Read-only grid with fixed columns bound by property name to the log rows.
        Dim rooster As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .Height = 520}
        rooster.Columns.Add(Kolom.Tekst("Tijd", "Tijd", 120, 0, "{0:dd/MM HH:mm:ss}"))
        rooster.Columns.Add(Kolom.Tekst("Knop", "Knop", 150, 0, Nothing))
        rooster.Columns.Add(Kolom.Tekst("Rij", "RijId", 70, 0, Nothing))
        rooster.Columns.Add(Kolom.Tekst("Wanneer", "WanneerTekst", 95, 0, Nothing))
        rooster.Columns.Add(Kolom.Lang("Stap", "Stap", 220, Nothing, 2, True))
        rooster.Columns.Add(Kolom.Tekst("Uitkomst", "Uitkomst", 95, 0, Nothing))
        rooster.Columns.Add(Kolom.Lang("Melding", "Melding", 160, Nothing, 1, True))
        rooster.Columns.Add(Kolom.Tekst("Door", "Door", 110, 0, Nothing))
        rooster.Columns.Add(Kolom.Tekst("Pc", "Pc", 110, 0, Nothing))
        Try
            ' Fetches at most 500 log lines for this table. On failure the reason goes to _melding
            ' and no dialog opens.
            rooster.ItemsSource = Await _d.EigenKnoppen.LogboekAsync(_tabel.Id, 500)
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Logboek laden lukte niet: ") & ex.Message
            Exit Function
        End Try
        Dim paneel As New DockPanel With {.Width = 1180}
        Dim excel As New Button With {.Content = "Excel", .HorizontalAlignment = HorizontalAlignment.Left, .Margin = New Thickness(0, 0, 0, 8)}
        excel.Classes.Add("Secondary")
        ' Exports the grid as it is shown, titled with the table name.
        AddHandler excel.Click, Async Sub() Await TabelExport.ExporteerAsync(rooster, Nothing, "Logboek " & _tabel.Naam)
        DockPanel.SetDock(excel, Dock.Top)
        paneel.Children.Add(excel)
        paneel.Children.Add(rooster)
        Await Dialoog.ToonAsync(Me, VertaalFuncties.Vt("Logboek: ") & _tabel.Naam, paneel, 1220, "Sluiten")
    End Function

    ''' <summary>
    ''' Lets the user edit a copy of bron in a dialog that can reopen. Cancel discards the copy;
    ''' delete and save go to the services and then reload the list.
    ''' </summary>
    Private Async Function BewerkAsync(bron As Eigen.EigenKnop) As Task
        ' De namen voor de keuze ‘Voor’ bij een taak.
        If _gebruikers.Count = 0 Then
            Try
                ' Loaded only once per panel. A failure is swallowed, leaving the list empty so
                ' that the "Voor" choice offers only the clicker option this time and the next
                ' edit tries again.
                Dim k = Await _d.Taken.KeuzesAsync()
                _gebruikers = k.Gebruikers.Select(Function(x) x.Naam).Where(Function(x) x <> "").Distinct().ToList()
            Catch
            End Try
        End If
        ' All form edits and step changes go to this copy, never to bron.
        Dim bewerkt As Eigen.EigenKnop = Kopie(bron)

        Dim naam As New TextBox With {.Text = bewerkt.Naam, .Watermark = "Naam van de knop, bv. ""Herkeuring plannen"""}
        Dim automatisch As New CheckBox With {.Content = "Om op te klikken: op de fiche, en in de lijst voor de gekozen rijen", .IsChecked = bewerkt.Klik}
        ' Stored values: "" means never automatically, "bewaren" on save, "dagelijks" daily, and
        ' "datum" when a date field comes near.
        Dim wanneer As New ComboBox With {.ItemsSource = Lijst("", "Niet vanzelf", "bewaren", "Bij het bewaren van een rij", "dagelijks", "Elke dag", "datum", "Als een datum binnen een aantal dagen valt"), .MinWidth = 300}
        Kies(wanneer, bewerkt.Wanneer)
        ' Only date fields can drive the "datum" trigger.
        Dim datumVeld As New ComboBox With {.ItemsSource = VeldOpties("datum"), .MinWidth = 200}
        Kies(datumVeld, bewerkt.DatumVeld)
        ' Numbers are shown with the invariant culture and are parsed only when saving.
        Dim dagen As New TextBox With {.Text = bewerkt.Dagen.ToString(Globalization.CultureInfo.InvariantCulture), .Width = 70, .TextAlignment = TextAlignment.Right}
        Dim vanaf As New TextBox With {.Text = bewerkt.VanafUur.ToString(Globalization.CultureInfo.InvariantCulture), .Width = 50, .TextAlignment = TextAlignment.Right}
        Dim verleden As New CheckBox With {.Content = "Ook als de datum al voorbij is (anders enkel wat nog komt)", .IsChecked = bewerkt.OokVerleden}

        ' The placeholder with Waarde "" means no condition: every row qualifies.
        Dim voorwaardeVeld As New ComboBox With {.ItemsSource = VeldOpties(Nothing, "(alle rijen)"), .MinWidth = 200}
        Kies(voorwaardeVeld, bewerkt.VoorwaardeVeld)
        Dim voorwaardeSoort As New ComboBox With {.ItemsSource = Lijst("is", "is", "niet", "is niet"), .MinWidth = 90}
        ' The stored boolean is mapped to the "is" or "niet" option.
        Kies(voorwaardeSoort, If(bewerkt.VoorwaardeNiet, "niet", "is"))
        Dim voorwaardeWaarde As New TextBox With {.Text = bewerkt.VoorwaardeWaarde, .MinWidth = 200}

        Dim proef As New CheckBox With {.Content = "Proefmodus: wat vanzelf loopt, komt enkel in het logboek (een klik doet het altijd echt)", .IsChecked = bewerkt.Proef}
        Dim actief As New CheckBox With {.Content = "Actief", .IsChecked = bewerkt.Actief}

        Dim stappen As New StackPanel With {.Spacing = 8}
        Dim datumRij As New WrapPanel With {.Orientation = Orientation.Horizontal}
        Dim dagelijksRij As New WrapPanel With {.Orientation = Orientation.Horizontal}
        ' Adds controls to a wrap panel, centred vertically with a 6-pixel gap to the right and
        ' below.
        Dim rij = Sub(r As Panel, delen As Control())
                      For Each d In delen
                          d.VerticalAlignment = VerticalAlignment.Center
                          d.Margin = New Thickness(0, 0, 6, 6)
                          r.Children.Add(d)
                      Next
                  End Sub
        rij(datumRij, New Control() {Kaart.CreateTextBlock("Als"), datumVeld, Kaart.CreateTextBlock("binnen"), dagen, Kaart.CreateTextBlock("dagen valt (0 = op de dag zelf)")})
        rij(dagelijksRij, New Control() {Kaart.CreateTextBlock("Niet voor"), vanaf, Kaart.CreateTextBlock("uur (de ronde van de automatisaties loopt ook 's nachts)")})
        ' Visibility follows the chosen trigger. The date row and the past-dates option appear
        ' only for "datum", and the hour row for "dagelijks" or "datum". Trial mode is hidden for
        ' "", because it affects only automatic runs. For example, "bewaren" shows trial mode but
        ' hides the hour row.
        Dim datumLuiken = Sub()
                              Dim soort = Gekozen(wanneer)
                              datumRij.IsVisible = soort = "datum"
                              verleden.IsVisible = soort = "datum"
                              dagelijksRij.IsVisible = soort = "dagelijks" OrElse soort = "datum"
                              proef.IsVisible = soort <> ""
                          End Sub
        ' The comparison and value inputs are enabled only when a real field is chosen. The
        ' watermark hint depends on that field's Soort, and a "keuze" field lists its choices
        ' joined by " / ".
        Dim voorwaardeOk = Sub()
                               Dim veld = _tabel.Velden.FirstOrDefault(Function(x) x.Sleutel = Gekozen(voorwaardeVeld))
                               voorwaardeSoort.IsEnabled = veld IsNot Nothing
                               voorwaardeWaarde.IsEnabled = veld IsNot Nothing
                               voorwaardeWaarde.Watermark = If(veld Is Nothing, "", If(veld.Soort = "keuze", "bv. " & String.Join(" / ", veld.KeuzeLijst), If(veld.Soort = "janee", "ja of nee", If(veld.Soort = "datum", "dd/mm/jjjj of vandaag", "leeg = leeg"))))
                           End Sub
        ' Both are called once before their handlers are attached, so the first view matches the
        ' loaded button.
        datumLuiken()
        voorwaardeOk()
        AddHandler wanneer.SelectionChanged, Sub() datumLuiken()
        AddHandler voorwaardeVeld.SelectionChanged, Sub() voorwaardeOk()
        VulStappen(stappen, bewerkt)

        Dim stapKnoppen As New WrapPanel With {.Orientation = Orientation.Horizontal}
        ' One add-action per step kind: Item1 is the key given to NieuweStap, and Item2 is the
        ' label.
        For Each soortKeuze In Eigen.StapSoort.Alle
            Dim sleutel = soortKeuze.Item1
            Dim knop As New Button With {.Content = "+ " & soortKeuze.Item2, .Margin = New Thickness(0, 0, 6, 6)}
            knop.Classes.Add("Secondary")
            AddHandler knop.Click, Sub()
                                       ' Appends to the copy and rebuilds, so the new step editor
                                       ' appears at the end, numbered last.
                                       bewerkt.Stappen.Add(NieuweStap(sleutel))
                                       VulStappen(stappen, bewerkt)
                                   End Sub
            stapKnoppen.Children.Add(knop)
        Next
        Dim voorwaarde As New WrapPanel With {.Orientation = Orientation.Horizontal}
        rij(voorwaarde, New Control() {Kaart.CreateTextBlock("Enkel voor rijen waar"), voorwaardeVeld, voorwaardeSoort, voorwaardeWaarde})
        Dim vanzelf As New WrapPanel With {.Orientation = Orientation.Horizontal}
        rij(vanzelf, New Control() {Kaart.CreateTextBlock("Vanzelf:"), wanneer})

        Dim paneel As New StackPanel With {.Spacing = 8}
        paneel.Children.Add(naam)
        paneel.Children.Add(Kaart.CreateTextBlock("Wanneer", "FieldLabel"))
        paneel.Children.Add(automatisch)
        paneel.Children.Add(vanzelf)
        paneel.Children.Add(datumRij)
        paneel.Children.Add(verleden)
        paneel.Children.Add(dagelijksRij)
        paneel.Children.Add(voorwaarde)
        Dim bewaarTip = Kaart.CreateTextBlock("Bij het bewaren met een voorwaarde loopt de knop enkel als de voorwaarde net waar werd (een nieuwe rij, of eerst niet en nu wel).", "Muted")
        bewaarTip.TextWrapping = TextWrapping.Wrap
        paneel.Children.Add(bewaarTip)
        paneel.Children.Add(Kaart.CreateTextBlock("Stappen (in deze volgorde)", "FieldLabel"))
        paneel.Children.Add(stappen)
        paneel.Children.Add(stapKnoppen)
        Dim veldenTip = Kaart.CreateTextBlock("Velden van de rij (bv. een datum of de klant) kies je met ‘@ Veld’ naast een tekst; ze worden ingevuld voor elke rij.", "Muted")
        veldenTip.TextWrapping = TextWrapping.Wrap
        paneel.Children.Add(veldenTip)
        paneel.Children.Add(proef)
        paneel.Children.Add(actief)

        ' One scroll viewer holds the whole form and is reused each time the dialog reopens, so
        ' every field keeps its edits.
        Dim scroll As New ScrollViewer With {.Content = paneel, .MaxHeight = 680}
BegintOvernieuw:
        ' A control can have only one parent. Before reopening, the viewer is detached from the
        ' previous dialog's panel; on the first pass Parent is Nothing and nothing happens.
        TryCast(scroll.Parent, Panel)?.Children.Remove(scroll)
        Dim knoppen = If(bewerkt.Id = 0, New String() {"Annuleren", "Bewaren"}, New String() {"Verwijderen", "Annuleren", "Bewaren"})
        Dim gekozenKnop = Await Dialoog.ToonAsync(Me, If(bewerkt.Id = 0, "Nieuwe knop", "Knop bewerken"), scroll, 940, knoppen)
        ' A negative result, meaning the dialog closed without a button, counts as Annuleren.
        Select Case If(gekozenKnop < 0, "Annuleren", knoppen(gekozenKnop))
            Case "Annuleren" : Exit Function
            Case "Verwijderen"
                ' Only the second choice, index 1, confirms. Any other answer returns to the edit
                ' dialog with the edits intact.
                If Await Dialoog.VraagAsync(Me, "Knop verwijderen?", VertaalFuncties.VtF($"""{bewerkt.Naam}"" verwijderen? Het logboek blijft."), "Annuleren", "Verwijderen") <> 1 Then GoTo BegintOvernieuw
                Try
                    Await _d.EigenKnoppen.VerwijderKnopAsync(bewerkt.Id)
                Catch ex As Exception
                    ' The list is reloaded even after a failed delete. If LaadAsync then finds
                    ' that the automation warning applies, that warning replaces this message.
                    _melding.Text = VertaalFuncties.Vt("Verwijderen lukte niet: ") & ex.Message
                End Try
                Await LaadAsync()
                Exit Function
        End Select

        ' Bewaren.
        Dim getal As Integer
        ' Saving: the controls are read back into the copy only now, after the dialog has closed.
        bewerkt.Naam = If(naam.Text, "").Trim()
        bewerkt.Klik = automatisch.IsChecked.GetValueOrDefault()
        bewerkt.Wanneer = Gekozen(wanneer)
        ' The date field is kept only for the "datum" trigger, so switching the trigger away
        ' clears it.
        bewerkt.DatumVeld = If(bewerkt.Wanneer = "datum", Gekozen(datumVeld), "")
        ' Text that is not an integer becomes -1 here and for VanafUur, not 0 as in a task step's
        ' Dagen.
        bewerkt.Dagen = If(Integer.TryParse(If(dagen.Text, "").Trim(), getal), getal, -1)
        bewerkt.OokVerleden = verleden.IsChecked.GetValueOrDefault()
        bewerkt.VanafUur = If(Integer.TryParse(If(vanaf.Text, "").Trim(), getal), getal, -1)
        bewerkt.VoorwaardeVeld = Gekozen(voorwaardeVeld)
        ' Without a condition field, the negation and the value are reset too, so "(alle rijen)"
        ' leaves no leftover condition.
        bewerkt.VoorwaardeNiet = bewerkt.VoorwaardeVeld <> "" AndAlso Gekozen(voorwaardeSoort) = "niet"
        bewerkt.VoorwaardeWaarde = If(bewerkt.VoorwaardeVeld = "", "", If(voorwaardeWaarde.Text, "").Trim())
        bewerkt.Proef = proef.IsChecked.GetValueOrDefault()
        bewerkt.Actief = actief.IsChecked.GetValueOrDefault()
        ' The current user is recorded as the last editor, or 0 and "" when there is none.
        bewerkt.DoorId = If(_d.Gebruiker?.Id, 0)
        bewerkt.DoorNaam = If(_d.Gebruiker?.Naam, "")
        Dim fout As String = ""
        Try
            Await _d.EigenKnoppen.BewaarKnopAsync(bewerkt)
        Catch ex As Exception
            fout = ex.Message
        End Try
        ' On a failed save the error is shown and the dialog reopens with bewerkt as edited, so
        ' nothing typed is lost.
        If fout = "" Then
            ' Refreshes the cards so the saved button, its badge and its summary appear.
            Await LaadAsync()
        Else
            Await Dialoog.VraagAsync(Me, "Niet bewaard", fout, "Terug")
            GoTo BegintOvernieuw
        End If
    End Function

    ''' <summary>
    ''' Fetches all tables and this table's buttons, then rebuilds the card list and updates the
    ''' automation warning.
    ''' </summary>
    Private Async Function LaadAsync() As Task
        Try
            _tabellen = Await _d.EigenTabellen.TabellenAsync(True, Nothing)
            Dim knoppen = Await _d.EigenKnoppen.KnoppenAsync(_tabel.Id)
            ' The list is cleared only after both fetches have succeeded; a failure goes to the
            ' Catch below instead.
            _lijst.Children.Clear()
            If knoppen.Count = 0 Then _lijst.Children.Add(Kaart.CreateTextBlock("Nog geen knoppen.", "Muted"))
            For Each kn In knoppen
                _lijst.Children.Add(Knopkaart(kn))
            Next
            Dim waarschuwing = "Elke dag en datum lopen in de ronde van de automatisaties: zet op een pc ‘Op deze pc uitvoeren’ aan, of de geplande taak (Beheer › Automatisaties)."
            ' The warning appears when an active button runs automatically while this
            ' installation's setting for running automations is off.
            If knoppen.Any(Function(x) x.Actief AndAlso x.Automatisch) AndAlso Not Instellingen.Huidig.AutomatisatiesUitvoeren Then
                _melding.Text = waarschuwing
            ElseIf _melding.Text = waarschuwing Then
                _melding.Text = ""
            End If
        Catch ex As Exception
            ' On failure the list shows only the reason, replacing any earlier cards.
            _lijst.Children.Clear()
            _lijst.Children.Add(Kaart.CreateTextBlock(VertaalFuncties.Vt("Laden lukte niet: ") & ex.Message, "Muted"))
        End Try
    End Function
End Class
