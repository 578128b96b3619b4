' Loads a project's fiche, its status and employee choices and the server-side TALTENIX result,
' then builds the view, edits the budget in a dialog and saves the edited fields. LaadAsync starts
' all three requests before awaiting any of them and keeps the results in the shared fields
' _fiche, _keuzes and _resultaat. VulResultaat awaits the pending _resultaat task later, so that
' task must already be set by LaadAsync or BewarenAsync. Both save paths reload the fiche from the
' server, set _gewijzigd and call Bouw to rebuild the screen.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.ApplicationLifetimes
Imports Avalonia.Controls.Templates
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.LogicalTree
Imports Avalonia.Media
Imports Avalonia.Threading
Imports Avalonia.VisualTree
Imports PrivoNix.Aanmelding
Imports PrivoNix.Afdrukken
Imports PrivoNix.Contract
Imports PrivoNix.Projecten
Partial Public Class ProjectFicheView
    Inherits UserControl

    ''' <summary>Selecteert het gevraagde tabblad.</summary>
    Private Sub ToonTab(titel As String)
        ' Only the first TabControl in the visual tree is searched, and only tabs whose header is
        ' a plain string equal to titel can match. Tabs with control headers are never selected,
        ' and when nothing matches the current selection stays.
        Dim tabs = Me.GetVisualDescendants().OfType(Of TabControl)().FirstOrDefault()
        Dim tab = tabs?.Items.OfType(Of TabItem)().FirstOrDefault(Function(t) TypeOf t.Header Is String AndAlso DirectCast(t.Header, String) = titel)
        If tab IsNot Nothing Then tabs.SelectedItem = tab
    End Sub

    Private Function AsControl() As Control
        Return Me
    End Function

    Private Async Function LaadAsync() As Task
        Try
            ' The requests start without being awaited, so they run at the same time. _resultaat
            ' is kept as an unawaited task for VulResultaat.
            Dim ficheTaak = _diensten.Projecten.HaalAsync(_id)
            ' De keuzen (medewerkers en statussen) bewaren we, zodat Bewaren er de ids in kan opzoeken.
            Dim keuzesTaak = _diensten.Projecten.KeuzesAsync()
            ' TALTENIX's eigen resultaat (spProjectTotals) vragen we mee, ter vergelijking.
            _resultaat = _diensten.Projecten.TaltenixResultaatAsync(_id)
            _fiche = Await ficheTaak
            _keuzes = Await keuzesTaak
            If _fiche Is Nothing Then
                ' When the project is missing, the whole content becomes a message and Bouw is not
                ' called.
                Content = Kaart.CreateTextBlock(VertaalFuncties.VtF($"Project {_id} bestaat niet (meer)."), "Muted")
            Else
                Bouw()
            End If
        Catch ex As Exception
            Content = Kaart.CreateTextBlock(VertaalFuncties.Vt("Laden mislukt: ") & ex.Message, "Muted")
        Finally
            ' Because this is in Finally, anything waiting on _klaar is released on success, on a
            ' missing project and on an exception. TrySetResult does not throw if the task was
            ' already completed.
            _klaar.TrySetResult(True)
        End Try
    End Function

    ''' <summary>
    ''' Any exception is swallowed, so a failed or empty result leaves plek unchanged. Rows are also
    ''' stored on _fiche, where Resultaattabel reads them.
    ''' </summary>
    Private Async Sub VulResultaat(plek As ContentControl)
        Try
            ' TALTENIX's eigen resultaat (Inlichtingen, spProjectTotals), ter vergelijking.
            Dim resultaat = If(_resultaat Is Nothing, Nothing, Await _resultaat)
            If resultaat IsNot Nothing AndAlso resultaat.Count > 0 Then
                _fiche.Resultaat = resultaat
                plek.Content = Projectoverzicht.Kaartje("TALTENIX's resultaat (ter vergelijking)",
                                                          "Zoals TALTENIX het toont (Inlichtingen, spProjectTotals): offerte en bijkomend tegenover de geboekte kost. Zonder besteld of nog te maken, dus niet de verwachte eindmarge.",
                                                          Resultaattabel())
            End If
        Catch
        End Try
    End Sub

    ' BUDGET ---------------------------------------------------------------------------------------------
    ''' <summary>Opent het budget in een uitklapvenster en bewaart het eenmaal ingevuld is.</summary>
    Private Async Function BudgetAsync() As Task
        Dim budget As ProjectBudget
        Try
            ' When the service returns Nothing, a new ProjectBudget gives the fields an empty
            ' form. A load failure is reported on the screen's _melding and no dialog opens.
            budget = If(Await _diensten.Projecten.BudgetAsync(_id), New ProjectBudget)
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Budget laden lukte niet: ") & ex.Message
            Return
        End Try
        Dim velden = ProjectBudgetVelden.Maak(budget, True)

        ' This message sits inside the dialog, separate from _melding, so input errors show while
        ' the dialog stays open.
        Dim melding = Kaart.CreateTextBlock("", "Muted")
        melding.Foreground = Brushes.IndianRed

        Dim stapel As New StackPanel With {.Spacing = 8, .Width = 700}
        ' Bij een offerte dient dit budget enkel om de bestelbonnen na te kijken.
        If _fiche.Kort.HeeftOfferte Then
            Dim toelichting As TextBlock = Kaart.CreateTextBlock("Dit project heeft een offerte: de analyse gebruikt het budget van de offerte. Dit budget dient dan enkel om bestelbonnen na te kijken (zoals TALTENIX).", "Muted")
            toelichting.TextWrapping = TextWrapping.Wrap
            stapel.Children.Add(toelichting)
        End If
        stapel.Children.Add(velden.Paneel)
        stapel.Children.Add(melding)

