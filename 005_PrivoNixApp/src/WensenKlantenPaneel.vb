' Lists the client companies of the wish service in a read-only grid and lets the user add a
' client with a key, replace a client's key, or revoke and reactivate it. Every action calls the
' service and then reloads through LaadAsync. LaadAsync rebuilds the rows and ends with Knoppen,
' so the selection-dependent buttons match the grid after each reload. A WensenFout is shown in
' _melding rather than thrown. LaadEenKeer is the entry point that loads at most once.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Wensen

Friend Class WensenKlantenPaneel
      Inherits UserControl

   ''' <summary>
   ''' Its Dienst.Wensen service supplies all client data and performs every change.
   ''' </summary>
   Private ReadOnly _v As WensenView
   Private ReadOnly _grid As New DataGrid() With {.AutoGenerateColumns = False, .IsReadOnly = True,
      .SelectionMode = DataGridSelectionMode.Single, .CanUserSortColumns = True}
   ''' <summary>
   ''' Shared status line: after a load it holds the count of active keys, after a failed call the
   ''' error explanation, and each later load overwrites it.
   ''' </summary>
   Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
   ''' <summary>
   ''' Both buttons start disabled until Knoppen sees a selected client that is not an example.
   ''' </summary>
   Private ReadOnly _sleutelKnop As New Button() With {.Content = "Nieuwe sleutel…", .IsEnabled = False}
   Private ReadOnly _actiefKnop As New Button() With {.Content = "Intrekken", .IsEnabled = False}
   ''' <summary>
   ''' Set before the first load so repeated LaadEenKeer calls start no further loads.
   ''' </summary>
   Private _geladen As Boolean

   Friend Sub New(ByVal v As WensenView)
      _v = v
      Dim nieuweKlant As New Button() With {.Content = "+  Klant en sleutel…"}
      nieuweKlant.Classes.Add("Primary")
      _sleutelKnop.Classes.Add("Secondary")
      _actiefKnop.Classes.Add("Secondary")
      AddHandler nieuweKlant.Click, Async Sub(s, e) Await NieuwAsync()
      AddHandler _sleutelKnop.Click, Async Sub(s, e) Await NieuweSleutelAsync()
      AddHandler _actiefKnop.Click, Async Sub(s, e) Await ActiefAsync()
      AddHandler _grid.SelectionChanged, Sub(s, e) Knoppen()

      _grid.Columns.Add(Kolom.Lang("Bedrijf", "Bedrijf", 200, Nothing, 2, False))
      _grid.Columns.Add(Kolom.Tekst("Contact", "Contact", 130, 0, Nothing))
      _grid.Columns.Add(Kolom.Tekst("Sleutel", "Sleutel", 90, 0, Nothing))
      _grid.Columns.Add(Kolom.Tekst("Rol", "Rol", 165, 0, Nothing))
      _grid.Columns.Add(Kolom.Tekst("Toestand", "Toestand", 95, 0, Nothing))
      _grid.Columns.Add(Kolom.Tekst("Wensen", "Wensen", 75, 0, Nothing))
      _grid.Columns.Add(Kolom.Tekst("Stemmen", "Stemmen", 80, 0, Nothing))
      _grid.Columns.Add(Kolom.Tekst("Laatst gebruikt", "LaatstGebruikt", 135, 0, "{0:dd/MM/yyyy HH:mm}"))

      Dim uitleg = Kaart.CreateTextBlock("Elk klantbedrijf krijgt een eigen sleutel. Taltenix bewaart enkel een vingerafdruk: " &
         "een sleutel is maar één keer te zien, bij het maken. Kwijt? Maak een nieuwe: de wensen en stemmen " &
         "van het bedrijf blijven. Ingetrokken = de sleutel werkt meteen niet meer.", "Muted")
      uitleg.TextWrapping = TextWrapping.Wrap
      Dim knoppenrij As New StackPanel() With {.Orientation = Orientation.Horizontal, .Spacing = 8}
      knoppenrij.Children.Add(nieuweKlant)
      knoppenrij.Children.Add(_sleutelKnop)
      knoppenrij.Children.Add(_actiefKnop)
      _melding.VerticalAlignment = VerticalAlignment.Center
      _melding.TextWrapping = TextWrapping.Wrap
      knoppenrij.Children.Add(_melding)

      Dim kop As New StackPanel() With {.Spacing = 8}
      kop.Margin = New Thickness(0, 10, 0, 10)
      kop.Children.Add(uitleg)
      kop.Children.Add(knoppenrij)

      Dim raster As New Grid() With {.RowDefinitions = New RowDefinitions("Auto,*")}
      raster.Children.Add(kop)
      Grid.SetRow(_grid, 1)
      raster.Children.Add(_grid)
      Content = raster
   End Sub

   Friend Sub LaadEenKeer()
      If Not _geladen Then
         _geladen = True
         ' Not awaited, so this returns while loading continues; LaadAsync catches WensenFout
         ' itself.
         LaadAsync()
      End If
   End Sub

   Private Function Gekozen() As WensKlant
      Dim r = TryCast(_grid.SelectedItem, WensKlantRij)
      ' Nothing when no row is selected or the selected item is not a WensKlantRij.
      Return If(r Is Nothing, Nothing, r.Klant)
   End Function

   Private Sub Knoppen()
      Dim k = Gekozen()
      _sleutelKnop.IsEnabled = k IsNot Nothing AndAlso Not k.Voorbeeld
      _actiefKnop.IsEnabled = k IsNot Nothing AndAlso Not k.Voorbeeld
      ' The label names the action the button would take: an inactive client gets "Terug actief",
      ' while an active client or no selection gets "Intrekken".
      _actiefKnop.Content = If(k IsNot Nothing AndAlso Not k.Actief, "Terug actief", "Intrekken")
   End Sub

   Private Async Function NieuwAsync() As Task
      Dim sleutel = Await WensenDialogen.NieuweKlantAsync(_v)
      ' Nothing means no client was created, so nothing is reloaded.
      If sleutel IsNot Nothing Then
         Await LaadAsync()
         ' Finds the new row by client id after the reload; if it is missing, the selection clears
         ' and the company name falls back to an empty string.
         Dim nieuweRij = TryCast(_grid.ItemsSource, List(Of WensKlantRij))?.FirstOrDefault(Function(r) r.Klant.Id = sleutel.KlantId)
         _grid.SelectedItem = nieuweRij
         Await WensenDialogen.ToonSleutelAsync(Me, If(nieuweRij?.Bedrijf, ""), sleutel.Sleutel)
      End If
   End Function

   Private Async Function NieuweSleutelAsync() As Task
      Dim k = Gekozen()
      If k Is Nothing Then Exit Function
      ' Any answer other than 1 stops before the service is called.
      If Await Dialoog.VraagAsync(Me, VtF($"Nieuwe sleutel voor {k.Bedrijf}?"),
         "De huidige sleutel werkt daarna niet meer: de klant moet de nieuwe invullen in Extensies. " &
         "Zijn wensen en stemmen blijven.", "Annuleren", "Nieuwe sleutel") <> 1 Then Exit Function
      Try
         Dim sl = Await _v.Dienst.Wensen.NieuweSleutelAsync(k.Id)
         ' Reloading before the key dialog opens lets the grid show the new state behind it.
         Await LaadAsync()
         Await WensenDialogen.ToonSleutelAsync(Me, k.Bedrijf, sl.Sleutel)
      Catch fout As WensenFout
         _melding.Text = WensenTeksten.Uitleg(fout)
      End Try
   End Function

   Private Async Function ActiefAsync() As Task
      Dim k = Gekozen()
      If k Is Nothing Then Exit Function
      ' Only revoking needs confirmation. When k.Actief is False, AndAlso skips the dialog and
      ' reactivation goes straight to the service.
      If k.Actief AndAlso
         Await Dialoog.VraagAsync(Me, VtF($"Sleutel van {k.Bedrijf} intrekken?"),
            "Niemand van dit bedrijf kan daarna nog wensen indienen of bekijken. Zijn wensen en stemmen blijven staan.",
            "Annuleren", "Intrekken") <> 1 Then Exit Function
      Try
         ' Sending the inverse of the current state lets one button toggle both ways.
         Await _v.Dienst.Wensen.KlantActiefAsync(k.Id, Not k.Actief)
         Await LaadAsync()
      Catch fout As WensenFout
         _melding.Text = WensenTeksten.Uitleg(fout)
      End Try
   End Function

   Private Async Function LaadAsync() As Task
      Try
         Dim klanten = Await _v.Dienst.Wensen.KlantenAsync()
         _grid.ItemsSource = klanten.Select(Function(k) New WensKlantRij() With {.Klant = k}).ToList()
         ' Counts only active clients that are neither examples nor Beheerder; for example, three
         ' clients with one revoked and one Beheerder give 1.
         _melding.Text = VtF($"{klanten.Where(Function(k) k.Actief AndAlso Not k.Voorbeeld AndAlso Not k.Beheerder).Count()} klant(en) met een actieve sleutel.")
      Catch fout As WensenFout
         _melding.Text = WensenTeksten.Uitleg(fout)
      End Try
      ' Runs after success and failure alike, so the buttons follow the new rows or the unchanged
      ' grid.
      Knoppen()
   End Function
End Class
