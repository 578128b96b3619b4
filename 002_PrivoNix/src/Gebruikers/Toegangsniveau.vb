Namespace Gebruikers
''' <summary> ALLEEN de 7 toegangsniveaus: dit IS de getalcode. _
''' Niveau 0 "Geen toegang" ... 6 "Eigen documenten inladen". </summary>
Public NotInheritable Class Toegangsniveau
   ''' <summary>
   ''' The list position is the numeric level code, so these names must stay in this order.
   ''' </summary>
   Private Shared _Namen As IReadOnlyList(Of String) = New String() {
      "Geen toegang", "Lezen", "Wijzigen", "Toevoegen", "Verwijderen",
      "Eigen documenten openen", "Eigen documenten inladen"}

   Private Sub New()
   End Sub

   Public Shared ReadOnly Property Namen As IReadOnlyList(Of String)
      Get
         Return _Namen
      End Get
   End Property

   ''' <summary> Naam voor een niveau; een onbekend niveau wordt als getal getoond. </summary>
   Public Shared Function Naam(niveau As Integer) As String
      ' Levels below 0 or above 6 are shown as the number itself rather than throwing, e.g. 9
      ' gives "9".
      If niveau < 0 OrElse niveau >= Namen.Count Then Return niveau.ToString
      Return Namen(niveau)
   End Function

End Class
End Namespace
