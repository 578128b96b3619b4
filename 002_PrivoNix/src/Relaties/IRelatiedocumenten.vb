' Declares one call that returns a relatie's documents paired with a Relatieoverzicht.
Namespace Relaties

   Public Interface IRelatiedocumenten

      Function DocumentenAsync(relatieId As Integer) As Task(Of (List(Of Relatiedocument), Relatieoverzicht))

   End Interface

End Namespace
