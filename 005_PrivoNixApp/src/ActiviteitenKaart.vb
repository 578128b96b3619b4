' Shows a card of company activities, each as an editable row with a name, a responsible person
' and a delete button, and sends every change straight to the Bedrijfsinstellingen service. The
' constructor builds the card and posts LaadAsync to the UI thread. LaadAsync fetches the users
' first and then the activities, and rebuilds the list sorted by name. Rij ties each row's
' controls to one Bedrijfsactiviteit object and queues that row's saves one after another. Load,
' save and delete errors all end up as text in the shared _melding line.
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Threading
Imports PrivoNix.Beheer

''' <summary>De bedrijfsactiviteiten, in het kaartje Bedrijfsinstellingen.</summary>
Public Class ActiviteitenKaart
    Inherits UserControl

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' When false, the add and delete buttons and the combo box are disabled, the name box is
    ''' read-only, and bewaarNu returns without saving.
    ''' </summary>
    Private ReadOnly _mag As Boolean
    Private ReadOnly _lijst As New StackPanel With {.Spacing = 6}
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    ''' <summary>De keuzes bij <c>verantwoordelijke</c>: de namen van de mensen.</summary>
    Private _gebruikers As List(Of Beheer.Optiekeuze)

    Public Sub New(ByVal diensten As Diensten, ByVal mag As Boolean)
        _diensten = diensten
        _mag = mag

        Dim nieuw As New Button With {.Content = "+ Activiteit", .IsEnabled = _mag,
                                      .HorizontalAlignment = HorizontalAlignment.Left}
        nieuw.Classes.Add("Secondary")
        ' A new row is not saved until it has a name, because bewaarNu skips blank names.
        AddHandler nieuw.Click, Sub(s, e) _lijst.Children.Add(Rij(New Beheer.Bedrijfsactiviteit))

        Dim inhoud As New StackPanel With {.Spacing = 10}
        inhoud.Children.Add(_lijst)
        inhoud.Children.Add(nieuw)
        inhoud.Children.Add(_melding)

        Content = Projectoverzicht.Kaartje("Bedrijfsactiviteit",
            "De activiteiten van het bedrijf, met wie erbij hoort. Wordt meteen bewaard.", inhoud)
        ' Rows added before loading finishes get no user choices, since _gebruikers is still
        ' Nothing then.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    Private Async Function LaadAsync() As Task
        Try
            _gebruikers = Await _diensten.Bedrijfsinstellingen.GebruikersAsync()
            Dim lijst = Await _diensten.Bedrijfsinstellingen.ActiviteitenAsync()
            ' The list is cleared only after both calls succeed, so a failed load leaves the
            ' existing rows in place.
            _lijst.Children.Clear()
            For Each x In lijst.OrderBy(Function(a) a.Activiteit, StringComparer.CurrentCultureIgnoreCase)
                _lijst.Children.Add(Rij(x))
            Next
            If lijst.Count = 0 Then _melding.Text = "Nog geen activiteiten."
        Catch ex As Exception
            _melding.Text = Vt("Laden lukte niet: ") & ex.Message
        End Try
    End Function

    ''' <summary>Eén regel: naam, verantwoordelijke en een knop om te verwijderen. Verlaat iemand
    '''  de naam of kiest iemand bij <c>verantwoordelijke</c>, dan bewaart de regel zich.</summary>
    Private Function Rij(ByVal activiteit As Beheer.Bedrijfsactiviteit) As Control

        Dim regel As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8}

        Dim naam As New TextBox With {.Text = activiteit.Activiteit, .Width = 340, .IsReadOnly = Not _mag,
                                      .Watermark = "bv. 01. Elektriciteit"}

        ' Geef de keuzelijst de beginkeuze mee.
        Dim verantwoordelijke As New ComboBox With {.ItemsSource = _gebruikers, .Width = 240,
                                                    .IsEnabled = _mag,
                                                    .SelectedItem = _gebruikers?.FirstOrDefault(Function(g) g.Waarde = activiteit.GebruikerId)}

        Dim vorige As Task = Task.CompletedTask
        Dim bewaarNu = Async Function()
            If Not _mag OrElse If(naam.Text, "").Trim = "" Then Exit Function
            Dim gekozen = TryCast(verantwoordelijke.SelectedItem, Beheer.Optiekeuze)
            ' A saved row (Id above 0) whose trimmed name and chosen user match the object is
            ' unchanged, so leaving an untouched name sends nothing. Choosing no user counts as
            ' GebruikerId 0.
            If activiteit.Id > 0 AndAlso naam.Text.Trim = activiteit.Activiteit AndAlso If(gekozen?.Waarde, 0) = activiteit.GebruikerId Then Exit Function
            Dim oudeNaam = activiteit.Activiteit
            Dim oudeGebruiker = activiteit.GebruikerId
            Try
                activiteit.Activiteit = naam.Text.Trim
                activiteit.GebruikerId = If(gekozen?.Waarde, 0)
                ' The returned Id is stored so that later saves of this row pass this check and
                ' carry that Id.
                activiteit.Id = Await _diensten.Bedrijfsinstellingen.BewaarActiviteitAsync(activiteit)
                _melding.Text = VtF($"‘{activiteit.Activiteit}’ bewaard.")
            Catch ex As Exception
                ' Restoring the old values makes the check above see a change again, so the next
                ' edit retries the save.
                activiteit.Activiteit = oudeNaam
                activiteit.GebruikerId = oudeGebruiker
                _melding.Text = Vt("Niet bewaard: ") & ex.Message
            End Try
        End Function
        ' Saves of one row run one after another, so a later save sees the Id of an earlier one.
        Dim bewaar = Function() As Task
                         ' Each save is chained after the previous one on the UI context. Unwrap
                         ' makes the returned task finish when the save itself does. For example,
                         ' typing a name and then picking a user fires two saves, and the second
                         ' starts only after the first has stored the Id.
                         vorige = vorige.ContinueWith(Function(t) bewaarNu(), TaskScheduler.FromCurrentSynchronizationContext()).Unwrap()
                         Return vorige
                     End Function
        AddHandler naam.LostFocus, Async Sub(s, e) Await bewaar()
        ' SelectedItem was set before this handler was added, so the starting choice triggers no
        ' save.
        AddHandler verantwoordelijke.SelectionChanged, Async Sub(s, e) Await bewaar()

        Dim weg As New Button With {.Content = "×", .IsEnabled = _mag}
        weg.Classes.Add("Secondary")
        AddHandler weg.Click, Async Sub(s, e)
            ' A row that was never saved is removed without asking and without calling the
            ' service.
            If activiteit.Id > 0 Then
                ' Any answer other than 1 cancels the delete.
                If Await Dialoog.VraagAsync(Me, "Activiteit verwijderen?",
                        VtF($"‘{activiteit.Activiteit}’ verdwijnt, ook in TALTENIX."),
                        "Annuleren", "Verwijderen") <> 1 Then Exit Sub
                Try
                    Await _diensten.Bedrijfsinstellingen.VerwijderActiviteitAsync(activiteit.Id)
                Catch ex As Exception
                    _melding.Text = Vt("Niet verwijderd: ") & ex.Message
                    Exit Sub
                End Try
            End If
            ' This is reached only after a successful delete or for an unsaved row.
            _lijst.Children.Remove(regel)
        End Sub

        regel.Children.Add(naam)
        regel.Children.Add(verantwoordelijke)
        regel.Children.Add(weg)
        Return regel
    End Function

End Class
