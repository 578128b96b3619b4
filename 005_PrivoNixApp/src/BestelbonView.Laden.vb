' Loads a purchase order into the view and decides whether the user may leave it. Loading takes
' one of three paths: an existing order by number, a supplier choice when neither number nor
' supplier is set, or a new order for that supplier, optionally prefilled from a start project.
' Bouw then builds the screen, and _klaar is completed whatever the outcome.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Shapes
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Styling
Imports PrivoNix.Contract
Imports PrivoNix.Data
Imports PrivoNix.Afdrukken
Imports PrivoNix.Aankoop

Partial Public Class BestelbonView
    Inherits UserControl
    Implements ILaadbaar
    Implements IHerkenbaar

    Private Async Function LaadAsync() As Task
        Try
            _mag = _diensten.Mag(Aanmelding.TaltenixMenu.Bestelbonnen, Aanmelding.Toegang.Schrijven)

            ' Statuses and rights are fetched only on the first load and reused on later reloads.
            If _statussen Is Nothing Then _statussen = Await _diensten.Bestelbonnen.StatussenAsync()
            If _rechten Is Nothing Then _rechten = Await _diensten.Bestelbonnen.RechtenAsync()

            Dim bon As Bestelbon
            If _nummer <> "" Then
                bon = Await _diensten.Bestelbonnen.HaalAsync(_nummer)
                If bon Is Nothing Then
                    Content = Kaart.CreateTextBlock(VertaalFuncties.VtF($"Bestelbon {_nummer} bestaat niet (meer)."), "Muted")
                    Exit Function
                End If

            ElseIf _leverancierId = 0 Then
                KiesLeverancier()
                Exit Function

            Else
                bon = Await _diensten.Bestelbonnen.NieuwAsync(_leverancierId)
                If bon Is Nothing Then
                    Content = Kaart.CreateTextBlock("Deze leverancier bestaat niet (meer).", "Muted")
                    Exit Function
                End If

                If _startProject <> "" Then
                    bon.ProjectId = _startProject
                    ' Only the search result whose Id equals _startProject supplies the
                    ' description; no match leaves an empty string.
                    bon.Project = If((Await _diensten.Bestelbonnen.ZoekProjectenAsync(_startProject, 5, Nothing)).FirstOrDefault(Function(x) x.Id = _startProject)?.Omschrijving, "")
                    Dim adres = Await _diensten.Bestelbonnen.LeveradresAsync(_startProject)
                    If adres <> "" Then bon.Leveradres = adres
                End If
            End If

            _koppeling = Nothing
            _laatsteBevestiging = Nothing
            ' Failures here are swallowed so the order is still built, just without link or
            ' confirmation data.
            Try
                If bon.LeverancierId <> 0 Then
                    _koppeling = Await _diensten.Orderkoppeling.KoppelingAsync(bon.LeverancierId)
                End If
                If bon.Nummer <> "" Then
                    _laatsteBevestiging = (Await _diensten.Orderkoppeling.HistoriekAsync(bon.Nummer, 1)).FirstOrDefault
                End If
            Catch
            End Try

            Bouw(bon)

        Catch ex As Exception
            Content = Kaart.CreateTextBlock(VertaalFuncties.Vt("Laden mislukt: ") & ex.Message, "Muted")
        Finally
            ' Completing this in Finally releases anything awaiting _klaar, even when loading
            ' fails.
            _klaar.TrySetResult(True)
        End Try
    End Function

    Private Async Function MagWeggaanAsync() As Task(Of Boolean)
        ' Committing first makes a cell edit still open in the grid count towards _gewijzigd.
        _lijnen?.CommitEdit()

        If Not _gewijzigd Then Return True

        If _bewaar Is Nothing OrElse Not _bewaar.IsEnabled Then
            Dim r = Await Dialoog.VraagAsync(Me, "Niet bewaard", "Je wijzigingen aan deze bestelbon zijn nog niet bewaard.", {"Blijven", "Niet bewaren"})
            ' Leaving is allowed only on choice 1, "Niet bewaren".
            Return r = 1
        End If

        Dim keuze = Await Dialoog.VraagAsync(Me, "Wijzigingen bewaren?", "Deze bestelbon heeft wijzigingen die nog niet bewaard zijn.", {"Annuleren", "Niet bewaren", "Bewaren"})
        Select Case keuze
            ' Covers "Annuleren" and any result below zero; choice 1 falls through to True, and
            ' choice 2 leaves only if saving succeeds.
            Case <= 0
                Return False
            Case 2
                If Not Await BewaarAsync() Then Return False
        End Select

        Return True
    End Function
End Class
