' An Avalonia panel for viewing, adding, changing and deleting VAT rates per country, meant to be
' shown in a dialog through ToonAsync. The constructor builds the controls, wires the events,
' shows an empty form and posts LaadAsync to run once construction is done. LaadAsync fills _alle
' from the services and ToonLijst filters it by the chosen country into Regel rows. Selecting a
' row puts its fiche in _huidig through ToonDetail, Nieuw puts a fresh fiche there, and ZetKnoppen
' sets the editable state and buttons from _huidig and the rights. Saving and deleting check where
' a rate is used, reload, and set Gewijzigd for the caller.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Beheer
Imports PrivoNix.Aanmelding

''' <summary>Beheert btw-tarieven per land: een overzicht en tariefdetail (percentage, van, tot).</summary>
Public Class BtwTarievenPaneel
    Inherits UserControl

    ''' <summary>True zodra een tarief bewaard of verwijderd is.</summary>
    Public Property Gewijzigd As Boolean

    Public Sub New(diensten As Diensten, landen As List(Of Optiekeuze), eigenLand As Integer)
        _diensten = diensten

        ' All three rights are read once with the same key, so a change in rights only takes
        ' effect when a new panel is built.
        _magToevoegen = diensten.Mag(19, Toegang.Toevoegen)
        _magWijzigen = diensten.Mag(19, Toegang.Wijzigen)
        _magVerwijderen = diensten.Mag(19, Toegang.Verwijderen)

        _melding.TextWrapping = TextWrapping.Wrap

        _nieuw.Classes.Add("Secondary")
        _bewaar.Classes.Add("Primary")
        _verwijder.Classes.Add("Ghost")

        ' Begintekst
        Dim tt = Kaart.CreateTextBlock("Geldt voor alle bedrijven van deze TALTENIX, en meteen ook in TALTENIX. Een document onthoudt het nummer van het tarief, niet het percentage. Verandert een tarief? Wijzig dan niet het percentage, maar zet een einddatum ('tot') op het oude en voeg een nieuw tarief toe.", New String() {"Muted"})
        tt.TextWrapping = TextWrapping.Wrap

        ' Landenlijst, eigen land gekozen
        _land.ItemsSource = If(landen, New List(Of Optiekeuze))
        ' An own country that is not in the list leaves nothing selected, so GekozenLand is 0 and
        ' saving stays disabled. The handlers are attached further down, so this selection does
        ' not call ToonLijst before any data is loaded.
        _land.SelectedItem = _land.Items.OfType(Of Optiekeuze)().FirstOrDefault(Function(l) l.Waarde = eigenLand)

        Dim landRij As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10}
        Dim landLabel = Kaart.CreateTextBlock("Land", New String() {"FieldLabel"})
        landLabel.VerticalAlignment = VerticalAlignment.Center
        landRij.Children.Add(landLabel)
        landRij.Children.Add(_land)

        ' Lijst kolommen
        _lijst.Columns.Add(Kolom.Tekst("Percentage", "Percentage", 120, 0, Nothing))
        _lijst.Columns.Add(Kolom.Tekst("Van", "Van", 120, 0, Nothing))
        _lijst.Columns.Add(Kolom.Tekst("Tot", "Tot", 120, 0, Nothing))
        _lijst.Columns.Add(Kolom.Tekst("Geldt nu", "Nu", 115, 0, Nothing))
        _lijst.Columns.Add(Kolom.Tekst("Nr", "Nr", 0, 60, Nothing))

        Dim lijstKader As New Border With {
            .Child = _lijst,
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(8),
            .ClipToBounds = True
        }
        ' The brush is bound to the "Line" resource rather than read once, so the border follows
        ' later resource or theme changes.
        lijstKader.Bind(Border.BorderBrushProperty, lijstKader.GetResourceObservable("Line"))

        ' Detailvelden
        Dim rij As New WrapPanel With {.Orientation = Orientation.Horizontal}
        rij.Children.Add(Veld("Percentage (%)", _pct))
        rij.Children.Add(Veld("Van", _van))
        rij.Children.Add(Veld("Tot", _tot))

        Dim knoppen As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}
        knoppen.Children.Add(_bewaar)
        knoppen.Children.Add(_verwijder)
        knoppen.Children.Add(_nieuw)

        ' Alles opbouwen
        Dim stapel As New StackPanel With {.Spacing = 10}
        stapel.Width = 700

        stapel.Children.Add(tt)
        stapel.Children.Add(landRij)
        stapel.Children.Add(lijstKader)
        stapel.Children.Add(_detailTitel)
        stapel.Children.Add(rij)
        stapel.Children.Add(knoppen)
        stapel.Children.Add(_melding)
        Content = stapel

        ' Interactie
        AddHandler _land.SelectionChanged, Sub() ToonLijst()
        ' Each rebuild of the list clears the selection and raises this event with nothing
        ' selected; the null check then leaves the form as it is.
        AddHandler _lijst.SelectionChanged,
            Sub()
                Dim gekozen As Regel = TryCast(_lijst.SelectedItem, Regel)
                If gekozen IsNot Nothing Then ToonDetail(gekozen.Fiche)
            End Sub
        AddHandler _nieuw.Click, Sub() Nieuw()
        ' The button handlers are Async Sub, so an exception that escapes the awaited method is
        ' not seen here; BewaarAsync and VerwijderAsync catch their own errors and show them in
        ' _melding.
        AddHandler _bewaar.Click, Async Sub(s, e) Await BewaarAsync()
        AddHandler _verwijder.Click, Async Sub(s, e) Await VerwijderAsync()
        AddHandler _pct.KeyDown,
            Async Sub(s, e)
                ' Enter only saves when the button is enabled, so it follows the same rights,
                ' country and busy rules as a click.
                If e.Key = Key.Enter AndAlso _bewaar.IsEnabled Then
                    e.Handled = True
                    Await BewaarAsync()
                End If
            End Sub

        ' The form starts empty without taking focus, so it is in a consistent state while the
        ' rates are still loading.
        Nieuw(False)
        ' Posting defers the load until the constructor has returned and the panel can be placed
        ' in its dialog.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    ''' <summary>
    ''' Wraps a control in a small column with its label above it and some space on the right.
    ''' </summary>
    Private Shared Function Veld(label As String, c As Control) As Control
        Dim stapel As New StackPanel With {.Spacing = 3}
        stapel.Margin = New Thickness(0, 0, 14, 0)
        stapel.Children.Add(Kaart.CreateTextBlock(label, New String() {"FieldLabel"}))
        stapel.Children.Add(c)
        Return stapel
    End Function

