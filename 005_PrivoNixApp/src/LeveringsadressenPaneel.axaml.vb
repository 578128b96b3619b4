' A user control that lists one relation's delivery addresses in a grid and edits the selected
' address in an editor next to it. The constructor wires up the fields, the grid columns and the
' buttons. Selecting a row calls Toon, which fills the editor and remembers that address in
' _huidig. BewaarAsync builds a record from the fields plus the keys of _huidig and saves it
' through the services. It may first ask what to do with documents that carry the address, then
' reloads through LaadAsync, reselects the saved row and may start a background distance
' calculation.
Imports Avalonia.Controls
Imports Avalonia.Controls.ControlExtensions
Imports Avalonia.Controls.Primitives
Imports Avalonia.Markup.Xaml
Imports PrivoNix.Data
Imports PrivoNix.Relaties

Public Class LeveringsadressenPaneel
  Inherits UserControl

  Private ReadOnly _diensten As Diensten
  Private ReadOnly _relatieId As Integer
  Private ReadOnly _lijsten As RelatieKeuzelijsten
  Private ReadOnly _standaardLand As Integer
  Private ReadOnly _magWijzigen As Boolean
  ''' <summary>
  ''' The loaded list, also the grid's ItemsSource. When it is empty, a new address starts as the
  ''' standard one.
  ''' </summary>
  Private _lijst As New List(Of Leveringsadres)
  ''' <summary>
  ''' The address shown in the editor, or Nothing. BewaarAsync takes Volgnr, GewijzigdOp and
  ''' fallback Land, Taal and Afstand from it.
  ''' </summary>
  Private _huidig As Leveringsadres
  ''' <summary>
  ''' Exists only when services were passed, so every use checks for Nothing.
  ''' </summary>
  Private _afstand As AfstandVeld

  Public Property RelatieNaam As String = ""

  ''' <summary>
  ''' Carries the number of active addresses, not the total: 3 loaded with 1 inactive gives 2.
  ''' </summary>
  Public Event AantalGewijzigd(aantal As Integer)

  Public Sub New()
    ' Without services (Nothing, relation 0, land 1, read-only), the postcode link, the distance
    ' field and the km button are left out.
    Me.New(Nothing, 0, New RelatieKeuzelijsten(), 1, False)
  End Sub

  Public Sub New(diensten As Diensten, relatieId As Integer, lijsten As RelatieKeuzelijsten,
                 standaardLand As Integer, magWijzigen As Boolean)
    _diensten = diensten
    _relatieId = relatieId
    _lijsten = lijsten
    _standaardLand = standaardLand
    _magWijzigen = magWijzigen
    InitializeComponent()
    KoppelHoofdletters(Me, "TxtNaam", "TxtStraat", "TxtExtra")
    ContactLinks.MaakKlikbaar(FindControl(Of TextBox)(Me, "TxtTelefoon"), "telefoon")
    ContactLinks.MaakKlikbaar(FindControl(Of TextBox)(Me, "TxtEmail"), "mail")
    If _diensten IsNot Nothing Then PostcodeKoppeling.Koppel(_diensten.Relaties, Me, "TxtPostcode", "TxtGemeente", "CmbLand")
    If _diensten IsNot Nothing Then
      ' The lambda reads the fields when it is called, so the distance uses what is typed at that
      ' moment. The land code is "" when no Keuze is selected.
      _afstand = New AfstandVeld(_diensten, Function() Routes.Routeadres.Van(Velden.Lees(Me, "TxtStraat"), Velden.Lees(Me, "TxtPostcode"), Velden.Lees(Me, "TxtGemeente"),
          If(TryCast(FindControl(Of ComboBox)(Me, "CmbLand").SelectedItem, Keuze)?.Code, "")))
      FindControl(Of StackPanel)(Me, "KaartKnoppen").Children.Add(_afstand)
    End If

    Dim lijstGrid = FindControl(Of DataGrid)(Me, "Grid")
    lijstGrid.Columns.Add(Kolom.Lang("Naam", "Naam", 130, Nothing, 2, True))
    lijstGrid.Columns.Add(Kolom.Lang("Adres", "Adresregel", 150, Nothing, 3, True))
    lijstGrid.Columns.Add(Kolom.Rechts("Gebruikt", "AantalDocumenten", "{0:N0}", 90, False))
    ' This is the only path that shows an existing row; LaadAsync selects through SelectedItem so
    ' that this handler runs.
    AddHandler lijstGrid.SelectionChanged, Sub()
                                             Toon(TryCast(lijstGrid.SelectedItem, Leveringsadres))
                                           End Sub

    ' The checkbox state is passed to the service as the flag for which addresses to load.
    AddHandler FindControl(Of CheckBox)(Me, "ChkAlle").IsCheckedChanged,
      Async Sub() Await LaadAsync()

    Dim nieuwBtn = FindControl(Of Button)(Me, "BtnNieuw")
    nieuwBtn.IsVisible = _magWijzigen
    AddHandler nieuwBtn.Click, Sub()
                                 ' Clearing the selection shows nothing first; Toon(nieuw) then
                                 ' shows the blank address. Volgnr stays 0, which marks it as new.
                                 ' Taal falls back to 1 when there are no languages.
                                 lijstGrid.SelectedItem = Nothing
                                 Dim nieuw As New Leveringsadres() With {.RelatieId = _relatieId, .Land = _standaardLand,
                                                                         .Taal = If(_lijsten.Talen.FirstOrDefault()?.Waarde, 1), .IsStandaard = (_lijst.Count = 0)}
                                 Toon(nieuw)
                                 FindControl(Of TextBox)(Me, "TxtNaam").Focus()
                               End Sub

    AddHandler FindControl(Of Button)(Me, "BtnBewaar").Click,
      Async Sub() Await BewaarAsync(Nothing)

    Dim kmBtn = FindControl(Of Button)(Me, "BtnKm")
    kmBtn.IsVisible = _magWijzigen AndAlso (_diensten IsNot Nothing)
    AddHandler kmBtn.Click, Sub()
                              ' The id is copied so the closure can rebuild the relation fiche on
                              ' its "TabAdressen" tab when returning.
                              Dim id = _relatieId
                              _diensten.Ga(New AfstandenView(_diensten, {id}, If(RelatieNaam <> "", RelatieNaam, VtF($"Relatie {id}")),
                                 Function() New RelatieFicheView(_diensten, id, "", "TabAdressen")))
                            End Sub
  End Sub

  ''' <summary>Toon het leveringsadres 'a' in de editor (of niets als 'a' Nothing is).</summary>
  Private Sub Toon(a As Leveringsadres)
    ' An address with Volgnr 0 gets the header "Nieuw leveringsadres"; any earlier message is
    ' cleared.
    _huidig = a
    FindControl(Of Border)(Me, "Editor").IsVisible = (a IsNot Nothing)
    FindControl(Of TextBlock)(Me, "TxtLeeg").IsVisible = (a Is Nothing)
    FindControl(Of TextBlock)(Me, "TxtMelding").Text = ""
    If a Is Nothing Then Exit Sub
    FindControl(Of TextBlock)(Me, "TxtKop").Text = If(a.Volgnr = 0, "Nieuw leveringsadres", a.Naam)
    FindControl(Of TextBlock)(Me, "TxtGebruik").Text = If(a.AantalDocumenten > 0,
      VtF($"Staat op {a.AantalDocumenten} document(en). Wijzig je het adres, dan vraagt de app of die mee moeten veranderen."), "")
    Velden.Zet(Me, "TxtNaam", a.Naam)
    Velden.Zet(Me, "TxtTitel", a.Titel)
    Velden.Zet(Me, "TxtStraat", a.Straat)
    Velden.Zet(Me, "TxtExtra", a.Extra)
    Velden.Zet(Me, "TxtPostcode", a.Postcode)
    Velden.Zet(Me, "TxtGemeente", a.Gemeente)
    If _afstand IsNot Nothing Then _afstand.Km = a.Afstand
    Velden.Zet(Me, "TxtTelefoon", a.Telefoon)
    Velden.Zet(Me, "TxtEmail", a.Email)
    Velden.Zet(Me, "TxtOpmerking", a.Opmerking)
    Velden.Keuzes(Me, "CmbLand", _lijsten.Landen, a.Land)
    Velden.Keuzes(Me, "CmbTaal", _lijsten.Talen, a.Taal)
    Velden.Vink(Me, "ChkStandaard", a.IsStandaard)
    Velden.Vink(Me, "ChkActief", a.IsActief)
    Velden.Vink(Me, "ChkGeblokkeerd", a.Geblokkeerd)
    FindControl(Of Button)(Me, "BtnBewaar").IsVisible = _magWijzigen
  End Sub

  ''' <summary>
  ''' kies is the Volgnr to reselect; when it is 0 or not found, the first row is chosen, and an
  ''' empty list hides the editor.
  ''' </summary>
  Public Async Function LaadAsync(Optional kies As Integer = 0) As Task
    Dim allesMee = Velden.Gevinkt(Me, "ChkAlle")
    _lijst = Await _diensten.RelatieDetails.LeveringsadressenAsync(_relatieId, allesMee)
    Dim lijstGrid = FindControl(Of DataGrid)(Me, "Grid")
    lijstGrid.ItemsSource = _lijst
    FindControl(Of TextBlock)(Me, "TxtAantal").Text = If(_lijst.Count = 0, "Nog geen leveringsadressen.",
                                                         VtF($"{_lijst.Count} leveringsadressen"))
    RaiseEvent AantalGewijzigd(_lijst.Where(Function(l) l.IsActief).Count)
    Dim teSelecteren = _lijst.FirstOrDefault(Function(l) l.Volgnr = kies)
    If teSelecteren Is Nothing Then teSelecteren = _lijst.FirstOrDefault()
    If teSelecteren IsNot Nothing Then lijstGrid.SelectedItem = teSelecteren Else Toon(Nothing)
  End Function

  Private Async Function BewaarAsync(documenten As AdresOpDocumenten) As Task
    ' A fresh record is built instead of changing _huidig, so the old values stay available for
    ' comparison after saving. The combo boxes fall back to the current Land and Taal when nothing
    ' is chosen.
    Dim r As New Leveringsadres() With {.RelatieId = _relatieId, .Volgnr = _huidig.Volgnr, .GewijzigdOp = _huidig.GewijzigdOp,
                                        .Naam = Velden.Lees(Me, "TxtNaam"), .Titel = Velden.Lees(Me, "TxtTitel"),
                                        .Straat = Velden.Lees(Me, "TxtStraat"), .Extra = Velden.Lees(Me, "TxtExtra"),
                                        .Postcode = Velden.Lees(Me, "TxtPostcode"), .Gemeente = Velden.Lees(Me, "TxtGemeente"),
                                        .Land = Velden.Gekozen(Me, "CmbLand", _huidig.Land), .Taal = Velden.Gekozen(Me, "CmbTaal", _huidig.Taal)}
    r.Afstand = If(_afstand Is Nothing, _huidig.Afstand, _afstand.Km)
    r.Telefoon = Velden.Lees(Me, "TxtTelefoon") : r.Email = Velden.Lees(Me, "TxtEmail") : r.Opmerking = Velden.Lees(Me, "TxtOpmerking")
    r.IsStandaard = Velden.Gevinkt(Me, "ChkStandaard") : r.IsActief = Velden.Gevinkt(Me, "ChkActief") : r.Geblokkeerd = Velden.Gevinkt(Me, "ChkGeblokkeerd")
    Try
      Dim d = Await _diensten.RelatieDetails.BewaarLeveringsadresAsync(r, documenten)
      ' The dialog returns the button index: 1 saves as a new address, 2 changes the documents
      ' too, and anything else ends without saving. Each choice reruns this whole flow.
      If d.VraagDocumenten Then
        Dim keus = Await Dialoog.VraagAsync(Me, VtF($"Dit adres staat op {d.AantalDocumenten} document(en)"),
          "Wil je het adres ook op die documenten aanpassen (bv. een tikfout verbeteren)? Of gaat het om een andere plaats, en bewaar je het als nieuw leveringsadres zodat de documenten blijven zoals ze zijn?",
          {"Annuleren", "Bewaar als nieuw adres", "Ook op de documenten aanpassen"})
        If keus = 1 Then Await BewaarAsync(AdresOpDocumenten.NieuwAdres) : Exit Function
        If keus = 2 Then Await BewaarAsync(AdresOpDocumenten.AanpassenOpDocumenten)
        Exit Function
      End If
      ' On a service error the editor keeps the entered values.
      If d.Fout <> "" Then FindControl(Of TextBlock)(Me, "TxtMelding").Text = d.Fout : Exit Function
      ' Captured before LaadAsync, because reselecting calls Toon and replaces _huidig.
      Dim ouderAdres = _huidig ' het adres vóór de bewaring
      Await LaadAsync(d.Volgnr)
      FindControl(Of TextBlock)(Me, "TxtMelding").Text = (Vt("Bewaard. ") & d.Melding).Trim()
      ' Straat/postcode/gemeente/land veranderd → de afstand naar dat adres is vervallen.
      Dim krijgtNieuweAfstand = (ouderAdres.Volgnr = 0 OrElse documenten = AdresOpDocumenten.NieuwAdres OrElse
                                 ouderAdres.Straat <> r.Straat OrElse ouderAdres.Postcode <> r.Postcode OrElse
                                 ouderAdres.Gemeente <> r.Gemeente OrElse ouderAdres.Land <> r.Land)
      Dim nieuw = _lijst.FirstOrDefault(Function(a) a.Volgnr = d.Volgnr)
      ' A recalculation happens only when the location changed and the user left km as it was
      ' (Nothing counts as 0). For example, with an old value of 12 and a changed street, a field
      ' still at 12 is recalculated, but a typed 15 is kept.
      If krijgtNieuweAfstand AndAlso nieuw IsNot Nothing Then
        If r.Afstand.GetValueOrDefault() = ouderAdres.Afstand.GetValueOrDefault() Then
          ' The callback overwrites the editor only if the same address is still open and its km
          ' still equals oudeKm, so a value typed in the meantime survives. The list row gets any
          ' computed km.
          Dim volgnr = d.Volgnr, oudeKm = nieuw.Afstand.GetValueOrDefault()
          Afstandberekening.VanzelfBerekenen(_diensten, Routes.Routeadres.Van(nieuw.Straat, nieuw.Postcode, nieuw.Gemeente,
              If(TryCast(FindControl(Of ComboBox)(Me, "CmbLand").SelectedItem, Keuze)?.Code, "")), _relatieId, volgnr, oudeKm,
            Sub(km, tekst)
              If km.HasValue Then nieuw.Afstand = km
              If _huidig IsNot Nothing AndAlso _huidig.Volgnr = volgnr AndAlso _afstand IsNot Nothing Then
                If km.HasValue Then
                  If _afstand.Km.GetValueOrDefault() = oudeKm Then _afstand.Km = km
                End If
                _afstand.ToonMelding(tekst)
              End If
            End Sub)
        End If
      End If
    Catch ex As Exception
      ' Failures from the save, the dialog or the reload all end up here as a message.
      FindControl(Of TextBlock)(Me, "TxtMelding").Text = Vt("Bewaren lukte niet: ") & ex.Message
    End Try
  End Function

  Private Sub InitializeComponent()
    AvaloniaXamlLoader.Load(Me)
  End Sub

  ''' <summary>
  ''' Looks up a named control in the control's name scope.
  ''' </summary>
  Private Shared Function FindControl(Of T As Control)(scherm As Control, naam As String) As T
    Return scherm.FindControl(Of T)(naam)
  End Function
End Class
