' Passes view events and article search requests on to async work, and article searches use the
' current document's relation, pricing and language.
Imports System.Threading
Imports Avalonia.Controls
Imports Avalonia.Interactivity
Imports PrivoNix.Contract
Imports PrivoNix.Relaties

Partial Public Class VerkoopdocumentView
    Inherits UserControl
    Implements IHerkenbaar

    Private Async Sub OnKlantGekozen(klant As Object)
        ' DirectCast throws if the chosen object is not a RelatieKort, and as an Async Sub its
        ' caller cannot await or catch that error.
        Await KlantGekozenAsync(DirectCast(klant, RelatieKort))
    End Sub

    Private Async Function ZoekArtikelenSnelAsync(zoekTekst As String, token As CancellationToken) As Task(Of IList)
        ' Without a document, searches use relation 0, language 0 and no pricing, returning at
        ' most 30 articles.
        Return Await _diensten.Artikelen.ZoekSnelAsync(zoekTekst, If(_bon?.RelatieId, 0), 30, token, _bon?.Prijsbepaling, If(_bon?.Taal, 0))
    End Function

    Private Async Function ZoekArtikelenInOmschrijvingAsync(zoekTekst As String, token As CancellationToken) As Task(Of IList)
        Return Await _diensten.Artikelen.ZoekInOmschrijvingAsync(zoekTekst, If(_bon?.RelatieId, 0), 30, token, _bon?.Prijsbepaling, If(_bon?.Taal, 0))
    End Function

    Private Async Sub BtnBibliotheek_Click(s As Object, e As RoutedEventArgs)
        Await BibliotheekAsync()
    End Sub

    Private Async Sub MiMarge_Click(s As Object, e As RoutedEventArgs)
        Await MargeAsync()
    End Sub

End Class
