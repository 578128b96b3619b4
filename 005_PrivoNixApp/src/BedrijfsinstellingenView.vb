' Builds the company-settings screen: a tab control with one tab per option tab, plus fixed tabs
' for folders, documents, mail texts, layouts and extensions, each shown only when the user's
' rights allow it, and a search box that swaps the tabs for a result list. Option values are
' loaded once, asynchronously, into _waarden, and a copy is kept in _origineel. Every editor
' writes through Zet, and Gewijzigd diffs the two dictionaries to drive the unsaved-changes
' message. Saving checks that diff with Controleer, rewrites day/month dates, sends only the
' changed keys and then reloads both dictionaries. Fixed tabs are built once, on first selection,
' while option tabs are rebuilt on every selection so they show the current values.
Imports System.Text.RegularExpressions
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Platform.Storage
Imports Avalonia.Threading
Imports Avalonia.VisualTree
Imports PrivoNix.Beheer

Public Class BedrijfsinstellingenView
  Inherits UserControl

  Private ReadOnly _diensten As Diensten
  ''' <summary>
  ''' _magOpties controls the option tabs, the loading of values and searching among options;
  ''' _wijzigOpties only enables the editors and the save button, so a reader without it sees the
  ''' values but cannot change them.
  ''' </summary>
  Private ReadOnly _magOpties As Boolean
  Private ReadOnly _wijzigOpties As Boolean
  ''' <summary>
  ''' _magDocumenten adds the Documents, Mail texts and Layouts tabs; the Folders tab appears with
  ''' either this right or _magOpties.
  ''' </summary>
  Private ReadOnly _magDocumenten As Boolean

  Private ReadOnly _tabs As New TabControl With {.Padding = New Thickness(0, 10, 0, 0)}
  Private ReadOnly _zoek As New TextBox With {.Watermark = "Zoek een instelling…", .Width = 280, .VerticalAlignment = VerticalAlignment.Top}
  ''' <summary>
  ''' Shares grid row 1 with _tabs; Zoek toggles both visibilities so that only one of the two is
  ''' shown at a time.
  ''' </summary>
  Private ReadOnly _zoekInhoud As New ContentControl With {.IsVisible = False, .Margin = New Thickness(0, 10, 0, 0)}
  ''' <summary>
  ''' Holds the save button and the message; it is visible on option tabs, and during a search when
  ''' options may be read.
  ''' </summary>
  Private ReadOnly _onder As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 12, .Margin = New Thickness(0, 10, 0, 0)}
  Private ReadOnly _bewaar As New Button With {.Content = "Bewaren"}
  Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
  ''' <summary>
  ''' Being a key here is how the code tells an option tab apart from the fixed tabs; the value is
  ''' the tab name used to filter Bedrijfsopties.Alle.
  ''' </summary>
  Private ReadOnly _optieTabs As New Dictionary(Of TabItem, String)
  ''' <summary>
  ''' Nothing until LaadAsync succeeds; in that state OptiesInhoud shows a loading placeholder and
  ''' Gewijzigd returns an empty set.
  ''' </summary>
  Private _waarden As Dictionary(Of String, String)
  ''' <summary>
  ''' A separate dictionary made from the last loaded values, so edits written into _waarden can be
  ''' compared against it.
  ''' </summary>
  Private _origineel As Dictionary(Of String, String)
  Private _lijsten As Dictionary(Of String, List(Of Optiekeuze))
  ''' <summary>
  ''' Non-empty after a failed load; OptiesInhoud then shows this text instead of any options.
  ''' </summary>
  Private _laadFout As String = ""
  ''' <summary>
  ''' Each editor paired with the id of the checkbox option it depends on; the checkbox handler
  ''' enables or disables these, and OptiesInhoud prunes entries whose control is no longer in a
  ''' visual tree.
  ''' </summary>
  Private ReadOnly _afhankelijk As New List(Of (Control As Control, OptieId As String))

  ''' <summary>
  ''' startTab is compared with each tab's Dutch header through TabNaam; if nothing matches, the
  ''' first tab is selected.
  ''' </summary>
  Public Sub New(ByVal diensten As Diensten, Optional ByVal startTab As String = "")
    _diensten = diensten
    _magOpties = diensten.Mag(19, Aanmelding.Toegang.Raadplegen)
    _wijzigOpties = diensten.Mag(19, Aanmelding.Toegang.Wijzigen)
    _magDocumenten = diensten.Mag(21, Aanmelding.Toegang.Raadplegen)

    Dim kop As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(0, 0, 0, 4)}
    Dim titels As New StackPanel With {.Spacing = 4}
    titels.Children.Add(Kaart.CreateTextBlock("Bedrijfsinstellingen", "PageTitle"))
    titels.Children.Add(Kaart.CreateTextBlock("De opties van TALTENIX (Instellingen › Opties) en van de ERP, op dezelfde plaats bewaard: wat je hier wijzigt, geldt meteen ook in TALTENIX. ● = de ERP gebruikt het zelf ook.", "PageSubtitle"))
    kop.Children.Add(titels)
    Grid.SetColumn(_zoek, 1)
    kop.Children.Add(_zoek)

    If _magOpties Then
      For Each tabblad In Bedrijfsopties.Tabbladen
        Dim t As New TabItem With {.Header = tabblad, .FontSize = 14}
        _optieTabs(t) = tabblad
        _tabs.Items.Add(t)
      Next
    End If
    Dim tMappen As New TabItem With {.Header = "Mappen", .FontSize = 14}
    Dim tDocumenten As New TabItem With {.Header = "Documenten", .FontSize = 14}
    Dim tMail As New TabItem With {.Header = "E-mailteksten", .FontSize = 14}
    Dim tLayouts As New TabItem With {.Header = "Lay-outs", .FontSize = 14}
    Dim tExtensies As New TabItem With {.Header = "Extensies", .FontSize = 14}
    If _magOpties OrElse _magDocumenten Then
      _tabs.Items.Add(tMappen)
    End If
    If _magDocumenten Then
      _tabs.Items.Add(tDocumenten)
      _tabs.Items.Add(tMail)
      _tabs.Items.Add(tLayouts)
    End If
    If _magOpties Then
      _tabs.Items.Add(tExtensies)
    End If

    ' Option tabs get new content on every selection, so edits made elsewhere, such as in search
    ' results or after a save, show up; fixed tabs are built only while their Content is Nothing
    ' and then keep their own state.
    Dim herlaad = Sub()
                    Dim aktueel = TryCast(_tabs.SelectedItem, TabItem)
                    If aktueel Is Nothing Then
                      Return
                    End If
                    Dim tab As String = Nothing
                    If _optieTabs.TryGetValue(aktueel, tab) Then
                      aktueel.Content = OptiesInhoud(Bedrijfsopties.Alle.Where(Function(o) o.Tabblad = tab), tab, scroll:=True)
                    ElseIf aktueel.Content Is Nothing Then
                      If aktueel Is tMappen Then
                        aktueel.Content = Me.MappenInhoud()
                      End If
                      If aktueel Is tDocumenten Then
                        aktueel.Content = New DocumentenPaneel(_diensten)
                      End If
                      If aktueel Is tMail Then
                        aktueel.Content = New MailTekstenPaneel(_diensten)
                      End If
                      If aktueel Is tLayouts Then
                        aktueel.Content = Me.LayoutsVerwijzing()
                      End If
                      If aktueel Is tExtensies Then
                        aktueel.Content = New ExtensiesPaneel(_diensten)
                      End If
                    End If
                    _onder.IsVisible = _optieTabs.ContainsKey(aktueel)
                  End Sub
    AddHandler _tabs.SelectionChanged, Sub(s, e)
                                         ' SelectionChanged bubbles up from nested selectors such
                                         ' as combo boxes inside a tab; reacting only to the tab
                                         ' control's own event stops a combo-box change from
                                         ' rebuilding the tab under the user.
                                         If Not ReferenceEquals(e.Source, _tabs) Then
                                           Return
                                         End If
                                         herlaad()
                                       End Sub

    _bewaar.Classes.Add("Primary")
    _bewaar.IsEnabled = _wijzigOpties
    ' Await BewaarAsync itself disables the button while the save runs and restores it afterwards.
    AddHandler _bewaar.Click, Async Sub(s, e) Await BewaarAsync()
    _onder.Children.Add(_bewaar)
    _melding.VerticalAlignment = VerticalAlignment.Center
    _melding.TextWrapping = TextWrapping.Wrap
    _onder.Children.Add(_melding)

    If _magOpties AndAlso Not _wijzigOpties Then
      _melding.Text = "Enkel bekijken: je hebt in TALTENIX geen recht om de instellingen te wijzigen."
    End If

    AddHandler _zoek.TextChanged, Sub(s, e) Zoek()

    Dim blok As New Grid With {.RowDefinitions = New RowDefinitions("Auto,*,Auto")}
    blok.Children.Add(kop)
    Grid.SetRow(_tabs, 1)
    blok.Children.Add(_tabs)
    Grid.SetRow(_zoekInhoud, 1)
    blok.Children.Add(_zoekInhoud)
    Grid.SetRow(_onder, 2)
    blok.Children.Add(_onder)
    Content = blok

    Dim eerstTab = _tabs.Items.OfType(Of TabItem)().FirstOrDefault(Function(t) TabNaam(t) = startTab)
    _tabs.SelectedItem = If(eerstTab, _tabs.Items.OfType(Of TabItem)().FirstOrDefault())
    ' When Program.Schermafdruk is set and Program.OpenTab is a valid index above 0, that index
    ' overrides the start tab chosen above.
    If Program.Schermafdruk <> "" AndAlso Program.OpenTab > 0 AndAlso Program.OpenTab < _tabs.ItemCount Then
      _tabs.SelectedIndex = Program.OpenTab
    End If

    If _magOpties Then
      ' Loading is posted to the UI thread so the constructor returns first; until LaadAsync
      ' finishes, a selected option tab shows the loading placeholder, then herlaad rebuilds it
      ' and Zoek applies any text typed meanwhile. Without option rights no values are needed, so
      ' the tab is filled at once.
      Dispatcher.UIThread.Post(Async Sub()
                                 Await LaadAsync()
                                 herlaad()
                                 Zoek()
                               End Sub)
    Else
      herlaad()
    End If

  End Sub

  ''' <summary>
  ''' Returns the error text or a placeholder until values exist; otherwise builds one card per
  ''' group, grouped by "tab › group" when metTab is set for search results.
  ''' </summary>
  Private Function OptiesInhoud(ByVal opties As IEnumerable(Of Optie), Optional ByVal tab As String = "", Optional ByVal metTab As Boolean = False, Optional ByVal scroll As Boolean = True) As Control
    If _laadFout <> "" Then
      Return Kaart.CreateTextBlock(_laadFout, "Muted")
    ElseIf _waarden Is Nothing Then
      Return Kaart.Laden("Instellingen laden…")
    End If
    _afhankelijk.RemoveAll(Function(x) x.Control.GetVisualRoot() Is Nothing)
    Dim geheel As New StackPanel With {.Spacing = 14, .MaxWidth = 1000, .HorizontalAlignment = HorizontalAlignment.Left, .Margin = New Thickness(0, 0, 14, 20)}
    For Each groep In opties.GroupBy(Function(o) If(metTab, Vt(o.Tabblad) & " › " & Vt(o.Groep), o.Groep))
      Dim inhoud As New StackPanel With {.Spacing = 10}
      ' When every option in a group is stored in the database, the card gets one note that it
      ' applies to all companies; otherwise only those database options get the " (alle
      ' bedrijven)" suffix on their own label. For example, three database options give the note
      ' with no suffixes, while two company options plus one database option give the suffix on
      ' the third only.
      Dim alleBedrijven = groep.All(Function(o) o.Opslag = Optieopslag.Databank)
      For Each o In groep
        inhoud.Children.Add(Rij(o, Not alleBedrijven AndAlso o.Opslag = Optieopslag.Databank))
      Next
      Dim noot = If(alleBedrijven, "Geldt voor alle bedrijven van deze TALTENIX (systeemdatabase).", "")
      geheel.Children.Add(Projectoverzicht.Kaartje(groep.Key, noot, inhoud))
    Next
    ' Only the Bedrijfsgegevens tab gets the activities card; search results pass no tab, so they
    ' never include it.
    If tab = "Bedrijfsgegevens" Then
      geheel.Children.Add(New ActiviteitenKaart(_diensten, _wijzigOpties))
    End If
    ' Search results pass scroll False because Zoek wraps its whole result panel in a single
    ' ScrollViewer.
    If Not scroll Then
      Return geheel
    End If
    Return New ScrollViewer With {.Content = geheel}
  End Function

  Private Function Label(ByVal o As Optie, ByVal alleBedrijven As Boolean) As TextBlock
    Dim lb As TextBlock = Kaart.CreateTextBlock(If(o.InErp, "● ", "") & Vt(o.Titel) & If(alleBedrijven, Vt(" (alle bedrijven)"), ""), "FieldLabel")
    lb.VerticalAlignment = VerticalAlignment.Center
    lb.TextWrapping = TextWrapping.Wrap
    Return lb
  End Function

  ''' <summary>
  ''' Wraps an editor with its label and explanation; checkboxes carry their own title, so they get
  ''' no label column and their explanation is indented 28 instead of 260 to line up with the
  ''' checkbox text.
  ''' </summary>
  Private Function Rij(ByVal o As Optie, Optional ByVal alleBedrijven As Boolean = False) As Control
    Dim invoer = Me.Veld(o, alleBedrijven)
    ToolTip.SetTip(invoer, If(o.InErp, "Geldt in TALTENIX en in de ERP.", "Geldt in TALTENIX; de ERP gebruikt dit (nog) niet."))
    Dim ouder = Bedrijfsopties.Afhankelijk(o)
    ' A dependent option is enabled only when its parent's value is "1" and the user may edit;
    ' registering it in _afhankelijk lets later toggles of the parent update it.
    If ouder IsNot Nothing Then
      _afhankelijk.Add((invoer, ouder.Id))
      invoer.IsEnabled = _wijzigOpties AndAlso _waarden(ouder.Id) = "1"
    Else
      invoer.IsEnabled = _wijzigOpties
    End If
    Dim inhoud As Control
    If o.Soort = Optiesoort.Vinkje Then
      inhoud = invoer
    Else
      Dim k As New Grid With {.ColumnDefinitions = New ColumnDefinitions("260,*")}
      ' Indents dependent rows under their parent checkbox.
      If ouder IsNot Nothing Then
        k.Margin = New Thickness(28, 0, 0, 0)
      End If
      k.Children.Add(Label(o, alleBedrijven))
      Grid.SetColumn(invoer, 1)
      k.Children.Add(invoer)
      inhoud = k
    End If
    If o.Uitleg = "" Then
      Return inhoud
    End If
    Dim beide = New StackPanel With {.Spacing = 2}
    beide.Children.Add(inhoud)
    Dim uitleg = Kaart.CreateTextBlock(o.Uitleg, "Muted")
    uitleg.TextWrapping = TextWrapping.Wrap
    uitleg.Margin = New Thickness(If(o.Soort = Optiesoort.Vinkje, 28, 260), 0, 0, 0)
    beide.Children.Add(uitleg)
    Return beide
  End Function

  ''' <summary>
  ''' Builds the editor for one kind of option; every editor writes back through Zet on each change,
  ''' so _waarden follows what is on screen.
  ''' </summary>
  Private Function Veld(ByVal o As Optie, Optional ByVal alleBedrijven As Boolean = False) As Control
    ' A Nothing value is shown as empty text.
    Dim waarde = If(_waarden(o.Id), "")
    Select Case o.Soort
      Case Optiesoort.Vinkje
        Dim vinkje As New CheckBox With {.Content = If(o.InErp, "● ", "") & Vt(o.Titel) & If(alleBedrijven, Vt(" (alle bedrijven)"), ""), .IsChecked = (waarde = "1")}
        AddHandler vinkje.IsCheckedChanged, Sub(s, e)
                                          Zet(o, If(vinkje.IsChecked.GetValueOrDefault(), "1", "0"))
                                          ' Toggling a checkbox enables or disables every
                                          ' registered editor that depends on it.
                                          For Each x In _afhankelijk.Where(Function(p) p.OptieId = o.Id)
                                            x.Control.IsEnabled = _wijzigOpties AndAlso vinkje.IsChecked.GetValueOrDefault()
                                          Next
                                        End Sub
        Return vinkje
      Case Optiesoort.Keuzelijst
        Dim deLijst As List(Of Optiekeuze) = Nothing
        ' An unknown list name gives an empty combo box.
        If Not _lijsten.TryGetValue(o.Lijst, deLijst) Then
          deLijst = New List(Of Optiekeuze)
        End If
        ' The stored value is compared with each choice's Waarde as invariant text; with no match,
        ' nothing is selected.
        Dim keuzelijst As New ComboBox With {.ItemsSource = deLijst, .MinWidth = 320, .HorizontalAlignment = HorizontalAlignment.Left, .SelectedItem = deLijst.FirstOrDefault(Function(k) k.Waarde.ToString(Globalization.CultureInfo.InvariantCulture) = waarde)}
        AddHandler keuzelijst.SelectionChanged, Sub(s, e)
                                          Dim k = TryCast(keuzelijst.SelectedItem, Optiekeuze)
                                          If k IsNot Nothing Then
                                            Zet(o, k.Waarde.ToString(Globalization.CultureInfo.InvariantCulture))
                                          End If
                                        End Sub
        ' Only the VAT-code list gets a manage button next to it.
        If o.Lijst <> "BtwCode" Then
          Return keuzelijst
        End If
        Dim beheer As New Button With {.Content = "Beheren…", .Margin = New Thickness(8, 0, 0, 0), .VerticalAlignment = VerticalAlignment.Center}
        beheer.Classes.Add("Secondary")
        ToolTip.SetTip(beheer, "Btw-tarieven toevoegen, wijzigen of verwijderen (voor alle bedrijven).")
        AddHandler beheer.Click, Async Sub(s, e)
                                   Dim lijst As List(Of Optiekeuze) = Nothing
                                   If Not _lijsten.TryGetValue("Land", lijst) Then
                                     lijst = New List(Of Optiekeuze)
                                   End If
                                   Dim landid As Integer
                                   ' The country id comes from Systeem:country; if it is missing
                                   ' or not numeric, landid stays 0.
                                   Integer.TryParse(If(_waarden.GetValueOrDefault("Systeem:country"), ""), landid)
                                   ' The lists are reloaded only when the dialog returns True, and
                                   ' only BtwCode is replaced; the value is re-selected from
                                   ' _waarden so an unsaved choice survives. Replacing ItemsSource
                                   ' can clear the selection first, but the handler skips a
                                   ' Nothing item, so the stored value is not overwritten.
                                   If Await BtwTarievenPaneel.ToonAsync(Me, _diensten, lijst, landid) Then
                                     Try
                                       Dim nieuw = Await _diensten.Bedrijfsinstellingen.KeuzelijstenAsync()
                                       _lijsten("BtwCode") = nieuw("BtwCode")
                                       Dim huidig As String = If(_waarden(o.Id), "")
                                       keuzelijst.ItemsSource = _lijsten("BtwCode")
                                       keuzelijst.SelectedItem = _lijsten("BtwCode").FirstOrDefault(Function(k) k.Waarde.ToString(Globalization.CultureInfo.InvariantCulture) = huidig)
                                     Catch ex As Exception
                                       _melding.Text = Vt("Laden lukte niet: ") & ex.Message
                                     End Try
                                   End If
                                 End Sub
        Dim h As New StackPanel With {.Orientation = Orientation.Horizontal}
        h.Children.Add(keuzelijst)
        h.Children.Add(beheer)
        Return h
      Case Optiesoort.MeerdereRegels
        Dim vak As New TextBox With {.Text = waarde, .AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap, .MinHeight = 64}
        AddHandler vak.TextChanged, Sub(s, e) Zet(o, If(vak.Text, ""))
        Return vak
      Case Optiesoort.Getal, Optiesoort.Bedrag
        Dim lees = waarde
        Dim d As Double
        ' Stored numbers are invariant text shown in the current culture, as whole numbers for
        ' Getal and with up to four decimals for Bedrag; for example, a Bedrag "7.25" shows as
        ' "7,25" where the comma is the decimal mark. Text that does not parse is shown unchanged.
        If Double.TryParse(waarde, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then
          lees = d.ToString(If(o.Soort = Optiesoort.Getal, "0", "0.####"), Globalization.CultureInfo.CurrentCulture)
        End If
        Dim vak As New TextBox With {.Text = lees, .Width = 140, .HorizontalAlignment = HorizontalAlignment.Left, .TextAlignment = TextAlignment.Right}
        AddHandler vak.TextChanged, Sub(s, e)
                                     Dim ingetypt = If(vak.Text, "").Trim()
                                     ' Cleared input stores an empty value, not zero.
                                     If ingetypt = "" Then
                                       Zet(o, "")
                                       Return
                                     End If
                                     Dim dubbel As Double
                                     ' Both "." and "," are turned into the current decimal
                                     ' separator before parsing, so either counts as the decimal
                                     ' mark and "3.5" and "3,5" both store "3.5". Text that fails
                                     ' to parse is stored with a leading "?" so Controleer rejects
                                     ' it on save and can quote what was typed.
                                     If Double.TryParse(ingetypt.Replace(".", Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator).Replace(",", Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator), Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, dubbel) Then
                                       Zet(o, dubbel.ToString("0.####", Globalization.CultureInfo.InvariantCulture))
                                     Else
                                       Zet(o, "?" & ingetypt)
                                     End If
                                   End Sub
        Return vak
      Case Optiesoort.Mapnaam
        ' A MaxLength of 0 leaves the TextBox unlimited when the option sets no length.
        Dim vak As New TextBox With {.Text = waarde, .MaxLength = If(o.MaxLengte > 0, o.MaxLengte, 0)}
        AddHandler vak.TextChanged, Sub(s, e) Zet(o, If(vak.Text, "").Trim())
        Dim blader As New Button With {.Content = "…", .Margin = New Thickness(6, 0, 0, 0)}
        blader.Classes.Add("Secondary")
        AddHandler blader.Click, Async Sub(s, e)
                                   Dim ouder = TopLevel.GetTopLevel(Me)
                                   If ouder Is Nothing Then
                                     Return
                                   End If
                                   ' Setting vak.Text from the picker raises TextChanged, which
                                   ' stores the trimmed path through Zet.
                                   Dim gekozen = Await ouder.StorageProvider.OpenFolderPickerAsync(New FolderPickerOpenOptions With {.Title = Vt(o.Titel), .AllowMultiple = False})
                                   ' Gives Nothing when the picker is cancelled or the folder has
                                   ' no local path, and the text is then left as it was.
                                   Dim pad As String = gekozen?.FirstOrDefault()?.TryGetLocalPath()
                                   If Not String.IsNullOrEmpty(pad) Then
                                     vak.Text = pad
                                   End If
                                 End Sub
        Dim k As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
        k.Children.Add(vak)
        Grid.SetColumn(blader, 1)
        k.Children.Add(blader)
        Return k
      Case Else
        Dim vak As New TextBox With {.Text = waarde, .MaxLength = If(o.MaxLengte > 0, o.MaxLengte, 0)}
        ' Dates are typed as day/month; Controleer checks the form and BewaarAsync rewrites it.
        If o.Soort = Optiesoort.Datum Then
          vak.Width = 140
          vak.HorizontalAlignment = HorizontalAlignment.Left
          vak.Watermark = "dd/mm"
        End If
        AddHandler vak.TextChanged, Sub(s, e) Zet(o, If(vak.Text, ""))
        Return vak
    End Select
  End Function

  ''' <summary>
  ''' Recomputes the whole diff on every change to show the number of unsaved edits; changing two
  ''' fields shows "2 wijzigingen…", and typing one back to its original value lowers the count to
  ''' 1.
  ''' </summary>
  Private Sub Zet(ByVal o As Optie, ByVal waarde As String)
    _waarden(o.Id) = waarde
    Dim aantal = Gewijzigd().Count
    _melding.Text = If(aantal = 1, "1 wijziging, nog niet bewaard.", If(aantal = 0, "", VtF($"{aantal} wijzigingen, nog niet bewaard.")))
  End Sub

  ''' <summary>
  ''' Compares ordinally and treats Nothing and empty as equal; the result is a new dictionary, so
  ''' BewaarAsync can rewrite entries without touching _waarden.
  ''' </summary>
  Private Function Gewijzigd() As Dictionary(Of String, String)
    If _waarden Is Nothing Then
      Return New Dictionary(Of String, String)
    End If
    Return _waarden _
      .Where(Function(kv) Not [String].Equals(If(kv.Value, ""), If(_origineel(kv.Key), ""), StringComparison.Ordinal)) _
      .ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value)
  End Function

  ''' <summary>
  ''' Returns the first error message found, or an empty string when every check passes; keys that
  ''' are not a known option are skipped.
  ''' </summary>
  Private Function Controleer(ByVal w As Dictionary(Of String, String)) As String
    For Each kv In w
      Dim o = Bedrijfsopties.Zoek(kv.Key)
      If o Is Nothing Then
        Continue For
      End If
      If (o.Soort = Optiesoort.Bedrag OrElse o.Soort = Optiesoort.Getal) AndAlso If(kv.Value, "").StartsWith("?") Then
        Return VtF($"{Vt(o.Titel)}: '{kv.Value.Substring(1)}' is geen getal.")
      End If
      If o.Soort = Optiesoort.Datum AndAlso kv.Value.Trim() <> "" Then
        ' Accepts one or two digits for both day and month, with day at most 31 and month at most
        ' 12; "1/7" and "01/07" pass, while "32/1", "1/13" and "1-7" fail.
        Dim vorm = Regex.Match(kv.Value.Trim(), "^(\d{1,2})/(\d{1,2})$")
        If Not vorm.Success OrElse CInt(vorm.Groups(1).Value) > 31 OrElse CInt(vorm.Groups(2).Value) > 12 Then
          Return VtF($"{Vt(o.Titel)}: schrijf het als dag/maand, bv. 01/07.")
        End If
      End If
    Next
    ' This check reads the full current values, not the diff, so it applies even when only the QR
    ' checkbox changed and the name or bank account was already empty.
    If _waarden("Bedrijf:fl_invoice_printQRpaymentcode") = "1" AndAlso (If(_waarden("Bedrijf:name"), "").Trim() = "" OrElse If(_waarden("Bedrijf:bankrelation1"), "").Trim() = "") Then
      Return "Voor de QR-code op de factuur: vul eerst de naam van het bedrijf en bankrekening 1 in (Bedrijfsgegevens)."
    End If
    Return ""
  End Function

  ''' <summary>
  ''' On any failure _waarden goes back to Nothing and the message is kept in _laadFout; _origineel
  ''' is copied only after both reads succeed.
  ''' </summary>
  Private Async Function LaadAsync() As Task
    Try
      _waarden = Await _diensten.Bedrijfsinstellingen.LeesAsync()
      _lijsten = Await _diensten.Bedrijfsinstellingen.KeuzelijstenAsync()
      _origineel = New Dictionary(Of String, String)(_waarden)
    Catch ex As Exception
      _waarden = Nothing
      _laadFout = Vt("Laden lukte niet: ") & ex.Message
    End Try
  End Function

  Private Async Function BewaarAsync() As Task
    Dim delta = Gewijzigd()
    If delta.Count = 0 Then
      _melding.Text = "Er is niets gewijzigd."
      Return
    End If
    Dim fout = Controleer(delta)
    If fout <> "" Then
      _melding.Text = fout
      Return
    End If
    ' Loops over a copy of the keys because the loop writes into delta; dates already passed
    ' Controleer, so the match succeeds, and leading zeros are dropped, so "01/07" is saved as
    ' "1/7".
    For Each naam In delta.Keys.ToList()
      Dim o = Bedrijfsopties.Zoek(naam)
      If o IsNot Nothing AndAlso o.Soort = Optiesoort.Datum AndAlso delta(naam).Trim() <> "" Then
        Dim onderdelen = Regex.Match(delta(naam).Trim(), "^(\d{1,2})/(\d{1,2})$")
        delta(naam) = CInt(onderdelen.Groups(1).Value).ToString(Globalization.CultureInfo.InvariantCulture) & "/" & CInt(onderdelen.Groups(2).Value).ToString(Globalization.CultureInfo.InvariantCulture)
      End If
    Next
    ' Disabled while saving so a second click cannot send the same delta again; Finally restores
    ' the button to the user's edit right.
    _bewaar.IsEnabled = False
    Try
      Await _diensten.Bedrijfsinstellingen.BewaarAsync(delta)
      ' Values are read back rather than merged from the delta, so _origineel matches what is now
      ' stored and the change count returns to zero.
      _waarden = Await _diensten.Bedrijfsinstellingen.LeesAsync()
      _origineel = New Dictionary(Of String, String)(_waarden)
      _melding.Text = (If(delta.Count = 1, Vt("1 instelling bewaard."), VtF($"{delta.Count} instellingen bewaard.")) & Vt(" Geldt meteen, ook in TALTENIX (voor wie TALTENIX opnieuw opent)."))
    Catch ex As Exception
      _melding.Text = Vt("Niet bewaard: ") & ex.Message
    Finally
      _bewaar.IsEnabled = _wijzigOpties
    End Try
  End Function

  ''' <summary>
  ''' With fewer than two characters the tabs come back; the selected option tab is rebuilt only if
  ''' search results were showing, because edits made there changed _waarden.
  ''' </summary>
  Private Sub Zoek()
    Dim deZoektekst = If(_zoek.Text, "").Trim()
    If deZoektekst.Length < 2 Then
      _zoekInhoud.IsVisible = False
      _tabs.IsVisible = True
      Dim aktueel = TryCast(_tabs.SelectedItem, TabItem)
      _onder.IsVisible = aktueel IsNot Nothing AndAlso _optieTabs.ContainsKey(aktueel)
      Dim tabb As String = Nothing
      If aktueel IsNot Nothing AndAlso _optieTabs.TryGetValue(aktueel, tabb) AndAlso _zoekInhoud.Content IsNot Nothing Then
        aktueel.Content = OptiesInhoud(Bedrijfsopties.Alle.Where(Function(o) o.Tabblad = tabb), tabb, scroll:=True)
        _zoekInhoud.Content = Nothing
      End If
      Return
    End If
    ' Every typed word must occur in an option's combined raw and translated text, ignoring case;
    ' "btw fact" finds an option only if both fragments appear.
    Dim twee = deZoektekst.ToLowerInvariant().Split(" "c, StringSplitOptions.RemoveEmptyEntries)
    Dim bevat As Func(Of String, Boolean) = Function(s) twee.All(Function(w) s.ToLowerInvariant().Contains(w))
    Dim geheel = New StackPanel With {.Spacing = 14}
    If _magOpties Then
      Dim treffers As List(Of Optie) = Bedrijfsopties.Alle.Where(Function(o) bevat(o.Titel & " " & o.Groep & " " & o.Tabblad & " " & o.Uitleg & " " & Vt(o.Titel) & " " & Vt(o.Groep) & " " & Vt(o.Tabblad) & " " & Vt(o.Uitleg))).ToList()
      If treffers.Count > 0 Then
        geheel.Children.Add(OptiesInhoud(treffers, scroll:=False, metTab:=True))
      End If
    End If
    ' A fixed tab is suggested when any single word occurs in its keywords, and only if that tab
    ' exists for this user.
    Dim andere As List(Of (Tab As String, Sleutels As String)) = AndereTabs.Where(Function(tz) _tabs.Items.OfType(Of TabItem)().Any(Function(t) TabNaam(t) = tz.Tab) AndAlso twee.Any(Function(w) (tz.Tab & " " & tz.Sleutels & " " & Vt(tz.Tab) & " " & Vt(tz.Sleutels, "zoekwoorden")).ToLowerInvariant().Contains(w))).ToList()
    If andere.Count > 0 Then
      Dim sneltoegang = New WrapPanel()
      sneltoegang.Children.Add(New TextBlock With {.Text = "Ook op het tabblad: ", .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 0, 6, 0)})
      For Each tz In andere
        Dim knop = New Button With {.Content = Vt(tz.Tab) & " →", .Margin = New Thickness(0, 0, 8, 0)}
        knop.Classes.Add("Secondary")
        Dim naartab = tz.Tab
        AddHandler knop.Click, Sub(s, e)
                                 ' Clearing the search box triggers Zoek, which hides the results
                                 ' and shows the chosen tab.
                                 _tabs.SelectedItem = _tabs.Items.OfType(Of TabItem)().First(Function(t) TabNaam(t) = naartab)
                                 _zoek.Text = ""
                               End Sub
        sneltoegang.Children.Add(knop)
      Next
      ' The tab shortcuts go above the option results.
      geheel.Children.Insert(0, sneltoegang)
    End If
    If geheel.Children.Count = 0 Then
      geheel.Children.Add(Kaart.Leeg(VtF($"Geen instelling gevonden met ‘{deZoektekst}’."), "zoeken"))
    End If
    _zoekInhoud.Content = New ScrollViewer With {.Content = geheel}
    _zoekInhoud.IsVisible = True
    _tabs.IsVisible = False
    ' The save bar stays visible for option readers during a search because options can be edited
    ' in the results.
    _onder.IsVisible = _magOpties
  End Sub

  Private Function LayoutsVerwijzing() As Control
    Dim blok = New StackPanel With {.Spacing = 10, .MaxWidth = 720, .HorizontalAlignment = HorizontalAlignment.Left}
    Dim tekst = Kaart.CreateTextBlock("De eigen lay-outs staan in Beheer › Lay-outs: per documentsoort (factuur, leveringsbon, werkbon, verkoopofferte, orderbevestiging, werkvoorbereiding) de huisstijl, de velden, de kolommen en Crystal of eigen lay-out, en de etiketten van artikels.", "Muted")
    tekst.TextWrapping = TextWrapping.Wrap
    blok.Children.Add(tekst)
    Dim knop = New Button With {.Content = "Naar Lay-outs →"}
    knop.Classes.Add("Primary")
    AddHandler knop.Click, Sub(s, e)
                             ' If ToonModule is unset or returns Nothing for "Layouts", a new
                             ' LayoutsView is opened through Ga instead.
                             If _diensten.ToonModule?.Invoke("Layouts") Is Nothing Then
                               _diensten.Ga(New LayoutsView(_diensten, ""))
                             End If
                           End Sub
    blok.Children.Add(knop)
    Return Projectoverzicht.Kaartje("Lay-outs", "", blok)
  End Function

  ''' <summary>
  ''' Headers may be shown translated; reading the Dutch original through Vertaalhaak keeps tab
  ''' matching by name working in any language.
  ''' </summary>
  Private Shared Function TabNaam(ByVal t As TabItem) As String
    Return CStr(Vertaalhaak.Nederlands(t, HeaderedContentControl.HeaderProperty))
  End Function

  Private Function MappenInhoud() As Control
    ' The subfolder panel is editable with change rights under either of the two codes checked in
    ' the constructor.
    Dim schrijf = _diensten.Mag(19, Aanmelding.Toegang.Wijzigen) OrElse _diensten.Mag(21, Aanmelding.Toegang.Wijzigen)
    Dim geheel = New StackPanel With {.Spacing = 0}
    geheel.Children.Add(New MappenPaneel(_diensten, True))
    geheel.Children.Add(New SubmappenPaneel(_diensten, schrijf))
    Return New ScrollViewer With {.Content = geheel}
  End Function

  '* De kleine opzoektabel "welk woord staat op welk tabblad": voor wat niet op een
  '* instellingstabblad staat, maar op een eigen tabblad — mappen en bestanden bv.
  Private Shared ReadOnly AndereTabs As (Tab As String, Sleutels As String)() = {
    ("Mappen", "mappen hoofdmap submap submappen pad paden dossiermap archief onedrive sharepoint bewaren automatisch bestanden"),
    ("Documenten", "documenten lay-out layout rpt printer afdrukken crystal proef-pdf"),
    ("E-mailteksten", "e-mail mail tekst onderwerp cc bcc begeleidende"),
    ("Lay-outs", "lay-out layout factuur leveringsbon werkbon offerte huisstijl logo briefpapier kleur sjabloon etiket etiketten"),
    ("Extensies", "extensies hubspot token koppeling slack afstand afstanden km kilometer route openrouteservice openstreetmap vertrekadres kbo open data prospectie ondernemingen kruispuntbank")}

End Class
