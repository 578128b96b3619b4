' Declares a single cancellable lookup that returns Bedrijfsgegevens for a btw string.
Namespace Relaties

   Public Interface IBedrijfsgegevens

      Function ZoekOpBtwAsync(btw As String, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of Bedrijfsgegevens)

   End Interface

End Namespace
