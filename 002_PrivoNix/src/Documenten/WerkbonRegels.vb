Namespace Documenten

  ''' <summary>
  ''' De regels die bepalen welke waarden standaard op een werkbonlijn ingevuld worden.
  ''' Losgemaakt uit de presentatielaag zodat de regels testbaar zijn.
  ''' </summary>
  Public Module WerkbonRegels

    ''' <summary>De gangbare vervoersoorten met hun id.</summary>
    Public ReadOnly Vervoersoorten As (Id As Integer, Naam As String)() = {
      (1, "Bestuurder"), (2, "Passagier"), (3, "Eigen wagen"), (5, "Bestuurder zonder passagier"),
      (4, "Geen vervoer")
    }

    ''' <summary>
    ''' Het aantal uren van twee intervallen samen. Een eindtijd van 0:00 telt als 24:00;
    ''' een onvolledig interval of een interval met de eindtijd niet na de begintijd telt
    ''' niet mee. Zonder geldig interval is het resultaat leeg.
    ''' </summary>
    Public Function UrenUitVanTot(van1 As TimeSpan?, tot1 As TimeSpan?,
                                  van2 As TimeSpan?, tot2 As TimeSpan?) As Double?

      Dim uren =
        Function(van As TimeSpan?, tot As TimeSpan?) As Double?
          If Not van.HasValue OrElse Not tot.HasValue Then Return Nothing

          Dim t = If(tot.Value = TimeSpan.Zero, TimeSpan.FromHours(24), tot.Value)
          If t <= van.Value Then Return Nothing

          Return (t - van.Value).TotalHours
        End Function

      Dim interval1 = uren(van1, tot1)
      Dim interval2 = uren(van2, tot2)
      If Not interval1.HasValue AndAlso Not interval2.HasValue Then Return Nothing

      Return Math.Round(interval1.GetValueOrDefault() + interval2.GetValueOrDefault(), 2)
    End Function

    ''' <summary>
    ''' De uurprijs van een werknemer voor een arbeidssoort, inclusief de opslag van de
    ''' uursoort. De werknemerprijs (eigen of uit het contract) krijgt voorrang.
    ''' </summary>
    Public Function Uurprijs(werknemer As Werknemer, arbeid As Arbeid,
                             soort As Uursoort, Optional contract As Contract = Nothing) As Double

      Dim prijs As Double = If(werknemer IsNot Nothing AndAlso werknemer.Uurprijs <> 0,
                               werknemer.Uurprijs, If(arbeid?.Prijs, 0.0))
      Dim opslag As Double = If(soort?.Opslag, 0.0)

      If contract IsNot Nothing Then

        Dim wPrijs As (Double, Double)
        If werknemer IsNot Nothing AndAlso contract.Werknemers.TryGetValue(werknemer.Id, wPrijs) _
            AndAlso wPrijs.Item1 <> 0 Then prijs = wPrijs.Item1

        If soort IsNot Nothing Then
          Dim contractOpslag As Double
          If contract.Opslagen.TryGetValue(soort.Id, contractOpslag) Then opslag = contractOpslag
        End If
      End If

      Return Math.Round(prijs * (1 + opslag / 100), 4)
    End Function

    ''' <summary>
    ''' De standaard kilometerprijs per gekozen vervoersoort (1 bestuurder … 4 geen vervoer);
    ''' de prijs uit het contract krijgt voorrang.
    ''' </summary>
    Public Function KmPrijs(werknemer As Werknemer, vervoer As Integer, Optional contract As Contract = Nothing) As Double

      If werknemer Is Nothing OrElse vervoer = 4 Then Return 0

      Dim wPrijs As (Double, Double)
      If contract IsNot Nothing AndAlso contract.Werknemers.TryGetValue(werknemer.Id, wPrijs) _
          AndAlso wPrijs.Item2 <> 0 Then Return wPrijs.Item2

      Select Case vervoer
        Case 1 : Return werknemer.KmBestuurder
        Case 2 : Return werknemer.KmPassagier
        Case 3 : Return werknemer.KmEigenWagen
        Case 5 : Return werknemer.KmBestuurderAlleen
        Case Else : Return 0
      End Select
    End Function

  End Module

  ''' <summary>
  ''' De voorgestelde kopie van een werkbon: het ingevulde vervolgnummer en het aantal
  ''' materiaal- en urenlijnen. Puur gegevensobject.
  ''' </summary>
  Public Class WerkbonKopieVoorstel

    Public Property Vervolgnummer As String = ""

    ''' <summary>True als de klant geblokkeerd is.</summary>
    Public Property KlantGeblokkeerd As Boolean

    Public Property Materiaallijnen As Integer

    Public Property Urenlijnen As Integer

  End Class

  ''' <summary>
  ''' De opties voor de kopie van een werkbon: naar welk nummer en welke lijnen worden
  ''' gekopieerd. Puur gegevensobject.
  ''' </summary>
  Public Class WerkbonKopie

    Public Property AlsVervolgbon As Boolean = True

    Public Property Nummer As String = ""

    Public Property Materiaal As Boolean = True

    Public Property Uren As Boolean = True

    Public Property NaarCloudStandaard As Boolean

  End Class

  ''' <summary>
  ''' Een werkbonfoto: het volgnummer en de bestandsnaam. Puur gegevensobject.
  ''' </summary>
  Public Class WerkbonFoto

    Public Property Volgnr As Integer

    Public Property Bestandsnaam As String = ""

    ''' <summary>De grootte van het fotobestand.</summary>
    Public Property Grootte As Long

  End Class

  ''' <summary>
  ''' De materiaallijnen van een werkbon die nog te bestellen zijn, met relatie, project,
  ''' datum en leveradres.
  ''' </summary>
  Public Class WerkbonTeBestellen

    Public Property RelatieId As Integer

    Public Property Naam As String = ""

    Public Property ProjectId As String = ""

    Public Property Datum As Date?

    Public Property Leveradres As String = ""

    Public Property Lijnen As New List(Of TeBestellenLijn)

    Public Property Fout As String = ""

  End Class

  ''' <summary>
  ''' Het resultaat van het verplaatsen van een werkbon naar een project, met het aantal
  ''' overgezette materiaal- en urenlijnen. Puur gegevensobject.
  ''' </summary>
  Public Class WerkbonNaarProject

    Public Property ProjectId As String = ""

    Public Property Project As String = ""

    Public Property Materiaal As Integer

    Public Property Uren As Integer

    ''' <summary>Leeg bij succes, anders de foutmelding.</summary>
    Public Property Fout As String = ""

  End Class

End Namespace
