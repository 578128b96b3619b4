' Declares lookups used for initial stock: articles by code, and current stock levels by article
' id.
Namespace Voorraad

   Public Interface IBeginvoorraad

      ''' <summary>
      ''' The result is keyed by the requested code string.
      ''' </summary>
      Function ArtikelenOpCodeAsync(codes As IEnumerable(Of String)) As Task(Of Dictionary(Of String, ImportArtikel))

      Function StandenAsync(artIds As IEnumerable(Of Integer)) As Task(Of List(Of VoorraadStand))

   End Interface

End Namespace
