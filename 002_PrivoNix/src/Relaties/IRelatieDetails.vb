' Declares the contact-person and delivery-address calls for one relatieId, and the
' AdresOpDocumenten choice passed when saving an address.
Namespace Relaties

   ''' <summary>
   ''' Niets is 0, like Vragen, and MeeWijzigen and AanpassenOpDocumenten are 1, like
   ''' DocumentenAanpassen; NieuwAdres is 2.
   ''' </summary>
   Public Enum AdresOpDocumenten

      Vragen

      DocumentenAanpassen

      NieuwAdres

      Niets = Vragen
      MeeWijzigen = DocumentenAanpassen
      AanpassenOpDocumenten = DocumentenAanpassen
   End Enum

   Public Interface IRelatieDetails

      ' Contactpersonen
      Function ContactpersonenAsync(relatieId As Integer) As Task(Of List(Of Contactpersoon))

      Function BewaarContactpersoonAsync(c As Contactpersoon) As Task(Of DetailResultaat)

      ''' <summary>
      ''' A contact person is addressed by relatieId together with volgnr.
      ''' </summary>
      Function VerwijderContactpersoonAsync(relatieId As Integer, volgnr As Integer) As Task(Of DetailResultaat)

      ' Leveringsadressen
      Function LeveringsadressenAsync(relatieId As Integer, inclusiefNietActief As Boolean) As Task(Of List(Of Leveringsadres))

      Function BewaarLeveringsadresAsync(a As Leveringsadres, documenten As AdresOpDocumenten) As Task(Of DetailResultaat)

   End Interface

End Namespace
