Namespace Importeren
''' <summary> Wat er met een record gebeurd is: aangemaakt, bijgewerkt, onveranderd, overgeslagen, of fout
''' gebleven. </summary>
Public NotInheritable Class ImportActie
   Public Const Nieuw As String = "nieuw"
   Public Const Bijgewerkt As String = "bijgewerkt"
   Public Const Ongewijzigd As String = "ongewijzigd"
   Public Const Overgeslagen As String = "overgeslagen"
   Public Const Fout As String = "fout"

   Private Sub New()
   End Sub

   ''' <summary> De leesbare benaming van een actie. Bij een proefimport (<paramref name="proef"/>) is er
   ''' niets aangepast: de actie staat dan nog wat er gebeuren zou als er geschreven werd. </summary>
   Public Shared Function Label(actie As String, proef As Boolean) As String
      Select Case actie
         ' Only Nieuw and Bijgewerkt read differently in a trial run. Ongewijzigd and Overgeslagen
         ' look the same either way.
         Case Nieuw : Return If(proef, "Wordt nieuw", "Nieuw")
         Case Bijgewerkt : Return If(proef, "Wordt bijgewerkt", "Bijgewerkt")
         Case Ongewijzigd : Return "Ongewijzigd"
         Case Overgeslagen : Return "Overgeslagen"
         ' Any unknown or empty code is shown as Fout.
         Case Else : Return "Fout"
      End Select
   End Function

End Class
End Namespace
