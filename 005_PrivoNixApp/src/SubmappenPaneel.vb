' An Avalonia panel that shows and edits the fixed subfolder list for one kind of document folder
' at a time, picked in a combo box. LaadAsync fetches the list from the company settings service
' and rebuilds the tree, and Rij builds one editable row per subfolder. Adding and removing call
' the service and then reload. Renaming only updates that row's own object. BestaandeAsync first
' calls the service with True to get counts, asks the user to confirm, and then repeats the call
' with False. The _mag flag, fixed at construction, switches off every editing control.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Beheer
Imports PrivoNix.Documenten

''' <summary>
''' Beheren van de vaste submappen per soort brondocument (Bedrijfsinstellingen).
''' Bestaande mappen krijgen ze <i>niet</i> vanzelf erbij, alleen via "Ook maken in de bestaande mappen".
''' </summary>
Public Class SubmappenPaneel
  Inherits UserControl

  Private ReadOnly _diensten As Diensten
  ''' <summary>
  ''' Edit permission, set once. It disables the edit controls, and ToevoegenAsync and the rename
  ''' handler check it again before calling the service.
  ''' </summary>
  Private ReadOnly _mag As Boolean
  Private ReadOnly _soort As New ComboBox With {.MinWidth = 220}
  Private ReadOnly _boom As New StackPanel With {.Spacing = 4}
  Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
  Private ReadOnly _nieuw As New TextBox With {.Watermark = "Naam van de nieuwe map, bv. 05 - Offertes", .MinWidth = 320}
  ''' <summary>
  ''' Raised by each LaadAsync call so that a result arriving after a newer load has started is
  ''' dropped. For example, switching kind twice quickly starts loads 1 and 2, and only load 2 fills
  ''' the tree.
  ''' </summary>
  Private _laadNr As Integer

  ''' <summary>
  ''' The combo items are built from this array in this order, so the selected index of _soort
  ''' points straight into it.
  ''' </summary>
  Private Shared ReadOnly Soorten As (Soort As Mapsoort, Naam As String)() = {
    (Mapsoort.Dossiers, "Dossiers"), (Mapsoort.Relaties, "Relaties"), (Mapsoort.Projecten, "Projecten"),
    (Mapsoort.Werkbonnen, "Werkbonnen"), (Mapsoort.Onderhoudscontracten, "Onderhoudscontracten"),
    (Mapsoort.Werknemers, "Werknemers"), (Mapsoort.Materieel, "Materieel")}

  Public Sub New(diensten As Diensten, mag As Boolean)
    _diensten = diensten
    _mag = mag
    _soort.ItemsSource = Soorten.Select(Function(s) s.Naam).ToList()
    _soort.SelectedIndex = 0
    ' Changing the kind reloads the tree. Soort reads the new selection.
    AddHandler _soort.SelectionChanged, Async Sub(s, e) Await LaadAsync()

    Dim toevoegen As New Button With {.Content = "+ Toevoegen", .IsEnabled = _mag}
    toevoegen.Classes.Add("Secondary")
    ' Parent id 0 adds a top-level subfolder, which matches how LaadAsync treats Ouder = 0 as a
    ' root.
    AddHandler toevoegen.Click, Async Sub(s, e) Await ToevoegenAsync(0, _nieuw.Text)
    AddHandler _nieuw.KeyDown, Async Sub(s, e) If e.Key = Key.Enter Then Await ToevoegenAsync(0, _nieuw.Text)
    _nieuw.IsEnabled = _mag
    Dim bestaande As New Button With {.Content = "Ook maken in de bestaande mappen…", .IsEnabled = _mag}
    bestaande.Classes.Add("Secondary")
    ToolTip.SetTip(bestaande, "De vaste submappen ook aanmaken in de mappen die er al zijn (elke map in de hoofdmap is één dossier, relatie, …). Je ziet eerst hoeveel.")
    AddHandler bestaande.Click, Async Sub(s, e) Await BestaandeAsync()

    Dim kies As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10}
    kies.Children.Add(Kaart.CreateTextBlock("Soort", "FieldLabel"))
    kies.Children.Add(_soort)
    Dim nieuw As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 10}
    nieuw.Children.Add(_nieuw)
    nieuw.Children.Add(toevoegen)
    nieuw.Children.Add(bestaande)

    Dim uitleg As TextBlock = Kaart.CreateTextBlock("Deze mappen komen in elke nieuwe map van een dossier, relatie, …: dezelfde lijst als in TALTENIX (dossierbrowser › Pad als standaard instellen). " &
      "Een map onder een andere zet je met + bij die map.", "Muted")
    uitleg.TextWrapping = Media.TextWrapping.Wrap
    _melding.TextWrapping = Media.TextWrapping.Wrap
    Dim lijn As New StackPanel With {.Spacing = 10}
    lijn.Children.Add(uitleg)
    lijn.Children.Add(kies)
    lijn.Children.Add(nieuw)
    lijn.Children.Add(_boom)
    lijn.Children.Add(_melding)
    Dim kaartje = Projectoverzicht.Kaartje("Vaste submappen", "Per soort de mappen die er altijd in komen.", lijn)
    kaartje.MaxWidth = 1000
    kaartje.HorizontalAlignment = HorizontalAlignment.Left
    kaartje.Margin = New Thickness(0, 0, 14, 20)
    Content = kaartje

    ' A constructor cannot await, so the first load is posted to the UI thread instead.
    Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
  End Sub

  Private ReadOnly Property Soort As Mapsoort
    Get
      ' Math.Max turns a SelectedIndex of -1 (nothing selected) into 0, so the first kind is used.
      Return Soorten(Math.Max(0, _soort.SelectedIndex)).Soort
    End Get
  End Property

  Private Function Rij(m As Submap, diepte As Integer) As Control
    ' Each level indents by 24 pixels, so a row at depth 2 starts at 48.
    Dim regel As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 6, .Margin = New Thickness(diepte * 24, 0, 0, 0)}
    regel.Children.Add(New TextBlock With {.Text = If(diepte = 0, "", "└"), .Width = 14, .VerticalAlignment = VerticalAlignment.Center})
    Dim naam As New TextBox With {.Text = m.Naam, .MinWidth = 300, .IsReadOnly = Not _mag}
    ' The rename is saved on leaving the box, and only when the trimmed text differs from the
    ' stored name. A failure puts the old name back. There is no reload, so the row's Submap gets
    ' the new name in place and later comparisons use it.
    AddHandler naam.LostFocus, Async Sub(s, e)
                                 If If(naam.Text, "").Trim() <> m.Naam AndAlso _mag Then
                                   Try
                                     Await _diensten.Bedrijfsinstellingen.SubmapHernoemenAsync(Soort, m.Id, naam.Text)
                                     _melding.Text = VtF($"Hernoemd naar ‘{naam.Text.Trim()}’. Bestaande mappen worden niet hernoemd.")
                                     m.Naam = naam.Text.Trim()
                                   Catch ex As Exception
                                     _melding.Text = Vt("Niet hernoemd: ") & ex.Message : naam.Text = m.Naam
                                   End Try
                                 End If
                               End Sub
    regel.Children.Add(naam)
    Dim plus As New Button With {.Content = "+", .IsEnabled = _mag}
    plus.Classes.Add("Secondary")
    ToolTip.SetTip(plus, "Een map onder deze (de naam uit het vak onderaan)")
    AddHandler plus.Click, Async Sub(s, e)
                             ' The + button uses the shared name box at the bottom. If that box is
                             ' empty, the user is told what to type and the box gets focus, and
                             ' nothing is added.
                             If If(_nieuw.Text, "").Trim() = "" Then
                               _melding.Text = VtF($"Typ eerst onderaan de naam van de map die onder ‘{m.Naam}’ moet komen, en klik dan op +.") : _nieuw.Focus() : Exit Sub
                             End If
                             Await ToevoegenAsync(m.Id, _nieuw.Text)
                           End Sub
    regel.Children.Add(plus)
    Dim weg As New Button With {.Content = "×", .IsEnabled = _mag}
    weg.Classes.Add("Secondary")
    ToolTip.SetTip(weg, "Uit de vaste submappen halen (met alles eronder). Bestaande mappen blijven staan.")
    AddHandler weg.Click, Async Sub(s, e)
                            ' Only answer index 1 (Weghalen) goes on to delete. Any other result
                            ' leaves everything as it was.
                            If Await Dialoog.VraagAsync(Me, "Vaste submap weghalen?",
                              VtF($"‘{m.Naam}’ en de mappen eronder komen niet meer in nieuwe mappen. Mappen die al bestaan, blijven staan."),
                              {"Annuleren", "Weghalen"}) <> 1 Then Exit Sub
                            Try
                              Await _diensten.Bedrijfsinstellingen.SubmapVerwijderenAsync(Soort, m.Id)
                              _melding.Text = VtF($"‘{m.Naam}’ weggehaald.")
                            Catch ex As Exception
                              _melding.Text = Vt("Niet weggehaald: ") & ex.Message
                            End Try
                            ' The reload runs after a failure too, so the tree always shows what
                            ' the service returns.
                            Await LaadAsync()
                          End Sub
    regel.Children.Add(weg)
    Return regel
  End Function

  Private Async Function LaadAsync() As Task
    _laadNr += 1
    Dim nr As Integer = _laadNr
    Dim lijst As List(Of Submap)
    Try
      lijst = Await _diensten.Bedrijfsinstellingen.SubmappenAsync(Soort)
    Catch ex As Exception
      ' A failed load that a newer load has already overtaken leaves the tree as it is.
      If nr <> _laadNr Then Exit Function
      _boom.Children.Clear() : _boom.Children.Add(Kaart.CreateTextBlock(Vt("Laden lukte niet: ") & ex.Message, "Muted"))
      Exit Function
    End Try
    If nr <> _laadNr Then Exit Function
    _boom.Children.Clear()
    ' Even with an empty list the method goes on, and the recursion then simply adds nothing.
    If lijst.Count = 0 Then _boom.Children.Add(Kaart.CreateTextBlock("Nog geen vaste submappen voor deze soort.", "Muted"))
    Dim ids = lijst.Select(Function(x) x.Id).ToHashSet()
    Dim toon As Action(Of Integer, Integer)
    toon = Sub(ouder, diepte)
             ' Roots are items whose Ouder is 0 or not in the list, so a subfolder whose parent is
             ' gone still shows at top level. Children are listed under their parent. Each level
             ' is sorted by name, ignoring case, using the current culture.
             For Each m In lijst.Where(Function(x) If(ouder = 0, x.Ouder = 0 OrElse Not ids.Contains(x.Ouder), x.Ouder = ouder)).OrderBy(Function(x) x.Naam, StringComparer.CurrentCultureIgnoreCase)
               ' Skips an item listed as its own parent, so it is not added again beneath itself.
               If m.Id = ouder Then Continue For
               _boom.Children.Add(Rij(m, diepte))
               ' Recursion stops at depth 10, so rows more than ten levels down are not listed.
               If diepte < 10 Then toon(m.Id, diepte + 1)
             Next
           End Sub
    toon(0, 0)
  End Function

  Private Async Function ToevoegenAsync(ouder As Integer, naam As String) As Task
    ' Returns without calling the service when editing is not allowed.
    If Not _mag Then Exit Function
    Try
      Await _diensten.Bedrijfsinstellingen.SubmapToevoegenAsync(Soort, naam, ouder)
      _melding.Text = VtF($"‘{naam.Trim()}’ toegevoegd. Komt in elke nieuwe map; voor de bestaande: Ook maken in de bestaande mappen.")
      ' The name box is cleared only on success, so a rejected name stays there to be corrected.
      _nieuw.Text = ""
    Catch ex As Exception
      _melding.Text = Vt("Niet toegevoegd: ") & ex.Message
    End Try
    Await LaadAsync()
  End Function

  Private Async Function BestaandeAsync() As Task
    _melding.Text = "Nakijken hoeveel mappen er zijn…"
    ' Going by the messages, Aantal is the number of folders, Toe the number of subfolders to add,
    ' and Maplijn the location named to the user.
    Dim info As (Aantal As Integer, Toe As Integer, Maplijn As String)
    Try
      info = Await _diensten.Bedrijfsinstellingen.OntbrekendeSubmappenAsync(Soort, True)
    Catch ex As Exception
      _melding.Text = ex.Message : Exit Function
    End Try
    ' If nothing is missing, the panel reports this and stops without asking.
    If info.Toe = 0 Then _melding.Text = VtF($"Alle {info.Aantal} mappen in {info.Maplijn} hebben de vaste submappen al.") : Exit Function
    If Await Dialoog.VraagAsync(Me, "Vaste submappen aanmaken?",
         VtF($"In {info.Maplijn} staan {info.Aantal} mappen. Er komen {info.Toe} submappen bij die er nog niet zijn. Er wordt niets verwijderd of hernoemd."),
         {"Annuleren", "Aanmaken"}) <> 1 Then _melding.Text = "" : Exit Function
    _melding.Text = "Bezig…"
    Try
      ' The second call, with False, creates the subfolders. Its own Toe and Aantal are what is
      ' reported, not the counts shown in the question.
      Dim klaar As (Aantal As Integer, Toe As Integer, Maplijn As String) = Await _diensten.Bedrijfsinstellingen.OntbrekendeSubmappenAsync(Soort, False)
      _melding.Text = VtF($"{klaar.Toe} submappen aangemaakt in {klaar.Aantal} mappen.")
    Catch ex As Exception
      _melding.Text = Vt("Niet (helemaal) gelukt: ") & ex.Message
    End Try
  End Function

End Class
