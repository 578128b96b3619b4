Imports Avalonia.Controls
Imports PrivoNix.Afdrukken
Imports PrivoNix.Contract
Imports PrivoNix.Data
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Data.Projecten
Imports PrivoNix.Documenten
Imports PrivoNix.Projecten

Partial Public Class VerkoopdocumentView
    Inherits UserControl
    Implements IHerkenbaar

    ''' <summary>
    ''' De bron-specifieke actie achter een knop uitvoeren en de uitkomst tonen.
    ''' Een gewijzigd document wordt eerst bewaard.
    ''' </summary>
    Private Async Function BronactieAsync(a As Bronactie) As Task
        ' A document without a number cannot be used here, so the user is asked to save first.
        If _bon Is Nothing OrElse _bon.Nummer = "" Then
            Melding("Bewaar het document eerst.")
            Exit Function
        End If
        ' A change is saved only when saving is allowed, and a failed save stops the action.
        ' When saving isn't allowed, the action runs with the edits unsaved.
        If _gewijzigd AndAlso _magBewaren AndAlso Not Await BewaarAsync() Then Exit Function
        Try
            Dim uitkomst = Await a.Actie.Invoke(Me, _bon)
            ' When the result holds a target, the app navigates there. An empty message is not
            ' shown.
            If uitkomst.Item2 IsNot Nothing Then _diensten.Ga(uitkomst.Item2)
            If uitkomst.Item1 <> "" Then Melding(uitkomst.Item1)
        Catch ex As Exception
            ' A trailing ellipsis is cut from the button label, so "Factuur maken…" gives
            ' "Factuur maken lukte niet: ".
            Melding(VtF($"{Vt(a.Tekst).TrimEnd("…"c)} lukte niet: ") & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' De versiegeschiedenis van dit document tonen; wordt er een versie
    ''' teruggezet, dan wordt het document opnieuw geladen en getoond.
    ''' </summary>
    Private Async Function GeschiedenisAsync() As Task
        If _bon Is Nothing OrElse _bon.Nummer = "" Then
            Melding("Bewaar het document eerst.")
            Exit Function
        End If
        If _gewijzigd AndAlso _magBewaren AndAlso Not Await BewaarAsync() Then Exit Function
        Dim soort As String = Versiegeschiedenis.VersieSoort(_bron.ProjectSoort(_bon))
        ' False means no version was restored, so the document is not reloaded.
        If Not Await Versiegeschiedenis.ToonAsync(Me, _diensten, soort, _bon.Nummer, _magBewaren) Then Exit Function
        ' Reloading replaces the in-memory document, so edits that could not be saved are
        ' dropped.
        _bon = Await _bron.HaalAsync(_bon.Nummer)
        Await VulAsync()
        Melding("Teruggezet naar de gekozen versie.")
    End Function

    ''' <summary>"Naar project": het project van dit verkoopdocument openen
    ''' via de bron, en het resultaat tonen. Een gewijzigd document wordt
    ''' eerst bewaard.</summary>
    Private Async Function NaarProjectAsync() As Task
        If _bon Is Nothing OrElse _bon.Nummer = "" Then
            Melding("Bewaar het document eerst.")
            Exit Function
        End If
        If _gewijzigd AndAlso _magBewaren AndAlso Not Await BewaarAsync() Then Exit Function
        Try
            Dim uitkomst = Await _bron.NaarProjectAsync(Me, _bon)
            If uitkomst.Item2 IsNot Nothing Then _diensten.Ga(uitkomst.Item2)
            If uitkomst.Item1 <> "" Then Melding(uitkomst.Item1)
        Catch ex As Exception
            Melding(Vt("Naar het project lukte niet: ") & ex.Message)
        End Try
    End Function

    ''' <summary>Doorboeking verwijderen: de doorboeking van de gekozen lijn
    ''' gaat weg, zodat ze opnieuw doorgeboekt kan worden. Het document waar
    ''' ze naartoe ging, verandert niet.</summary>
    Private Async Function DoorboekingVerwijderenAsync() As Task
        If _bon Is Nothing OrElse _bon.Nummer = "" Then Exit Function
        ' Sources without a DoorboekSoort cannot remove a posting, so nothing happens and no
        ' message is shown.
        If Not (_bron.DoorboekSoort IsNot Nothing) Then Exit Function
        Dim rij = TryCast(Me.FindControl(Of DataGrid)("GridLijnen").SelectedItem, LijnRij)
        If rij Is Nothing Then
            Melding("Kies eerst de lijn waarvan de doorboeking weg moet.")
            Exit Function
        End If
        If Not rij.Lijn.IsDoorgeboekt Then
            Melding("Deze lijn is niet doorgeboekt.")
            Exit Function
        End If
        ' Unlike the other actions, this one never saves automatically: pending edits block
        ' it, because the reload after removal would replace them.
        If _gewijzigd Then
            Melding("Bewaar eerst; daarna kan je de doorboeking verwijderen.")
            Exit Function
        End If
        Dim keuze = Await Dialoog.VraagAsync(Me, "Doorboeking verwijderen?", "Deze lijn opnieuw laten doorboeken? Het document waar ze naartoe ging, verandert niet.", New String() {"Annuleren", "Verwijderen"})
        ' Only index 1, "Verwijderen", goes on. Every other result stops.
        If keuze <> 1 Then Exit Function
        Try
            Dim aantal = Await _diensten.Documentacties.DoorboekingVerwijderenAsync(_bron.DoorboekSoort, _bon.Nummer, _bron.DocumentType, rij.Lijn.Volgnr, rij.Lijn.IsUren, _bron.Deelleveringen)
            _bon = Await _bron.HaalAsync(_bon.Nummer)
            Await VulAsync()
            ' A count of zero is shown as a notice, not as an error.
            Melding(If(aantal = 0, "Er was geen doorboeking om te verwijderen.", "Doorboeking verwijderd: de lijn kan opnieuw doorgeboekt worden."))
        Catch ex As Exception
            Melding(Vt("Doorboeking verwijderen lukte niet: ") & ex.Message)
        End Try
    End Function

End Class
