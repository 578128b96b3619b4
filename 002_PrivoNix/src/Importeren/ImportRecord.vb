Namespace Importeren
''' <summary> Een gelezen record uit een bron: de waarden op hun pad, de records van de sublijsten op hun pad,
''' en het positienummer van het record in de bron. Bronwaarden worden als tekst opgeslagen. </summary>
Public Class ImportRecord
   ''' <summary> Het positienummer van het record in de bron (lijst of werkblad). </summary>
   Public Property Nummer As Integer

   ''' <summary> Het pad van de kolom naar de waarde, gescheiden met punten (bv. Voornaam). </summary>
   Public Property Velden As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

   ''' <summary> Het pad van de sublijst naar de genestelde records, gescheiden met punten (bv. Email). </summary>
   Public Property Lijsten As New Dictionary(Of String, List(Of ImportRecord))(StringComparer.OrdinalIgnoreCase)

   ''' <summary> De waarde op het pad, leeg indien ontbrekend. </summary>
   Public Function Waarde(pad As String) As String
      Dim gevonden As String = Nothing
      ' The path is trimmed, and Nothing is treated as empty, before the case-insensitive lookup.
      ' A stored Nothing value also comes back as "".
      If Not Velden.TryGetValue(If(pad, "").Trim, gevonden) Then Return ""
      Return If(gevonden, "")
   End Function

   ''' <summary> De genestelde records op het pad, leeg indien ontbrekend. </summary>
   Public Function Lijst(pad As String) As List(Of ImportRecord)
      Dim records As List(Of ImportRecord) = Nothing
      ' A missing path gives a new empty list each time, so adding to it never changes the record.
      ' A found list is the stored one itself.
      If Not Lijsten.TryGetValue(If(pad, "").Trim, records) Then Return New List(Of ImportRecord)
      Return records
   End Function

End Class
End Namespace
