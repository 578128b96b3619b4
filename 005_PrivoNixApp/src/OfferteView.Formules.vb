' Handles deleting and saving quote formulas, then reloads Formulas and rebinds FormulaList so the
' list matches the stored state. Results and exception messages go to ErrorText. SelectedFormulaId
' is shared state: saving sends it as the Id and keeps the returned Id, while deleting resets it
' to 0. The filter classes each hold one value so their methods can serve as predicates.
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports PrivoNix.Relaties
Imports PrivoNix.Offertes

Partial Public Class OfferteView
    Inherits UserControl

    Partial Friend NotInheritable Class FormulaActions

        Friend Async Sub OnDeleteFormulaClicked(sender As Object, e As RoutedEventArgs)
            Dim f = TryCast(FormulaList.SelectedItem, OfferteFormule)
            If f Is Nothing Then
                ErrorText.Text = "Kies eerst een formule in de lijst."
                Return
            End If

            ' Only a dialog result of 1, the second button, continues; cancelling or closing the
            ' dialog returns without deleting.
            If Not Await Dialoog.VraagAsync(View.Vanaf, "Formule verwijderen?",
                                            VtF($"""{f.Formule}"" verwijderen? Ze verdwijnt ook in TALTENIX."),
                                            {"Annuleren", "Verwijderen"}) = 1 Then Return

            Try
                Await View._diensten.Offertes.VerwijderFormuleAsync(f.Id)
                Formulas = Await View._diensten.Offertes.FormulesAsync()
                FormulaList.ItemsSource = Formulas
                ' Resetting to 0 stops a later save from sending the deleted formula's Id.
                SelectedFormulaId = 0
                ErrorText.Text = "Verwijderd."
            Catch ex As Exception
                ErrorText.Text = Vt("Verwijderen lukte niet: ") & ex.Message
            End Try
        End Sub

        Friend Async Sub OnSaveFormulaClicked(sender As Object, e As RoutedEventArgs)
            ' FormulaBox.Text may be Nothing, so it becomes an empty string before trimming; only
            ' text containing "=" is saved.
            Dim txt = (If(FormulaBox.Text, "")).Trim()
            If Not txt.Contains("=") Then
                ErrorText.Text = "Een formule heeft de vorm  naam = berekening, bv. " &
                                 "aantal modules = ([STOPC]+[DUBSTOPC])/8 (zoals in TALTENIX)."
                Return
            End If

            Try
                Dim filter As New FormulaIdFilter()
                SelectedFormulaId = Await View._diensten.Offertes.BewaarFormuleAsync(
                    New OfferteFormule With {.Id = SelectedFormulaId, .Formule = txt})
                Formulas = Await View._diensten.Offertes.FormulesAsync()
                ' The Id is set on the filter only after the save returns it; FirstOrDefault
                ' leaves the selection empty if the reloaded list has no match.
                filter.FormulaId = SelectedFormulaId
                FormulaList.ItemsSource = Formulas
                FormulaList.SelectedItem = Formulas.FirstOrDefault(AddressOf filter.MatchesFormulaId)
                ErrorText.Text = "Bewaard in de lijst (ook in TALTENIX)."
            Catch ex As Exception
                ErrorText.Text = Vt("Bewaren lukte niet: ") & ex.Message
            End Try
        End Sub

    End Class

    Friend NotInheritable Class FormulaIdFilter
        Public FormulaId As Integer

        Public Sub New()
        End Sub

        Friend Function MatchesFormulaId(x As OfferteFormule) As Boolean
            Return x.Id = FormulaId
        End Function
    End Class

    Friend NotInheritable Class TaalDialogContext
        Public ExpectedWaarde As Integer

        ''' <summary>
        ''' Copies the value from another context; with Nothing, ExpectedWaarde stays 0.
        ''' </summary>
        Public Sub New(other As TaalDialogContext)
            If other IsNot Nothing Then
                ExpectedWaarde = other.ExpectedWaarde
            End If
        End Sub

        Friend Function MatchesWaarde(x As Keuze) As Boolean
            Return x.Waarde = ExpectedWaarde
        End Function
    End Class

    Friend NotInheritable Class ArtikelSleutelFilter
        Public ExistingKeys As Dictionary(Of String, String)

        ''' <summary>
        ''' Shares the other filter's dictionary instance rather than copying its entries; with
        ''' Nothing, ExistingKeys stays Nothing and must be set before IsMissingKey runs.
        ''' </summary>
        Public Sub New(other As ArtikelSleutelFilter)
            If other IsNot Nothing Then
                ExistingKeys = other.ExistingKeys
            End If
        End Sub

        ''' <summary>
        ''' True when the key that Offerteacties.ArtikelSleutel builds from the pair is absent from
        ''' ExistingKeys.
        ''' </summary>
        Friend Function IsMissingKey(a As (Integer, Integer)) As Boolean
            Return Not ExistingKeys.ContainsKey(Offerteacties.ArtikelSleutel(a.Item1, a.Item2))
        End Function
    End Class

End Class