' Retries jump back here and reshow the same stapel, so what the user typed stays in the fields.
' Only answer 1 (Bewaren) continues; any other answer returns without saving.
Lus:
        Dim antwoord = Await Dialoog.ToonAsync(Me, "Budget van het project", stapel, 760, "Annuleren", "Bewaren")
        If antwoord <> 1 Then Return
        Dim nieuw = velden.Lees.Invoke()
        ' Lees yields Nothing when a field is not numeric.
        If nieuw Is Nothing Then
            melding.Text = "Het budget moet uit getallen bestaan."
            GoTo Lus
        End If

        Dim fout = Await _diensten.Projecten.BewaarBudgetAsync(_id, nieuw)
        ' An empty string means the budget was saved. Any other text is an error message shown in
        ' the dialog before it reopens.
        Select Case fout
            Case ""
                _gewijzigd = True
                _fiche = Await _diensten.Projecten.HaalAsync(_id)
                Bouw()
                _melding.Text = VertaalFuncties.VtF($"Budget bewaard om {Date.Now:HH:mm}. De analyse is herrekend.")
            Case Else
                melding.Text = VertaalFuncties.Vt(fout)
                GoTo Lus
        End Select
    End Function

    ''' <summary>Bewaart de gewijzigde velden en herlaadt daarna de fiche.</summary>
    Private Async Function BewarenAsync() As Task
        ' Disabling the button first stops a second click from starting a parallel save, and a
        ' disabled button makes this return at once.
        If _fiche Is Nothing OrElse Not _bewaar.IsEnabled Then Return
        _bewaar.IsEnabled = False
        Try
            ' De keuzen zijn rijen (id, naam); we bewaren enkel de ids.
            Dim statusIds As New List(Of Integer) From {0}
            ' Index 0 holds id 0, and index n holds the (n-1)th choice, so each combo box must
            ' list one leading entry before the choices, in the same order. For example, statuses
            ' (5,…),(7,…) give [0,5,7], so SelectedIndex 2 stores 7. Math.Max turns -1 (no
            ' selection) into id 0.
            statusIds.AddRange(_keuzes.Statussen.Select(Function(x) x.Item1))
            Dim medewerkerIds As New List(Of Integer) From {0}
            medewerkerIds.AddRange(_keuzes.Medewerkers.Select(Function(x) x.Item1))
            Dim wijziging As New ProjectWijziging With {
                .Id = _id,
                .StatusCode = statusIds(Math.Max(0, _status.SelectedIndex)),
                .ProjectleiderId = medewerkerIds(Math.Max(0, _leider.SelectedIndex)),
                .WerfleiderId = medewerkerIds(Math.Max(0, _werfleider.SelectedIndex))
            }
            ' De getalvelden zijn Decimal? in de schermvelden; ze worden als Double bewaard.
            wijziging.PctLeider = Convert.ToDouble(_pct.Value.GetValueOrDefault())
            wijziging.UrenLeider = Convert.ToDouble(_uren.Value.GetValueOrDefault())
            wijziging.BedrijfskostPerUur = Convert.ToDouble(_werking.Value.GetValueOrDefault())

            ' Enkel een gewijzigde afstand bewaren we mee.
            Dim afstand = _afstand?.Km
            ' Afstand stays unset when there is no distance field, when it is empty or when it is
            ' unchanged, so only an edited distance is sent.
            If afstand.HasValue AndAlso afstand.Value <> _fiche.Afstand Then
                wijziging.Afstand = afstand
            End If

            Dim fout = Await _diensten.Projecten.BewaarAsync(wijziging)
            ' On success, _resultaat is replaced with a new task before Bouw runs, so VulResultaat
            ' awaits the recalculated figures instead of the old ones.
            If fout = "" Then
                _gewijzigd = True
                ' Het resultaat wordt op de server berekend: opnieuw ophalen.
                _resultaat = _diensten.Projecten.TaltenixResultaatAsync(_id)
                ' We herladen de fiche vanuit de server, zodat we zien wat er werkelijk bewaard is.
                _fiche = Await _diensten.Projecten.HaalAsync(_id)
                Bouw()
                _melding.Text = VertaalFuncties.VtF($"Bewaard om {Date.Now:HH:mm}. De analyse is herrekend.")
            Else
                _melding.Text = VertaalFuncties.Vt("Niet bewaard: ") & VertaalFuncties.Vt(fout)
            End If
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Niet bewaard: ") & ex.Message
        Finally
            ' The button is re-enabled from the permission check rather than set to True, so a
            ' user without change rights keeps a disabled button after any outcome.
            If _bewaar IsNot Nothing Then _bewaar.IsEnabled = _diensten.Mag(38, Toegang.Wijzigen)
        End Try
    End Function

End Class
