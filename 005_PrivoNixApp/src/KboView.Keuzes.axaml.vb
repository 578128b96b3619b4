' Manages saved selections of KBO codes and turns a company into a relation record. The selection
' menu is rebuilt from the stored names each time it opens. Choosing a name reloads its codes and
' refreshes the view, one item saves the current codes under a typed name, and a submenu deletes a
' stored selection. MaakRelatieAsync fills a new relation from a company, saves it and can add it
' to a group, creating the group when no group has that name. Menu actions show errors in the
' status text, while MaakRelatieAsync throws them to its caller.
Imports Avalonia
Imports Avalonia.Collections
Imports Avalonia.Controls
Imports Avalonia.Data
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Kbo
Imports PrivoNix.Relaties
Imports System.Collections.Concurrent

Partial Public Class KboView
    Inherits UserControl
    Implements ILaadbaar

    Private Async Function MaakRelatieAsync(o As KboOnderneming, alsKlant As Boolean, groepNaam As String) As Task(Of Integer)

        Dim keuzelijsten = Await _services.Relaties.KeuzelijstenAsync()
        Dim relatie = Await _services.Relaties.NieuwAsync()
        o.VulRelatie(relatie, alsKlant, keuzelijsten.BtwCodes)
        Dim resultaat = Await _services.Relaties.BewaarAsync(relatie)
        ' A non-empty error text stops here before any group work, so a relation that failed to
        ' save is never added to a group.
        If resultaat.Fout <> "" Then Throw New InvalidOperationException(resultaat.Fout)

        If groepNaam <> "" Then
            Dim bestaande = (Await _services.RelatieGroepen.GroepenAsync()).FirstOrDefault(Function(g) g.Naam = groepNaam)
            ' When no group has exactly this name, bestaande is Nothing and groepId becomes 0,
            ' which makes the next line create the group and use its new id.
            Dim groepId = If(bestaande?.Id, 0)
            If groepId = 0 Then groepId = Await _services.RelatieGroepen.BewaarGroepAsync(New RelatieGroep() With {.Naam = groepNaam})
            Await _services.RelatieGroepen.ToevoegenAsync(groepId, {resultaat.Id})
        End If

        Return resultaat.Id

    End Function

    Private Async Function ToonKeuzesAsync() As Task

        Dim namen As List(Of String)
        Try
            namen = Await _services.Kbo.KeuzenamenAsync()
        Catch ex As Exception
            _gekozenTekst.Text = ex.Message
            Exit Function
        End Try

        Dim menu As New ContextMenu

        For Each n In namen
            Dim item As New MenuItem()
            item.Header = n
            ' Each iteration has its own n, so every item applies the name it shows.
            AddHandler item.Click, Async Sub(s, e) Await PasKeuzeToeAsync(n)
            menu.Items.Add(item)
        Next

        ' The separator is added only when stored names sit above it.
        If namen.Count > 0 Then menu.Items.Add(New Separator())

        Dim bewaarAls As New MenuItem()
        bewaarAls.Header = "Huidige keuze bewaren als…"
        ' The enabled state is fixed when the menu is built, from the codes ticked at that moment.
        bewaarAls.IsEnabled = GekozenCodes().Count > 0
        AddHandler bewaarAls.Click, AddressOf BewaarAlsClick
        menu.Items.Add(bewaarAls)

        If namen.Count > 0 Then
            Dim wis As New MenuItem()
            wis.Header = "Wissen"
            For Each n In namen
                Dim item As New MenuItem()
                item.Header = n
                AddHandler item.Click, Async Sub(s, e)
                                           Try
                                               ' The open menu is not updated after a delete; the
                                               ' next call of ToonKeuzesAsync reads the names
                                               ' again.
                                               Await _services.Kbo.WisKeuzeAsync(n)
                                           Catch ex As Exception
                                               _gekozenTekst.Text = Vt("Wissen lukte niet: ") & ex.Message
                                           End Try
                                       End Sub
                wis.Items.Add(item)
            Next
            menu.Items.Add(wis)
        End If

        menu.Open(_keuzes)

    End Function

    ''' <summary>Vinkt de codes van een bewaarde keuze aan en toont de bedrijven ervan.</summary>
    Private Async Function PasKeuzeToeAsync(naam As String) As Task
        Try
            ZetKeuze(Await _services.Kbo.KeuzeAsync(naam))
        Catch ex As Exception
            _gekozenTekst.Text = Vt("Laden lukte niet: ") & ex.Message
            Exit Function
        End Try
        ' Gekozen runs only when the codes loaded, because the failure path exits first.
        Gekozen()
    End Function

    Private Async Function BewaarAlsAsync() As Task
        Dim naamVak As New TextBox With {.Watermark = Vt("bv. Installateurs, Bouw West-Vlaanderen"), .Width = 360}
        Dim antwoord = Await Dialoog.ToonAsync(Me, Vt("Keuze bewaren"), naamVak, 420, Vt("Annuleren"), Vt("Bewaren"))
        Dim naam = If(naamVak.Text, "").Trim()
        ' Saving needs answer 1 and a non-blank trimmed name; a Nothing text counts as blank.
        If antwoord <> 1 OrElse naam = "" Then Exit Function

        Try
            Await _services.Kbo.BewaarKeuzeAsync(naam, GekozenCodes())
            _gekozenTekst.Text = VtF($"Bewaard als {naam}.")
        Catch ex As Exception
            _gekozenTekst.Text = Vt("Bewaren lukte niet: ") & ex.Message
        End Try

    End Function

    Private Async Sub OnProspectToevoegenClick(sender As Object, e As RoutedEventArgs)
        Await ProspectToevoegenAsync()
    End Sub

    Private Async Sub OnBelClick(sender As Object, e As RoutedEventArgs)
        ' TryCast gives Nothing when no row is selected, and BelAsync receives that value as is.
        Await BelAsync(TryCast(_grid.SelectedItem, KboOnderneming))
    End Sub

    Private Async Sub OnContactClick(sender As Object, e As RoutedEventArgs)
        Await ContactVensterAsync(TryCast(_grid.SelectedItem, KboOnderneming), False)
    End Sub

End Class
