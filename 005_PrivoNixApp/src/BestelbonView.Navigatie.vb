' Holds the navigation and command handlers of the purchase order screen: a back button, a margin
' check, the order history, deletion, keyboard shortcuts, supplier lookup and neighbouring order
' numbers. Leaving the screen by the back button or after a successful delete goes to _terugNaar,
' or to a new purchase order list when that is Nothing. The async Sub handlers only await the
' matching async methods in the class.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Data
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Aankoop
Imports PrivoNix.Relaties
Imports PrivoNix.Documenten

Partial Public Class BestelbonView
    Inherits UserControl
    Implements ILaadbaar, IHerkenbaar

    ''' <summary>
    ''' The button navigates only after MagWeggaanAsync allows leaving, so an unwanted leave keeps
    ''' the user on this screen.
    ''' </summary>
    Private Function TerugKnop() As Button
        Dim knop = New Button With {
          .Content = Lijstschermen.TerugTekst(_terugNaar),
          .VerticalAlignment = VerticalAlignment.Top,
          .Margin = New Thickness(0, 0, 12, 0)
        }
        knop.Classes.Add("Terug")
        AddHandler knop.Click, Async Sub(s, e)
                                   If Await MagWeggaanAsync() Then
                                       _diensten.Ga(If(_terugNaar, Lijstschermen.OpLijst(New BestelbonnenView(_diensten))))
                                   End If
                               End Sub
        Return knop
    End Function

    Private Async Function MargeAsync() As Task
        ' Nothing is shown when there is no order or cost prices are hidden.
        If _bon Is Nothing OrElse _diensten.KostprijzenVerborgen Then Exit Function
        ' Commits a pending grid edit first so a value still being typed in a cell counts in the
        ' margin.
        _lijnen?.CommitEdit()
        ' Only lines with a nonzero ordered quantity and a nonzero sale price are included; a line
        ' with Besteld 5 and Verkoopprijs 0 is left out here.
        Dim rijen = (From r In _rijen Select l = r.Lijn
                    Where l.Besteld <> 0 AndAlso l.Verkoopprijs <> 0
                    Select New Margecontrole.Rij With {
                        .Code = l.Code, .Omschrijving = l.Omschrijving,
                        .Aantal = l.Besteld, .Kost = l.Aankoopprijs, .Verkoop = l.Verkoopprijs
                    }).ToList
        ' Counts the ordered lines left out for lack of a sale price; the notice is passed only
        ' when this is above zero, otherwise an empty string.
        Dim ontbrekend = _rijen.Where(Function(r) r.Lijn.Besteld <> 0 AndAlso r.Lijn.Verkoopprijs = 0).Count()
        Await Margecontrole.ToonAsync(Me,
            If(_bon.Nummer = "", Vt("Marge – nieuwe bestelbon"),
               VtF($"Marge – bestelbon {_bon.Nummer}")),
            rijen,
            If(ontbrekend > 0, VtF($"{ontbrekend} lijn{VerkoopTaal.PluralSuffix(ontbrekend, "en")} zonder verkoopprijs (bv. voor de voorraad) tellen niet mee."), ""))
    End Function

    ''' <summary>Opent de bestelhistoriek van het artikel op de gekozen lijn (zonder gekozen lijn: alle bestellijnen).</summary>
    Private Function BestelhistoriekAsync() As Task
        Dim rij = TryCast(_lijnen?.SelectedItem, BestelRij)
        ' Me is passed so the history screen can return here.
        _diensten.GaMetTerug(Function() New BestelhistoriekView(_diensten, If(rij?.Lijn.Code, "")), Me)
        Return Task.CompletedTask
    End Function

    Private Async Function VerwijderAsync() As Task
        ' Deletion goes on only when the second option, index 1, is chosen; any other result
        ' exits.
        If Await Dialoog.VraagAsync(Me, "Verwijderen",
                                    VtF($"Bestelbon {_nummer} bij {_bon.Leverancier} verwijderen? Dat kan niet ongedaan gemaakt worden."),
                                    New String() {"Annuleren", "Verwijderen"}) <> 1 Then Exit Function
        Dim fout = Await _diensten.Bestelbonnen.VerwijderAsync(_nummer)
        ' A non-empty error text means the delete failed, so the screen stays and shows the
        ' reason.
        If fout <> "" Then
            _melding.Text = Vt("Niet verwijderd: ") & Vt(fout) & "."
        Else
            _diensten.Ga(If(_terugNaar, Lijstschermen.OpLijst(New BestelbonnenView(_diensten))))
        End If
    End Function

    Private Async Sub ToetsOpSchermAangeslagen(sender As Object, e As KeyEventArgs)
        If e.Key = Key.S AndAlso e.KeyModifiers.HasFlag(KeyModifiers.Control) AndAlso
           _bewaar IsNot Nothing AndAlso _bewaar.IsEnabled Then
            ' The key is marked handled before awaiting, and each shortcut acts only while its
            ' button exists and is enabled.
            e.Handled = True
            Await BewaarAsync()
        ElseIf e.Key = Key.P AndAlso e.KeyModifiers.HasFlag(KeyModifiers.Control) AndAlso
           _pdf IsNot Nothing AndAlso _pdf.IsEnabled Then
            e.Handled = True
            Await PdfAsync()
        End If
    End Sub

    Private Async Sub Laden()
        Await LaadAsync()
    End Sub

    Private Async Function LaadLeveranciersAsync(filter As String, annuleer As Global.System.Threading.CancellationToken) As Task(Of IList)
        ' The supplier search returns at most 30 matches.
        Return Await _diensten.Relaties.ZoekAsync(filter, RelatieFilter.Leverancier, False, 30, annuleer)
    End Function

    Private Async Sub LeverancierGeselecteerd(item As Object)
        ' Stores the chosen supplier's id before reloading.
        _leverancierId = CType(item, RelatieKort).Id
        Await LaadAsync()
    End Sub

    Private Async Function BuurbonnummersAsync(terug As Boolean) As Task(Of (String, String))
        Dim naarNummer = Await Documentnummers.BuurAsync(_diensten.Database, Nummerreeks.Bestelbon, _bon.Nummer, terug)
        ' Both tuple items hold the same neighbouring number.
        Return (naarNummer, naarNummer)
    End Function

    Private Async Sub VersturenAangeklikt(sender As Object, e As RoutedEventArgs)
        Await VersturenAsync()
    End Sub

End Class
