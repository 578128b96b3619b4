' Declares the VoorraadFilter values and the main stock contract. Because it inherits
' IBeginvoorraad, IBibliotheekMatch and IVoorraadActies, an implementation must supply all their
' members as well. Articles are addressed by (artId, artType) and locations by Integer ids. Most
' write calls return a String, and location and place saves return an (Id, Fout) tuple.
Namespace Voorraad

   ''' <summary>
   ''' The seven base values run from 0 to 6; Alles aliases Alle (0) and NegatieveVoorraad aliases
   ''' Negatief (6).
   ''' </summary>
   Public Enum VoorraadFilter
      Alle
      OnderMinimum
      GeenVoorraad
      BovenMaximum
      ZonderBeweging
      Gereserveerd
      Negatief
      Alles = Alle
      NegatieveVoorraad = Negatief
   End Enum

   Public Interface IVoorraadbeheer
      Inherits IBeginvoorraad, IBibliotheekMatch, IVoorraadActies

      ''' <summary>
      ''' The search is cancellable and capped by max.
      ''' </summary>
      Function ZoekAsync(tekst As String, filter As VoorraadFilter, locatieId As Integer, max As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of VoorraadRij))

      Function OverzichtAsync() As Task(Of VoorraadOverzicht)

      Function OnderMinimumAsync() As Task(Of Integer)

      ' Locaties
      Function LocatiesAsync() As Task(Of List(Of Locatie))

      ' Fiche
      Function FicheAsync(artId As Integer, artType As Integer) As Task(Of VoorraadFiche)

      ''' <summary>
      ''' History is capped by max entries.
      ''' </summary>
      Function HistoriekAsync(artId As Integer, artType As Integer, max As Integer) As Task(Of List(Of VoorraadBeweging))

      Function PlaatsenAsync(locatieId As Integer) As Task(Of List(Of String))

      Function BewegingAsync(m As VoorraadMutatie) As Task(Of String)

      ''' <summary>
      ''' A move names both sides, the quantity and a document string.
      ''' </summary>
      Function VerplaatsAsync(artId As Integer, artType As Integer, vanLocatie As Integer, vanPlaats As String, naarLocatie As Integer, naarPlaats As String, aantal As Double, document As String) As Task(Of String)

      ''' <summary>
      ''' Several counts are submitted in one call, and a single String is returned.
      ''' </summary>
      Function TellingenAsync(tellingen As IEnumerable(Of VoorraadTelling)) As Task(Of String)

      Function MinMaxAsync(artId As Integer, artType As Integer, locatieId As Integer, minimum As Double, maximum As Double) As Task(Of String)

      ' Beheer: bestellingen
      Function BestelvoorstelAsync() As Task(Of List(Of BestelvoorstelRij))

      ' Beheer: locaties en plaatsen
      Function LocatieBewaarAsync(l As Locatie, Optional ookPlaatsen As Boolean = False) As Task(Of (Id As Integer, Fout As String))

      Function LocatieVerwijderAsync(id As Integer) As Task(Of String)

      Function PlaatsenBeheerAsync(locatieId As Integer) As Task(Of List(Of Plaats))

      ''' <summary>
      ''' Returns the saved Id together with a Fout string, like LocatieBewaarAsync.
      ''' </summary>
      Function PlaatsBewaarAsync(p As Plaats) As Task(Of (Id As Integer, Fout As String))

      Function PlaatsVerwijderAsync(id As Integer) As Task(Of String)

      ' Bestellen
      Function BestellenAsync(rijen As IEnumerable(Of BestelvoorstelRij), Optional leverancierId As Integer = 0) As Task(Of (bestellingen As List(Of String), fout As String))

   End Interface

End Namespace
