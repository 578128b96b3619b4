' Builds the list of fields a document template can use, grouped by section, from the Scriban
' model for one document. It opens a database connection, asks ModelAsync for the model, then
' walks its top-level entries. Nested objects give fields named "key.subkey". Arrays give
' loop-variable fields taken from one sample element. Plain values go under "Andere". Each code is
' added at most once, and the list is sorted into a fixed group order at the end.
Imports PrivoNix.Data
Imports PrivoNix.Contract
Imports Scriban.Runtime

Partial Public Class SjabloonAfdrukken
   Implements IAfdrukken, IHuisstijlen

   ''' <summary> De beschikbare velden van het model (voor Scriban), per groep </summary>
   Public Async Function VeldenAsync(soort As DocumentSoort, nummer As String, stijl As Huisstijl) As Task(Of List(Of LayoutVeld)) Implements IHuisstijlen.VeldenAsync

      Dim velden As New List(Of LayoutVeld)
      ' A blank number returns the empty list without opening the database.
      If String.IsNullOrWhiteSpace(nummer) Then Return velden

      Dim model As ScriptObject
      Using db = Await Me._db.OpenAsync()
         ' Only the first item of the returned tuple is used here.
         model = (Await Me.ModelAsync(db, soort, nummer, stijl, False, False)).Item1
      End Using
      If model Is Nothing Then Return velden

      ' Removing the "_voet_bedrijf" entry here keeps it out of the loop below.
      model.Remove("_voet_bedrijf")
      Dim sectielabels As New Dictionary(Of String, String) From {
         {"document", "Document"},
         {"klant", "Klant"},
         {"leverancier", "Leverancier"},
         {"bedrijf", "Bedrijf"},
         {"totaal", "Totalen"},
         {"labels", "Woorden in de taal van het document"},
         {"stijl", "Huisstijl"}
      }
      ' Een veld toevoegen onder zijn groep, elke key maar een keer
      Dim toevoegen = Sub(sectie As String, key As String, value As Object)
                         ' The first field added with a code wins, and later entries with the same
                         ' code are dropped.
                         If velden.Any(Function(veld) veld.Code = key) Then Return
                         velden.Add(New LayoutVeld(sectie, key, value) With {.Uitleg = If(Uitleg.GetValueOrDefault(key), "")})
                      End Sub
      For Each item In model
         If TypeOf item.Value Is ScriptObject Then
            Dim sectie As String = Nothing
            If Not sectielabels.TryGetValue(item.Key, sectie) Then
               ' An object key without a label keeps its raw key as the group name.
               sectie = item.Key
            End If
            For Each subitem In TryCast(item.Value, ScriptObject)
               ' Within "stijl", "aanhef", "slottekst" and every key starting with "voet_" are
               ' left out.
               If item.Key = "stijl" AndAlso (subitem.Key = "aanhef" OrElse subitem.Key = "slottekst" OrElse subitem.Key.StartsWith("voet_")) Then
                  ' Deze velden overslaan
               Else
                  toevoegen(sectie, item.Key & "." & subitem.Key, subitem.Value)
               End If
            Next
         ElseIf TypeOf item.Value Is ScriptArray Then
            ' This letter matches the loop variable in the group text, so a field under "lijnen"
            ' gets a code like "l.<key>". An unknown array gets "x", and its raw key becomes the
            ' group.
            Dim korte = If(
               item.Key = "lijnen", "l",
               If(
                  item.Key = "btw", "b",
                  If(item.Key = "kolommen", "k",
                  If(item.Key = "kop", "v",
                  If(item.Key = "uren", "u",
                  "x")))))
            Dim groep = If(
               item.Key = "lijnen", "Per lijn: {{ for l in lijnen }} … {{ end }}",
               If(
                  item.Key = "btw", "Per btw-tarief: {{ for b in btw }} … {{ end }}",
                  If(item.Key = "kolommen", "Per gekozen kolom: {{ for k in kolommen }} … {{ end }}",
                  If(item.Key = "kop", "Per gekozen veld bovenaan: {{ for v in kop }} … {{ end }}",
                  If(item.Key = "uren", "Werkbon, per uurlijn: {{ for u in uren }} … {{ end }}",
                     item.Key)))))

            ' Eerste voorbeeld waarvan "tekst" niet True is, anders het eerste
            Dim lijst As List(Of ScriptObject) = DirectCast(item.Value, ScriptArray).OfType(Of ScriptObject).ToList
            ' Takes the first element whose "tekst" is not True, falling back to the first
            ' element. An empty array gives Nothing. For example, elements with tekst True and
            ' then False pick the second.
            Dim voorbeeld As ScriptObject = If(lijst.FirstOrDefault(Function(o) Not Equals(o("tekst"), True)),
                                               lijst.FirstOrDefault)
            If voorbeeld IsNot Nothing Then
               For Each subitem In voorbeeld
                  toevoegen(groep, korte & "." & subitem.Key, subitem.Value)
               Next
            End If
         Else
            toevoegen("Andere", item.Key, item.Value)
         End If
      Next
      Dim volgorde = New String() {"Document", "Leverancier", "Klant", "Bedrijf", "Totalen"}
      ' Groups not in volgorde all get position 5, after "Totalen". OrderBy is stable, so those
      ' groups keep their insertion order.
      Return velden.OrderBy(Function(veld)
                               Dim positie = Array.IndexOf(volgorde, veld.Groep)
                               Return If(positie < 0, volgorde.Length, positie)
                            End Function).ToList
   End Function

End Class