#Region "Onderdelen"

    Private ReadOnly _diensten As Diensten
    Private ReadOnly _magToevoegen As Boolean
    Private ReadOnly _magWijzigen As Boolean
    Private ReadOnly _magVerwijderen As Boolean

    Private ReadOnly _land As New ComboBox With {.MinWidth = 220}
    ''' <summary>
    ''' Read-only with single selection: editing is done in the detail fields below, never in the
    ''' grid.
    ''' </summary>
    Private ReadOnly _lijst As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .SelectionMode = DataGridSelectionMode.Single, .Height = 220}

    Private ReadOnly _pct As New TextBox With {.Width = 110, .TextAlignment = Media.TextAlignment.Right, .Watermark = "21"}
    Private ReadOnly _van As New CalendarDatePicker With {.Width = 150, .SelectedDateFormat = CalendarDatePickerFormat.Custom, .CustomDateFormatString = "dd/MM/yyyy"}
    Private ReadOnly _tot As New CalendarDatePicker With {.Width = 150, .SelectedDateFormat = CalendarDatePickerFormat.Custom, .CustomDateFormatString = "dd/MM/yyyy"}

    Private ReadOnly _detailTitel As TextBlock = Kaart.CreateTextBlock("", New String() {"FieldLabel"})
    Private ReadOnly _nieuw As New Button With {.Content = "+  Nieuw tarief"}
    Private ReadOnly _bewaar As New Button With {.Content = "Toevoegen"}
    Private ReadOnly _verwijder As New Button With {.Content = "Verwijderen"}
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", New String() {"Muted"})

    ''' <summary>
    ''' Holds every rate for all countries; ToonLijst only filters it. A failed load keeps the
    ''' previous contents.
    ''' </summary>
    Private _alle As New List(Of BtwTariefFiche)
    ''' <summary>
    ''' A fiche with Id 0 is a new, unsaved rate; ZetKnoppen and BewaarAsync both rely on this.
    ''' </summary>
    Private _huidig As New BtwTariefFiche
    ' True when the last LaadAsync could not read the rates.
    Private _laadMislukt As Boolean

#End Region

    ' Gekozen land, of nul
    Private ReadOnly Property GekozenLand As Integer
        Get
            ' Gives 0 when nothing is selected or the selected item is not an Optiekeuze.
            Return If(TryCast(_land.SelectedItem, Optiekeuze)?.Waarde, 0)
        End Get
    End Property

    ' Toont tarieven van het gekozen land; toon = id om te selecteren, of nul voor een leeg formulier
    Private Sub ToonLijst(Optional toon As Integer = 0)
        Dim land = GekozenLand
        ' Rows are sorted by percentage and then by start date, so 6 % from 2019 comes before 21 %
        ' from 2018, and two 21 % rates follow their 'van' dates.
        Dim nodig = _alle.Where(Function(t) t.Land = land).OrderBy(Function(t) t.Percentage).ThenBy(Function(t) t.Van).Select(Function(t) New Regel With {.Fiche = t}).ToList()
        _lijst.ItemsSource = nodig

        ' The rows are new objects on every call, so the row to select is looked up again by its
        ' number rather than by reference.
        Dim gevonden As Regel = If(toon <> 0, nodig.FirstOrDefault(Function(r) r.Nr = toon), Nothing)

        If gevonden IsNot Nothing Then
            _lijst.SelectedItem = gevonden
            _lijst.ScrollIntoView(gevonden, Nothing)
        Else
            ' Without a number, or with one that is not in this country, the form is reset to a
            ' new rate for the chosen country.
            Nieuw(False)
        End If

        ' Set after Nieuw, which leaves _melding alone, so this notice stays visible.
        If nodig.Count = 0 AndAlso land <> 0 Then _melding.Text = "Nog geen tarieven voor dit land."
    End Sub

    ' Toont detail van fiche t
    Private Sub ToonDetail(t As BtwTariefFiche)
        _huidig = t
        ' The "0.####" format drops trailing zeros and rounds to four decimals: 21 gives "21" and
        ' 5.123456 gives "5,1235" in a culture that uses a decimal comma.
        _pct.Text = t.Percentage.ToString("0.####", Globalization.CultureInfo.CurrentCulture)
        _van.SelectedDate = t.Van
        _tot.SelectedDate = t.Tot
        _melding.Text = ""
        ZetKnoppen()
    End Sub

    ' Leeg formulier met gekozen land, vanaf vandaag; _huidig is dan nieuw
    Private Sub Nieuw(Optional focus As Boolean = True)
        _lijst.SelectedItem = Nothing
        ' The new rate takes the country chosen at this moment and starts today.
        _huidig = New BtwTariefFiche With {.Land = GekozenLand, .Van = Date.Today}
        _pct.Text = ""
        _van.SelectedDate = _huidig.Van
        _tot.SelectedDate = _huidig.Tot
        ZetKnoppen()
        If focus AndAlso Not _pct.IsReadOnly Then _pct.Focus()
    End Sub

    Private Sub ZetKnoppen()
        Dim nieuw = (_huidig.Id = 0)
        ' A new rate needs the add right and an existing rate the change right; without it the
        ' fields become read-only.
        Dim magbewaren = If(nieuw, _magToevoegen, _magWijzigen)

        _detailTitel.Text = If(nieuw, VertaalFuncties.Vt("Nieuw tarief"), VertaalFuncties.VtF($"Tarief nr {_huidig.Id}"))

        _pct.IsReadOnly = Not magbewaren
        _van.IsEnabled = magbewaren
        _tot.IsEnabled = magbewaren
        ' Saving also needs a chosen country, because a new rate takes its country from the
        ' selection.
        _bewaar.IsEnabled = magbewaren AndAlso (GekozenLand <> 0)
        _bewaar.Content = If(nieuw, "Toevoegen", "Bewaren")
        _nieuw.IsEnabled = _magToevoegen

        ' Deleting is only offered for a stored rate, so VerwijderAsync never starts from an empty
        ' form through the button.
        _verwijder.IsVisible = Not nieuw AndAlso _magVerwijderen

        ' Shown when the user has neither the add nor the change right, whatever the delete right
        ' is.
        If Not _magToevoegen AndAlso Not _magWijzigen Then
            _melding.Text = "Enkel bekijken: je hebt in TALTENIX geen recht om de instellingen te wijzigen."
        End If
    End Sub

    ' Laadt alle tarieven en toont ze, selecteert regel met Nr = toon
    Private Async Function LaadAsync(Optional toon As Integer = 0) As Task
        ' The flag set below lets BewaarAsync tell whether the reload after a save went through.
        Try
            _alle = Await _diensten.Bedrijfsinstellingen.BtwTarievenAsync()
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Laden lukte niet: ") & ex.Message
            _laadMislukt = True
            ' On failure the list is not rebuilt, so the grid and the form keep what they showed
            ' before.
            Exit Function
        End Try

        _laadMislukt = False
        ToonLijst(toon)
    End Function

    Private Async Function BewaarAsync() As Task
        Dim pct As Double
        ' An empty field and a number that Fichevelden.LeesGetal rejects give the same message.
        If If(_pct.Text, "").Trim() = "" OrElse Not Fichevelden.LeesGetal(_pct.Text, pct) Then
            _melding.Text = "Vul het percentage in, bv. 21 of 5,5."
            _pct.Focus()
            Exit Function
        End If

        ' Both dates are required, including 'tot'.
        If Not _van.SelectedDate.HasValue OrElse Not _tot.SelectedDate.HasValue Then
            _melding.Text = "Vul de datum 'van' en 'tot' in."
            Exit Function
        End If

        ' An existing rate keeps its own country even if another country was chosen in the
        ' meantime. .Date drops any time part from the picker values.
        Dim nodig As New BtwTariefFiche With {
                .Id = _huidig.Id,
                .Land = If(_huidig.Id = 0, GekozenLand, _huidig.Land),
                .Percentage = pct,
                .Van = _van.SelectedDate.Value.Date,
                .Tot = _tot.SelectedDate.Value.Date
            }

        ' Bezig -- kan niet dubbel klikken
        _bewaar.IsEnabled = False

        ' Any path out of this block, including a cancelled dialog, passes through Finally, where
        ' ZetKnoppen enables the save button again. The usage check only runs when the percentage
        ' really changes: 21 against 21.000001 differs by less than 0.00001 and is saved without
        ' asking.
        Try
            ' Bestaand tarief met ander percentage: eerst nakijken of het gebruikt wordt.
            If nodig.Id <> 0 AndAlso Math.Abs(nodig.Percentage - _huidig.Percentage) > 0.00001 Then
                _melding.Text = "Even nakijken waar dit tarief gebruikt wordt…"
                Dim gebruik = Await _diensten.Bedrijfsinstellingen.BtwTariefGebruikAsync(nodig.Id)
                _melding.Text = ""
                If gebruik.Count > 0 Then
                    Dim vorig = _huidig.Percentage.ToString("0.####", Globalization.CultureInfo.CurrentCulture)
                    Dim nieuwpct = nodig.Percentage.ToString("0.####", Globalization.CultureInfo.CurrentCulture)
                    Dim lijst = String.Join(", ", gebruik.Select(Function(g) VertaalFuncties.Vt(g)))
                    Dim vraag = VertaalFuncties.VtF($"Tarief nr {nodig.Id} wordt al gebruikt in {lijst}. Al die documenten en fiches krijgen dan {nieuwpct} % in plaats van {vorig} %, ook oude facturen. ") & VertaalFuncties.Vt("Verandert het tarief vanaf een datum? Zet dan beter een einddatum op dit tarief en voeg een nieuw toe.")
                    ' The dialog returns the index of the chosen button; only 1, "Toch wijzigen",
                    ' goes on, and any other result stops the save.
                    Dim kb = Await Dialoog.VraagAsync(Me, "Percentage van een gebruikt tarief wijzigen?", vraag, New String() {"Annuleren", "Toch wijzigen"})
                    If kb <> 1 Then Exit Function
                End If
            End If

            Dim nieuw = nodig.Id = 0
            ' The service returns the number of the stored rate, which for a new rate is its new
            ' Id; the reload selects that row.
            Dim toon = Await _diensten.Bedrijfsinstellingen.BewaarBtwTariefAsync(nodig)
            ' Set before the reload, so the caller also refreshes when the reload itself fails.
            Gewijzigd = True
            Await LaadAsync(toon)
            If _laadMislukt Then
                ' Stored, but the list could not be read again: keep the load message and
                ' keep the stored rate in the form, so saving again updates it.
                nodig.Id = toon
                ' The form now holds the stored rate with its real number, so a second save
                ' updates it instead of adding it again.
                _huidig = nodig
                _melding.Text = VertaalFuncties.Vt("Bewaard. ") & _melding.Text
            Else
                _melding.Text = If(nieuw, VertaalFuncties.VtF($"Toegevoegd als nr {toon}."), VertaalFuncties.Vt("Bewaard."))
            End If
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Bewaren lukte niet: ") & ex.Message
        Finally
            ZetKnoppen()
        End Try
    End Function

    Private Async Function VerwijderAsync() As Task
        ' Nothing to delete for a rate that is not stored yet.
        If _huidig.Id = 0 Then Exit Function
        ' Kept in a local because the reload after deleting replaces _huidig.
        Dim nodig = _huidig
        Dim percentage = nodig.Percentage.ToString("0.####", Globalization.CultureInfo.CurrentCulture)
        _verwijder.IsEnabled = False
        Try
            ' Gebruikt?
            _melding.Text = "Even nakijken waar dit tarief gebruikt wordt…"
            Dim gebruik = Await _diensten.Bedrijfsinstellingen.BtwTariefGebruikAsync(nodig.Id)
            _melding.Text = ""
            ' A rate that is still in use cannot be deleted; the user is pointed to ending it with
            ' a 'tot' date instead.
            If gebruik.Count > 0 Then
                Dim lijst = String.Join(", ", gebruik.Select(Function(g) VertaalFuncties.Vt(g)))
                Await Dialoog.VraagAsync(Me, "Kan niet verwijderd worden", VertaalFuncties.VtF($"Tarief nr {nodig.Id} ({percentage} %) wordt nog gebruikt in {lijst}. ") & VertaalFuncties.Vt("Geldt het niet meer, zet dan de datum 'tot' op de laatste dag dat het gold."), New String() {"OK"})
                Exit Function
            End If

            Dim kb = Await Dialoog.VraagAsync(Me, "Btw-tarief verwijderen?", VertaalFuncties.VtF($"Tarief nr {nodig.Id} ({percentage} %) verdwijnt, ook in TALTENIX en voor alle bedrijven. Dit bedrijf gebruikt het nergens; andere bedrijven van deze TALTENIX zijn niet nagekeken."), New String() {"Annuleren", "Verwijderen"})
            ' Only the second button, "Verwijderen", carries on; cancelling or closing the dialog
            ' stops here.
            If kb <> 1 Then Exit Function

            Await _diensten.Bedrijfsinstellingen.VerwijderBtwTariefAsync(nodig.Id)
            Gewijzigd = True
            ' Reloading with 0 leaves no row selected, so the form falls back to a new rate and
            ' ZetKnoppen hides the delete button.
            Await LaadAsync(0)
            _melding.Text = "Verwijderd."
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Verwijderen lukte niet: ") & ex.Message
        Finally
            _verwijder.IsEnabled = True
        End Try
    End Function

    ' Vensterwrapper: toont dit paneel in een dialoogvenster, met Sluiten; geeft True terug
    ' als er wat veranderd is en dus herladen moet worden.
    Public Shared Async Function ToonAsync(vanaf As Control, diensten As Diensten, landen As List(Of Optiekeuze), eigenLand As Integer) As Task(Of Boolean)
        ' The dialog is awaited until it closes; by then Gewijzigd shows whether any save or
        ' delete succeeded while it was open.
        Dim paneel As BtwTarievenPaneel = New BtwTarievenPaneel(diensten, landen, eigenLand)
        Await Dialoog.ToonAsync(vanaf, "Btw-tarieven", paneel, 760, New String() {"Sluiten"})
        Return paneel.Gewijzigd
    End Function

    ' Weergaveregel voor één tarief in de lijst
    Public Class Regel
        ''' <summary>
        ''' Wraps one fiche for the grid; the column bindings read the text properties below.
        ''' </summary>
        Public Property Fiche As BtwTariefFiche
        Public ReadOnly Property Percentage As String
            Get
                ' Uses the same "0.####" format as the edit field, followed by " %".
                Return Fiche.Percentage.ToString("0.####", Globalization.CultureInfo.CurrentCulture) & " %"
            End Get
        End Property
        Public ReadOnly Property Van As String
            Get
                ' The dates use the invariant culture, so they always appear as day/month/year
                ' with slashes, matching the date pickers.
                Return Fiche.Van.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property
        Public ReadOnly Property Tot As String
            Get
                Return Fiche.Tot.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property
        Public ReadOnly Property Nu As String
            Get
                ' Gives a check mark when the fiche's GeldtOp is true for today's date, and is
                ' evaluated again each time the row is read.
                Return If(Fiche.GeldtOp(Date.Today), "✓", "")
            End Get
        End Property
        ''' <summary>
        ''' ToonLijst matches this number against the Id it gets back from a save to select that
        ''' row.
        ''' </summary>
        Public ReadOnly Property Nr As Integer
            Get
                Return Fiche.Id
            End Get
        End Property
    End Class
End Class
