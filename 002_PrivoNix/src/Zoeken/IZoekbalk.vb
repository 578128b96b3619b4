' Declares the search-bar contract. Each of its ten methods takes the same search text, a maximum
' and an optional cancellation token, and returns a list of a short summary type from the imported
' Aankoop, Documenten, Dossiers, Offertes and Relaties namespaces. That common shape lets a caller
' run the searches side by side and cancel them together.
Imports PrivoNix.Aankoop
Imports PrivoNix.Documenten
Imports PrivoNix.Dossiers
Imports PrivoNix.Offertes
Imports PrivoNix.Relaties

Namespace Zoeken


   Public Interface IZoekbalk

      ''' <summary>
      ''' An omitted annuleer is the default token, which never cancels; the same applies to every
      ''' method here.
      ''' </summary>
      Function FacturenAsync(tekst As String, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of FactuurKort))

      Function WerkbonnenAsync(tekst As String, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of WerkbonKort))

      Function LeveringsbonnenAsync(tekst As String, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of LeveringsbonKort))

      Function OrderbevestigingenAsync(tekst As String, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of OrderbevestigingKort))

      Function VerkoopoffertesAsync(tekst As String, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of VerkoopofferteKort))

      Function BestelbonnenAsync(tekst As String, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of BestelbonKort))

      Function AankoopfacturenAsync(tekst As String, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of AankoopfactuurKort))

      Function RelatiesAsync(tekst As String, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of RelatieKort))


      ''' <summary>
      ''' Returns OfferteKort rows, a different type from the VerkoopofferteKort rows that
      ''' VerkoopoffertesAsync returns.
      ''' </summary>
      Function GroteOffertesAsync(tekst As String, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of OfferteKort))

      Function DossiersAsync(tekst As String, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of DossierKort))

   End Interface


End Namespace
