' Declares the DagKleur values and the ITikkingen contract. Time punches are read from a path,
' from the cloud or from an export URL into a TikkingImport. Its Werkblok items are then linked
' with KoppelAsync and booked with BoekAsync.
Namespace Uren

   ''' <summary>
   ''' The six base values run from 0 to 5, and every named status is an alias, for example
   ''' VoorstelKlaar = Groen = 1 and OngekendeDag = Niets = 5.
   ''' </summary>
   Public Enum DagKleur
      Leeg
      Groen
      Oranje
      Grijs
      Blauw
      Niets
      VoorstelKlaar = Groen
      NakijkenNodig = Oranje
      StaatInTaltenix = Grijs
      Afwezig = Blauw
      WerkdagZonderUren = Leeg
      OngekendeDag = Niets
   End Enum

   Public Interface ITikkingen

      Function LeesAsync(pad As String) As Task(Of TikkingImport)

      ''' <summary>
      ''' When mappingDatabase is omitted, the text "MAPPING" is used.
      ''' </summary>
      Function LeesCloudAsync(cloudConnectionString As String, bedrijf As String, van As Date, tot As Date, Optional mappingDatabase As String = "MAPPING") As Task(Of TikkingImport)

      Function LeesExportAsync(url As String, v As TaltenixMobileVerbinding, van As Date, tot As Date) As Task(Of TikkingImport)

      Function KoppelAsync(blokken As List(Of Werkblok)) As Task

      ''' <summary>
      ''' Returns the booking count and a list of strings named ongeboekt.
      ''' </summary>
      Function BoekAsync(blokken As IEnumerable(Of Werkblok)) As Task(Of (boekingen As Integer, ongeboekt As List(Of String)))

      Function OnthoudKoppelingAsync(werknemer As String, medewerkerId As Integer) As Task

      Function OmzetOptiesAsync() As Task(Of OmzetOpties)

      Function BewaarOmzetOptiesAsync(o As OmzetOpties) As Task

   End Interface

End Namespace
