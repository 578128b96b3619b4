' Declares one read of MaandUren for a jaar and maand.
Namespace Uren

   Public Interface IUrenOverzicht

      Function MaandAsync(jaar As Integer, maand As Integer) As Task(Of MaandUren)

   End Interface

End Namespace
