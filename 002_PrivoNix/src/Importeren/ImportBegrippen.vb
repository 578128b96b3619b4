Namespace Importeren
''' <summary> Het doel van een profiel: in welke tabel(len) mag geïmporteerd worden. </summary>
Public NotInheritable Class ImportDoel
   Public Const Relatie As String = "relatie"
   Public Const Werkbon As String = "werkbon"
   Public Const Eigen As String = "eigen"

   Private Sub New()
   End Sub

   ''' <summary> De leesbare naam van een doel. <paramref name="eigenNaam"/> is enkel nodig bij het doel Eigen. </summary>
   Public Shared Function Label(doel As String, Optional eigenNaam As String = "") As String
      Select Case doel
         Case Relatie : Return "Klanten en leveranciers"
         Case Werkbon : Return "Werkbonnen (oproepen)"
         ' Only this label goes through translation. The others are returned as written. An empty
         ' eigenNaam gives the bare label without a trailing colon.
         Case Eigen : Return VertaalFuncties.Vt("Eigen tabel") & If(eigenNaam = "", "", ": " & eigenNaam)
         ' Unknown codes, including an empty one, are shown unchanged.
         Case Else : Return doel
      End Select
   End Function

End Class

''' <summary> Wat er in de database mag gebeuren bij het schrijven. </summary>
Public NotInheritable Class ImportModus
   Public Const Toevoegen As String = "toevoegen"
   Public Const Beide As String = "beide"
   Public Const Bijwerken As String = "bijwerken"

   Private Sub New()
   End Sub

   ''' <summary> De drie mogelijkheden met hun uitleg. </summary>
   Private Shared _Alle As IReadOnlyList(Of (Code As String, Uitleg As String)) = New List(Of (String, String)) From {
      (Beide, "Nieuwe toevoegen en bestaande bijwerken"),
      (Toevoegen, "Enkel nieuwe toevoegen (bestaande overslaan)"),
      (Bijwerken, "Enkel bestaande bijwerken (nieuwe overslaan)")}

   ''' <summary>
   ''' Beide comes first, which is the same mode ImportProfiel uses by default.
   ''' </summary>
   Public Shared ReadOnly Property Alle As IReadOnlyList(Of (Code As String, Uitleg As String))
      Get
         Return _Alle
      End Get
   End Property

End Class

''' <summary> Het bestandsformaat van een importbron. </summary>
Public NotInheritable Class ImportFormaat
   ''' <summary> Het formaat wordt afgeleid van de extensie van het bestand. </summary>
   Public Const Automatisch As String = ""
   Public Const Json As String = "json"
   Public Const Csv As String = "csv"
   Public Const Excel As String = "excel"

   Private Sub New()
   End Sub

   ''' <summary> De drie mogelijkheden plus de automatische keuze, met uitleg. </summary>
   Private Shared _Alle As IReadOnlyList(Of (Code As String, Uitleg As String)) = New List(Of (String, String)) From {
      (Automatisch, "Volgens de extensie van het bestand"),
      (Json, "JSON (ook NDJSON)"),
      (Csv, "CSV (; , of tab)"),
      (Excel, "Excel (.xlsx, .xls)")}

   Public Shared ReadOnly Property Alle As IReadOnlyList(Of (Code As String, Uitleg As String))
      Get
         Return _Alle
      End Get
   End Property

   ''' <summary> Het effectieve formaat: een uitdrukkelijke keuze wint, anders afleiden van de extensie. </summary>
   Public Shared Function Van(profielFormaat As String, pad As String) As String
      ' Any non-empty choice wins, even if it contradicts the extension. Automatisch is the empty
      ' string.
      If profielFormaat <> Automatisch Then Return profielFormaat
      ' A Nothing path is treated as empty. The extension is compared in lowercase, so "DATA.XLSX"
      ' gives Excel.
      Select Case IO.Path.GetExtension(If(pad, "")).ToLowerInvariant
         Case ".xlsx", ".xlsm", ".xls" : Return Excel
         ' .txt and .tsv also count as CSV. The delimiter is not chosen here.
         Case ".csv", ".txt", ".tsv" : Return Csv
         ' Any other extension, or none at all, is read as JSON.
         Case Else : Return Json
      End Select
   End Function

End Class

''' <summary> De groep van een velddefinitie: kop, of contactpersonen/leveringsadressen/lijnen. </summary>
Public NotInheritable Class ImportGroep
   ''' <summary>
   ''' Kop is the empty string, so a field with an empty Groep belongs to the header.
   ''' </summary>
   Public Const Kop As String = ""
   Public Const Contact As String = "contact"
   Public Const Adres As String = "adres"
   Public Const Lijn As String = "lijn"

   Private Sub New()
   End Sub

   Public Shared Function Label(groep As String) As String
      Select Case groep
         Case Contact : Return "Contactpersonen"
         Case Adres : Return "Leveringsadressen"
         Case Lijn : Return "Lijnen"
         ' The header and unknown groups get an empty label.
         Case Else : Return ""
      End Select
   End Function

End Class

''' <summary> De soort van een veld: hoe de bronwaarde naar de databank omgezet wordt. </summary>
Public NotInheritable Class ImportSoort
   Public Const Tekst As String = "tekst"
   Public Const Getal As String = "getal"
   Public Const Datum As String = "datum"
   ''' <summary> Een tijd. </summary>
   Public Const Uur As String = "uur"
   ''' <summary> Een waar-of-niet. </summary>
   Public Const JaNee As String = "janee"

   Private Sub New()
   End Sub

End Class
End Namespace
