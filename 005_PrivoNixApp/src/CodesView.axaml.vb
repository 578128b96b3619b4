' Shows code categories in a filterable list on the left, the codes of the chosen category in a
' read-only grid in the middle, and an add/edit form on the right. The constructor builds the
' layout, wires the handlers and posts the first LaadAsync to the UI dispatcher. Picking a
' category runs KiesSoortAsync, which loads its codes and then either selects a requested code or
' opens a blank new one. Picking a grid row fills the form through ToonDetail. The shared state is
' _soort (the current category), _huidig (the code in the form, where Waarde 0 means not yet
' saved) and _laadNr. ZetKnoppen must run after every change to _huidig or _soort.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Templates
Imports Avalonia.Interactivity
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Beheer

''' <summary>
'''   Beheer → Codes. De keuzelijsten van TALTENIX (statussen, dagboeken,
'''   eenheden, …). Soorten links, codes in het midden in een net datagrid;
'''   rechts het toevoeg- en bewerkformulier.
''' </summary>
Public Class CodesView
  Inherits UserControl

  ''' <summary>
  ''' Provides the Codes data service and the permission check Mag used by ZetKnoppen.
  ''' </summary>
  Private ReadOnly _diensten As Diensten

  Private ReadOnly _zoek As New TextBox() With {.Watermark = "Zoek een soort…", .Margin = New Thickness(0, 0, 0, 8)}
  Private ReadOnly _soorten As New ListBox
  Private ReadOnly _codes As New DataGrid With {.AutoGenerateColumns = False, .IsReadOnly = True, .SelectionMode = DataGridSelectionMode.Single}
  Private ReadOnly _titel As TextBlock = Kaart.CreateTextBlock("", "SectionTitle")
  Private ReadOnly _uitleg As TextBlock = Kaart.CreateTextBlock("", "Muted")

  Private ReadOnly _nl As New TextBox With {.MaxLength = 50}
  Private ReadOnly _fr As New TextBox With {.MaxLength = 50}
  Private ReadOnly _en As New TextBox With {.MaxLength = 50}
  Private ReadOnly _de As New TextBox With {.MaxLength = 50}
  Private ReadOnly _nieuw As New Button() With {.Content = "+  Nieuwe code"}
  Private ReadOnly _bewaar As New Button() With {.Content = "Bewaren"}
  Private ReadOnly _verwijder As New Button() With {.Content = "Verwijderen"}
  Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")

  ''' <summary>
  ''' The full, unfiltered category list from the last successful load. ToonSoorten filters it for
  ''' display, and the save and delete paths look categories up in it by Code.
  ''' </summary>
  Private _alle As New List(Of Codesoort)
  Private _soort As Codesoort
  ''' <summary>
  ''' Holds the code whose fields are in the form. A Waarde of 0 marks a new code, and Nothing means
  ''' no form content yet.
  ''' </summary>
  Private _huidig As Codewaarde
  ''' <summary>
  ''' Incremented on each KiesSoortAsync call so a response from an older call can be recognised and
  ''' dropped.
  ''' </summary>
  Private _laadNr As Integer

  Public Sub New(diensten As Diensten)
    _diensten = diensten
    _uitleg.TextWrapping = TextWrapping.Wrap
    _melding.TextWrapping = TextWrapping.Wrap
    _nieuw.Classes.Add("Secondary")
    _bewaar.Classes.AddRange({"Primary", "Bewaar"})
    _verwijder.Classes.Add("Ghost")

    ' — kopblok —
    Dim kop As New StackPanel() With {.Spacing = 4}
    kop.Margin = New Thickness(0, 0, 0, 14)
    kop.Children.Add(Kaart.CreateTextBlock("Codes", "PageTitle"))
    Dim ondertitel = Kaart.CreateTextBlock(
      "De keuzelijsten van TALTENIX: statussen, dagboeken, eenheden, … " &
      "Wat je hier wijzigt, geldt meteen ook in TALTENIX (een TALTENIX die al " &
      "openstaat, ziet het pas na herstarten).", "PageSubtitle")
    ondertitel.TextWrapping = TextWrapping.Wrap
    kop.Children.Add(ondertitel)

    ' — linkerdeel: zoekveld + soorten —
    _soorten.ItemTemplate = New FuncDataTemplate(Of Codesoort)(
      Function(s, ns) As Control
        Dim regel As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        regel.Children.Add(New TextBlock() With {.Text = s?.Naam, .TextTrimming = TextTrimming.CharacterEllipsis})
        ' Categories that are not editable get a lock after their count, e.g. Aantal 12 shows "12
        ' 🔒".
        Dim aantal = New TextBlock() With {.Text = If(s Is Nothing, "",
          If(s.Aanpasbaar, s.Aantal.ToString(), $"{s.Aantal} 🔒"))}
        aantal.Margin = New Thickness(8, 0, 0, 0)
        aantal.Classes.Add("Muted")
        Grid.SetColumn(aantal, 1)
        regel.Children.Add(aantal)
        If s IsNot Nothing AndAlso Not s.Aanpasbaar Then _
          ToolTip.SetTip(regel, "Vast in TALTENIX: enkel bekijken.")
        Return regel
      End Function)
    Dim linker As New DockPanel() With {.Width = 280, .Margin = New Thickness(0, 0, 16, 0)}
    DockPanel.SetDock(_zoek, Dock.Top)
    linker.Children.Add(_zoek)
    Dim rand As New Border() With {.Child = _soorten, .BorderThickness = New Thickness(1),
      .CornerRadius = New CornerRadius(8), .ClipToBounds = True}
    ' Binding to the resource observable rather than reading "Line" once lets the border follow
    ' later resource changes.
    rand.Bind(Border.BorderBrushProperty, rand.GetResourceObservable("Line"))
    linker.Children.Add(rand)

    ' — midden: datagrid —
    _codes.Columns.Add(Kolom.Tekst("Nr", "Waarde", 60, 0, Nothing))
    _codes.Columns.Add(Kolom.Tekst("Nederlands", "Nederlands", 0, 140, Nothing))
    _codes.Columns.Add(Kolom.Tekst("Frans", "Frans", 0, 120, Nothing))
    Dim midden As New DockPanel() With {.Margin = New Thickness(0, 0, 16, 0)}
    Dim midKop As New StackPanel() With {.Spacing = 4}
    midKop.Margin = New Thickness(0, 0, 0, 8)
    midKop.Children.Add(_titel)
    midKop.Children.Add(_uitleg)
    DockPanel.SetDock(midKop, Dock.Top)
    midden.Children.Add(midKop)
    midden.Children.Add(_codes)

    ' — rechterdeel: formulier —
    Dim form As New StackPanel() With {.Width = 300, .Spacing = 8}
    form.Children.Add(_nieuw)
    form.Children.Add(Veld("Nederlands *", _nl))
    form.Children.Add(Veld("Frans *", _fr))
    form.Children.Add(Veld("Engels", _en))
    form.Children.Add(Veld("Duits", _de))
    Dim rij As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 8}
    rij.Children.Add(_bewaar)
    rij.Children.Add(_verwijder)
    form.Children.Add(rij)
    form.Children.Add(_melding)

    ' The header spans all three columns of row 0. In row 1, the star column gives the grid
    ' whatever width the fixed list and form leave.
    Dim raster As New Grid() With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto"),
      .RowDefinitions = New RowDefinitions("Auto,*")}
    Grid.SetColumnSpan(kop, 3)
    raster.Children.Add(kop)
    Grid.SetRow(linker, 1)
    raster.Children.Add(linker)
    Grid.SetRow(midden, 1)
    Grid.SetColumn(midden, 1)
    raster.Children.Add(midden)
    Grid.SetRow(form, 1)
    Grid.SetColumn(form, 2)
    raster.Children.Add(form)
    Content = raster

    AddHandler _zoek.TextChanged, Sub() ToonSoorten()
    AddHandler _zoek.KeyDown, Sub(s, e)
                                If e.Key = Key.Down OrElse e.Key = Key.Enter Then
                                  ' Selecting the first item fires SelectionChanged, so Down or
                                  ' Enter in the search box also loads that category.
                                  If _soorten.SelectedIndex < 0 AndAlso _soorten.ItemCount > 0 Then _soorten.SelectedIndex = 0
                                  _soorten.Focus()
                                End If
                              End Sub
    ' A Nothing selection, for example after ToonSoorten replaces the list and the category was
    ' filtered out, makes KiesSoortAsync return at once, so _soort and the grid stay as they were.
    AddHandler _soorten.SelectionChanged, Async Sub() Await KiesSoortAsync(TryCast(_soorten.SelectedItem, Codesoort))
    ' Only a real row fills the form. Clearing the selection, as Nieuw does, leaves the form
    ' alone.
    AddHandler _codes.SelectionChanged, Sub() If TypeOf _codes.SelectedItem Is Codewaarde Then _
      ToonDetail(CType(_codes.SelectedItem, Codewaarde))
    AddHandler _nieuw.Click, Sub() Nieuw()
    AddHandler _bewaar.Click, Async Sub() Await BewaarAsync()
    AddHandler _verwijder.Click, Async Sub() Await VerwijderAsync()
    For Each v In {_nl, _fr, _en, _de}
      AddHandler v.KeyDown, Async Sub(s, e)
                              ' Enter saves only while Bewaren is enabled, so read-only fields
                              ' cannot trigger a save. Handled keeps the key from being processed
                              ' further.
                              If e.Key = Key.Enter AndAlso _bewaar.IsEnabled Then
                                e.Handled = True
                                Await BewaarAsync()
                              End If
                            End Sub
    Next
    AddHandler AttachedToVisualTree, Sub() _zoek.Focus()
    Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
  End Sub

  Private Shared Function Veld(label As String, c As Control) As Control
    Dim v As New StackPanel() With {.Spacing = 3}
    v.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
    v.Children.Add(c)
    Return v
  End Function

  ' — het lijstbeeld van de soorten —

  Private Sub ToonSoorten()
    ' A null or blank search shows every category. Otherwise the match is a case-insensitive
    ' substring of Naam.
    Dim zoek = (If(_zoek.Text, "").Trim())
    Dim lijst = _alle.Where(Function(s) zoek = "" OrElse
      s.Naam.Contains(zoek, StringComparison.OrdinalIgnoreCase)).ToList()
    ' The category's Code is kept before ItemsSource is replaced, because the selection must be
    ' found again among the items of the new list.
    Dim keuze = _soort?.Code
    _soorten.ItemsSource = lijst
    If keuze IsNot Nothing Then _soorten.SelectedItem = lijst.FirstOrDefault(
      Function(x) x.Code = keuze.Value)
  End Sub

  ' — een soort kiezen, een code bewerken —

  Private Function MagAanpassen() As Boolean
    ' Without a category nothing is editable.
    Return _soort IsNot Nothing AndAlso _soort.Aanpasbaar
  End Function

  Private Sub ToonDetail(c As Codewaarde)
    _huidig = c
    _nl.Text = c.Nederlands
    _fr.Text = c.Frans
    _en.Text = c.Engels
    _de.Text = c.Duits
    _melding.Text = ""
    ZetKnoppen()
  End Sub

  ''' <summary>
  ''' Nieuw resets the form to an unsaved code (Waarde 0) of the current category. KiesSoortAsync
  ''' passes focus False so loading does not take focus away from the list.
  ''' </summary>
  Private Sub Nieuw(Optional focus As Boolean = True)
    If _soort Is Nothing Then Return
    _codes.SelectedItem = Nothing
    _huidig = New Codewaarde With {.Soort = _soort.Code}
    _nl.Text = ""
    _fr.Text = ""
    _en.Text = ""
    _de.Text = ""
    ZetKnoppen()
    If focus AndAlso _nl.IsEnabled Then _nl.Focus()
  End Sub

  Private Sub ZetKnoppen()
    ' The permission checked depends on the code. For example, a user with Aanpassen but without
    ' Toevoegen can edit existing codes, but Nieuw is disabled for them, and after a reload the
    ' blank form is read-only with Toevoegen disabled.
    Dim nieuwe = _huidig IsNot Nothing AndAlso _huidig.Waarde = 0
    Dim schrijven = MagAanpassen() AndAlso
      _diensten.Mag(Aanmelding.TaltenixMenu.Codes, If(nieuwe, Aanmelding.Toegang.Toevoegen, Aanmelding.Toegang.Aanpassen))
    For Each v In {_nl, _fr, _en, _de} : v.IsReadOnly = Not schrijven : Next
    _nieuw.IsEnabled = MagAanpassen() AndAlso _diensten.Mag(Aanmelding.TaltenixMenu.Codes, Aanmelding.Toegang.Toevoegen)
    _bewaar.IsEnabled = schrijven
    _bewaar.Content = If(nieuwe, "Toevoegen", "Bewaren")
    ' AndAlso stops at MagAanpassen when _soort is Nothing, so VerwijderenKan is only read on a
    ' real category. Only saved codes show the delete button.
    _verwijder.IsVisible = Not nieuwe AndAlso MagAanpassen() AndAlso _soort.VerwijderenKan AndAlso
        _diensten.Mag(Aanmelding.TaltenixMenu.Codes, Aanmelding.Toegang.Verwijderen)
  End Sub

  ' — laden en opslaan —

  Private Async Function LaadAsync(Optional kies As Integer = -1) As Task
    ' On failure the error goes to _uitleg and _alle keeps its previous list.
    Try
      _alle = Await _diensten.Codes.SoortenAsync()
    Catch ex As Exception
      _uitleg.Text = Vt("Laden mislukt: ") & ex.Message
      Return
    End Try
    ToonSoorten()
    If kies >= 0 Then
      Dim s = _alle.FirstOrDefault(Function(x) x.Code = kies)
      ' The category is looked up in the filtered ItemsSource, so one hidden by the current search
      ' text stays unselected.
      If s IsNot Nothing Then _soorten.SelectedItem = _soorten.ItemsSource.Cast(Of Codesoort)().FirstOrDefault(
        Function(x) x.Code = kies)
    End If
  End Function

  Private Async Function KiesSoortAsync(s As Codesoort,
                                        Optional toon As Integer = 0) As Task
    If s Is Nothing Then Return
    ' The number is taken before the await, so it can be compared once the codes arrive.
    _laadNr += 1
    Dim nr = _laadNr
    _soort = s
    ' The code in the form belongs to the previous category until the new codes are shown.
    _huidig = Nothing
    _titel.Text = s.Naam
    _uitleg.Text = If(s.Aanpasbaar, "Klik op een code om ze te wijzigen.",
      "Deze soort ligt vast in TALTENIX: enkel bekijken.")
    _melding.Text = ""
    Dim waarden As List(Of Codewaarde)
    Try
      waarden = Await _diensten.Codes.WaardenAsync(s.Code)
    Catch ex As Exception
      _uitleg.Text = Vt("Laden mislukt: ") & ex.Message
      Return
    End Try
    ' The await above lets the user pick another category meanwhile. Results for a category that
    ' is no longer current, or from a load that a later one replaced, are dropped, so the grid
    ' never shows codes under the wrong title.
    If _soort IsNot s OrElse nr <> _laadNr Then Return
    _codes.ItemsSource = waarden
    ' A toon of 0 means no code to show. Selecting a found code fires the grid handler, which
    ' fills the form. Otherwise the form becomes a blank new code.
    Dim gekozen = If(toon <> 0, waarden.FirstOrDefault(Function(w) w.Waarde = toon), Nothing)
    If gekozen IsNot Nothing Then
      _codes.SelectedItem = gekozen
      _codes.ScrollIntoView(gekozen, Nothing)
    Else
      Nieuw(focus:=False)
    End If
  End Function

  ' — opslaan en verwijderen —

  Private Async Function BewaarAsync() As Task
    If _huidig Is Nothing OrElse _soort Is Nothing Then Return
    ' Waarde is copied from _huidig, so 0 sends a new code to BewaarAsync and any other number
    ' updates that code. Each text is trimmed and a null text becomes empty.
    Dim naam As New Codewaarde With {
      .Soort = _soort.Code, .Waarde = _huidig.Waarde, .Nederlands = If(_nl.Text, "").Trim(),
      .Frans = If(_fr.Text, "").Trim(), .Engels = If(_en.Text, "").Trim(),
      .Duits = If(_de.Text, "").Trim()}
    If naam.Nederlands = "" OrElse naam.Frans = "" Then
      _melding.Text = "Nederlands en Frans zijn verplicht (zoals in TALTENIX)."
      If naam.Nederlands = "" Then _nl.Focus() Else _fr.Focus()
      Return
    End If
    ' Duplicates are checked only against the codes now in the grid, skipping the code being
    ' edited (same Waarde), by a case-insensitive comparison of Nederlands. An answer other than
    ' index 1 ("Toch bewaren") cancels.
    Dim bestaand = If(TryCast(_codes.ItemsSource, List(Of Codewaarde)), New List(Of Codewaarde))
    Dim dubbel = bestaand.FirstOrDefault(Function(x) x.Waarde <> naam.Waarde AndAlso _
      x.Nederlands.Equals(naam.Nederlands, StringComparison.OrdinalIgnoreCase))
    If dubbel IsNot Nothing AndAlso
       Await Dialoog.VraagAsync(Me, "Bestaat al",
         VtF($"""{dubbel.Nederlands}"" staat al in deze lijst (nr {dubbel.Waarde}). Toch bewaren?"),
         {"Annuleren", "Toch bewaren"}) <> 1 Then Return
    ' Save is disabled while the call runs so a second click cannot start another save. ZetKnoppen
    ' at the end restores it from the permissions, also after a failure.
    _bewaar.IsEnabled = False
    Try
      Dim nieuw = naam.Waarde = 0
      ' The service returns the number of the saved code, so a new code can be reselected and
      ' reported by its number.
      Dim waarde = Await _diensten.Codes.BewaarAsync(naam)
      Dim keuze = _soort.Code
      ' Categories are reloaded first because their counts change, then the codes are reloaded
      ' with the saved one selected. If the category is no longer in _alle, First throws and the
      ' catch below reports it.
      Await LaadAsync(keuze)
      Await KiesSoortAsync(_alle.First(Function(x) x.Code = keuze), waarde)
      _melding.Text = If(nieuw, VtF($"Toegevoegd als nr {waarde}."), "Bewaard.")
    Catch ex As Exception
      _melding.Text = Vt("Bewaren lukte niet: ") & ex.Message
    End Try
    ZetKnoppen()
  End Function

  Private Async Function VerwijderAsync() As Task
    ' Only saved codes (Waarde other than 0) in a category can be deleted. An answer other than
    ' index 1 cancels.
    If _huidig Is Nothing OrElse _huidig.Waarde = 0 OrElse _soort Is Nothing Then Return
    If Await Dialoog.VraagAsync(Me, "Code verwijderen?",
         VtF($"""{_huidig.Nederlands}"" (nr {_huidig.Waarde}) uit {_soort.Naam} verwijderen? Documenten die deze code gebruiken, tonen dan geen omschrijving meer."),
         {"Annuleren", "Verwijderen"}) <> 1 Then Return
    Try
      Await _diensten.Codes.VerwijderAsync(_soort.Code, _huidig.Waarde)
      Dim keuze = _soort.Code
      Await LaadAsync(keuze)
      ' No code is passed to show, so after a delete the form falls back to a blank new code.
      Await KiesSoortAsync(_alle.First(Function(x) x.Code = keuze))
      _melding.Text = "Verwijderd."
    Catch ex As Exception
      _melding.Text = Vt("Verwijderen lukte niet: ") & ex.Message
    End Try
  End Function
End Class
