Namespace Importeren
''' <summary> De koppeling van een doel aan de bronstructuur: bronkolom, vaste waarde, of beide. </summary>
Public Class ImportKoppeling
   ''' <summary> Het doel (onafhankelijk van de bron). </summary>
   Public Property Doel As String = ""
   ''' <summary> De naam van de kolom of het pad in de bron. </summary>
   Public Property Bron As String = ""
   ''' <summary> Een vaste waarde, leeg als er geen is. </summary>
   Public Property Vast As String = ""

End Class

''' <summary> Een importprofiel, met de geometrie van de bron (lijst, werkblad, map) en de betekenis van de
''' velden (koppelingen, sublijsten). </summary>
Public Class ImportProfiel
   Public Property Id As Integer

   Public Property Naam As String = ""

   Public Property Actief As Boolean

   ''' <summary>
   ''' New profiles target customers and suppliers, and both add and update records, unless these
   ''' are set otherwise.
   ''' </summary>
   Public Property Doel As String = ImportDoel.Relatie

   ''' <summary> Bij <see cref="ImportDoel.Eigen"/>: de naam van de eigen tabel. </summary>
   Public Property EigenTabel As String = ""

   ''' <summary> Het bestandsformaat (<see cref="ImportFormaat"/>), leeg wordt volgens de extensie afgeleid. </summary>
   Public Property Formaat As String = ""

   ''' <summary> Het pad naar de lijst van records, gescheiden met punten (bv. Data.Persoon). </summary>
   Public Property Lijst As String = ""

   ''' <summary> Enkel bij een werkboek (Excel): welk werkblad. </summary>
   Public Property Werkblad As String = ""

   Public Property Modus As String = ImportModus.Beide

   ''' <summary> De naam van de databankeigenschap waarmee een bronrecord aan een bestaand record gekoppeld wordt. </summary>
   Public Property Sleutel As String = ""

   ''' <summary> Indien ja: eerst nakijken met een proefimport. </summary>
   Public Property EerstNakijken As Boolean = True

   Public Property Koppelingen As New List(Of ImportKoppeling)

   ''' <summary> Het pad van de sublijst per koppelgroep (contact, adres, lijn), gescheiden met punten. </summary>
   Public Property Sublijsten As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

   Public Property Map As String = ""

   ''' <summary>
   ''' By default only files ending in .json are picked up from Map.
   ''' </summary>
   Public Property Patroon As String = "*.json"

   Public Property ElkeMinuten As Integer = 5

   Public Property MeldenAan As String = ""

   ''' <summary> Het tijdstip waarop het profiel voor het laatst uitgevoerd is. </summary>
   Public Property LaatsteRonde As DateTime?

   ' Audittracering
   Public Property DoorId As Integer
   Public Property DoorNaam As String = ""
   Public Property GewijzigdOp As DateTime?
   Public Property GewijzigdDoor As String = ""

   ''' <summary> De koppeling voor een doel, Nothing als het doel niet in gebruik is. </summary>
   Public Function Koppeling(doel As String) As ImportKoppeling
      ' Matching ignores case. If a doel occurs twice, the first entry wins. Returns Nothing when
      ' no entry exists.
      Return Koppelingen.FirstOrDefault(Function(k) String.Equals(k.Doel, doel, StringComparison.OrdinalIgnoreCase))
   End Function

   ''' <summary> Het doel is in gebruik als het aan een bronkolom of aan een vaste waarde gekoppeld is. </summary>
   Public Function Gekoppeld(doel As String) As Boolean
      Dim k = Koppeling(doel)
      ' An entry whose Bron and Vast are empty or whitespace only does not count as in use, even
      ' though Koppeling finds it.
      Return k IsNot Nothing AndAlso (k.Bron.Trim <> "" OrElse k.Vast.Trim <> "")
   End Function

   ''' <summary> Het sublijstpad van een koppelgroep. </summary>
   Public Function Sublijst(groep As String) As String
      Dim pad As String = Nothing
      ' Group names are matched ignoring case. A missing group gives "" rather than Nothing.
      If Not Sublijsten.TryGetValue(groep, pad) Then Return ""
      ' A stored Nothing also becomes "", and surrounding spaces are removed, so callers can test
      ' for "" alone.
      Return If(pad, "").Trim
   End Function

End Class
End Namespace
