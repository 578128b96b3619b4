Namespace Voorraad

    ''' <summary>
    ''' De regels voor het importeren van stocklocaties en plaatsen (spec §17.5). Uit
    ''' een spreadsheet herkennen we welke kolommen wat betekenen: de naam van de
    ''' locatie, de plaats, of het een wagen met voorraad is en of er geen minimum
    ''' gewenst is. Er worden enkel locaties en plaatsen ingelezen.
    ''' </summary>
    Public Module LocatieImportRegels

        ''' <summary>Eén regel uit de import: locatie, plaats, wagen en het minimum (spec §17.5).</summary>
        Public Class ImportRij
            Public Property Locatie As String = ""
            Public Property Plaats As String = ""
            Public Property Voertuig As Boolean
            Public Property ZonderMinimum As Boolean
            Public Property Wat As String = ""
            Public Property Nieuw As Boolean
        End Class

        ''' <summary>
        ''' A header cell matches a word below when it equals the word or starts with it followed by
        ''' a space or "(". So "Locatie (naam)" matches, but "Locatienaam" does not. For the location
        ''' and place titles the space form does not count, as "Depot A" or "Rek 1" is a plain value.
        ''' </summary>
        Private ReadOnly LocatieKoppen As String() = {"locatie", "locaties", "magazijn", "location", "warehouse", "depot", "stockage", "emplacement"}
        Private ReadOnly PlaatsKoppen As String() = {"plaats", "plaatsen", "positie", "posities", "rek", "vak", "rekvak", "position", "place", "bin", "shelf", "rayon"}
        Private ReadOnly VoertuigKoppen As String() = {"voertuig", "bestelwagen", "wagen", "camionette", "vehicle", "van"}
        Private ReadOnly MinimumKoppen As String() = {"geen minimum", "zonder minimum", "niet meetellen", "minimum", "min"}

        Private Function Kop(cel As String, woorden As String(), Optional metSpatie As Boolean = True) As Boolean
            Dim w = If(cel, "").Trim().ToLowerInvariant()
            If w = "" Then Return False
            ' The match ignores case and surrounding spaces. An empty or missing cell never
            ' matches.
            Return woorden.Any(Function(x) w = x OrElse (metSpatie AndAlso w.StartsWith(x & " ")) OrElse w.StartsWith(x & "("))
        End Function

        Private Function Ja(cel As String) As Boolean
            Dim w = If(cel, "").Trim().ToLowerInvariant()
            ' Only these exact words count as yes. Anything else, including an empty cell or a
            ' missing column, counts as no.
            Return {"ja", "j", "yes", "y", "x", "1", "true", "waar", "oui"}.Contains(w)
        End Function

        ''' <summary>
        ''' Herkent locaties — en hun plaatsen — in een kaal rooster (spec §17.5). De
        ''' kolommen herken je aan hun titel in een van de eerste tien rijen, niet aan
        ''' hun volgorde: welke kolom de locatie bevat, welke de plaats, welke de wagen
        ''' aanduidt en welke aangeeft dat er géén minimum gewenst is. Zonder titels is
        ''' de eerste kolom de locatie en de tweede de plaats. Een rij zonder locatie
        ''' krijgt de locatie van de rij erboven.
        ''' Geeft de herkende regels terug, met een opmerking over hoe de kolommen
        ''' gekozen zijn.
        ''' </summary>
        Public Function HerkenLocaties(rijen As List(Of String())) As (rijen As List(Of ImportRij), Opmerking As String)
            Dim ingelezen As New List(Of ImportRij)()
            Dim kopRij = -1, locatieKolom = -1, plaatsKolom = -1, wagenKolom = -1, minimumKolom = -1
            ' Only the first ten rows are searched. The first row with a location or place title
            ' becomes the header row. The vehicle and minimum columns are looked up only in that
            ' same row. With no rows the loop does not run.
            For i = 0 To Math.Min(9, rijen.Count - 1)
                Dim r = rijen(i)
                Dim l = Array.FindIndex(r, Function(c) Kop(c, LocatieKoppen, False))
                Dim p = Array.FindIndex(r, Function(c) Kop(c, PlaatsKoppen, False))
                If l >= 0 OrElse p >= 0 Then
                    kopRij = i
                    locatieKolom = l
                    plaatsKolom = p
                    wagenKolom = Array.FindIndex(r, Function(c) Kop(c, VoertuigKoppen))
                    minimumKolom = Array.FindIndex(r, Function(c) Kop(c, MinimumKoppen))
                    Exit For
                End If
            Next
            Dim opm As String
            If kopRij < 0 Then
                locatieKolom = 0 ' geen titels: de eerste kolom is de locatie ...
                ' A place column is assumed only if at least one row has a second cell.
                plaatsKolom = If(rijen.Any(Function(r) r.Length > 1), 1, -1) ' ... de tweede de plaats
                opm = "Geen titels gevonden: de eerste kolom is de locatie" &
                    If(plaatsKolom >= 0, ", de tweede de plaats.", ".")
            Else
                ' If the titles name only a place, the first column becomes the location. If the
                ' place is itself the first column, there is no location and nothing is read.
                If locatieKolom < 0 Then locatieKolom = If(plaatsKolom = 0, -1, 0) ' zonder titel: de eerste kolom (is dat de plaats, dan is er geen locatie)
                opm = $"Herkend in rij {kopRij + 1}: " & String.Join(", ",
                                {If(locatieKolom >= 0, $"locatie = kolom {locatieKolom + 1}", "geen kolom locatie"),
                                         If(plaatsKolom >= 0, $"plaats = kolom {plaatsKolom + 1}", "geen kolom plaats"),
                                         If(wagenKolom >= 0, $"voertuig = kolom {wagenKolom + 1}", ""),
                                         If(minimumKolom >= 0, $"geen minimum = kolom {minimumKolom + 1}", "")}.Where(Function(x) x <> "")) & "."
            End If
            If locatieKolom < 0 Then _
                Return (ingelezen, opm & " Er is geen kolom met de locatie: geef een kolom met als titel ‘Locatie’.")

            ' Holds the last location that was filled in. Rows with an empty location inherit it.
            Dim vorigeLocatie = ""
            Dim veld As Func(Of String(), Integer, String) =
                Function(r, k) If(k < 0 OrElse k >= r.Length, "", If(r(k), "").Trim())
            ' This starts right after the header row. Without titles, kopRij is -1, so it starts at
            ' the first row.
            For i = kopRij + 1 To rijen.Count - 1
                Dim r = rijen(i)
                Dim locatie = veld(r, locatieKolom)
                Dim plaats = veld(r, plaatsKolom)
                If locatie = "" AndAlso plaats = "" Then Continue For ' een lege rij
                ' Example: rows {"Depot A", "R1"} and {"", "R2"} give two rows, both with location
                ' "Depot A".
                If locatie = "" Then locatie = vorigeLocatie Else vorigeLocatie = locatie
                If locatie = "" Then Continue For ' een rij zonder naam van de locatie erboven
                ' Wat and Nieuw keep their defaults here.
                ingelezen.Add(New ImportRij With {
                    .Locatie = locatie, .Plaats = plaats,
                    .Voertuig = Ja(veld(r, wagenKolom)), .ZonderMinimum = Ja(veld(r, minimumKolom))})
            Next
            Return (ingelezen, opm)
        End Function

    End Module

End Namespace
