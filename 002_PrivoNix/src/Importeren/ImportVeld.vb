Namespace Importeren
''' <summary> De definitie van een schrijfbaar databankveld: wat het betekent en wat erin mag. </summary>
Public Class ImportVeld
   ''' <summary> De databankeigenschap (bij eigen tabellen de kolomnaam). </summary>
   Public Property Sleutel As String = ""
   ''' <summary> De leesbare naam. </summary>
   Public Property Label As String = ""
   ''' <summary> Leeg voor het kophoofd, anders contactpersoon, adres of lijn (<see cref="ImportGroep"/>). </summary>
   Public Property Groep As String = ""
   ''' <summary> Hoe de bronwaarde omgezet wordt (<see cref="ImportSoort"/>). </summary>
   Public Property Soort As String = ImportSoort.Tekst
   ''' <summary> Het veld moet een waarde krijgen. </summary>
   Public Property Verplicht As Boolean
   ''' <summary> Het veld kan de identificatie van een bestaand record vormen. </summary>
   Public Property KanSleutel As Boolean
   ''' <summary> Maakt duidelijk wat er juist met dit veld gebeurt als het veld voorkomt in het profiel. </summary>
   Public Property Uitleg As String = ""
   ''' <summary> Verwante termen waaronder de gebruiker het veld kan herkennen. </summary>
   Public Property Synoniemen As New List(Of String)

   ''' <summary>
   ''' Text conversion shows the readable Label, not Sleutel. An empty Label yields an empty string
   ''' rather than the type name.
   ''' </summary>
   Public Overrides Function ToString() As String
      Return Label
   End Function

End Class
End Namespace
