Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Voorraad

    ''' <summary>Eén regel uit de inventaris: de barcode op een etiket en voor hoeveel.</summary>
    Public Class ScanRegel
        Public Property Project As String = ""
        Public Property Werkbon As String = ""
        Public Property Code As String = ""
        Public Property Aantal As Double = 1
        Public Property Medewerker As String = ""
    End Class

    ''' <summary>
    ''' De herkenning van de inventarisbestanden uit de scanners: een formaat met
    ''' sleutelwoorden, het CS3000-formaat, regels met scheidingstekens en enkele
    ''' formaten met vaste breedte (spec §9.2, §17.4).
    ''' </summary>
    Public NotInheritable Class ScanBestand
        ''' <summary>
        ''' Only shared members, so no instances.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>Een gewoon (Nederlands) getal uit tekst: een komma telt als decimaalteken.</summary>
        Public Shared Function Getal(t As String) As Double
            Dim r As Double
            ' A comma counts as the decimal point: "2,5" gives 2.5. Text that does not parse gives
            ' 0, which Maak turns into 1.
            Return If(Double.TryParse((If(t, "")).Trim().Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, r), r, 0)
        End Function

        ''' <summary>
        ''' Een barcode met een voorvoegsel van twee of drie tekens, een '@' en een
        ''' referentie (PR, WB, LV, OR of PU) verwijst naar een project, werkbon,
        ''' leveringsbon, bestelbon of aankoop; geeft dan de naam van het blad en de
        ''' referentie terug, anders niets.
        ''' </summary>
        Public Shared Function Context(code As String) As (Sheet As String, Waarde As String)?
            Dim t = If(code, "").Trim()
            Dim punt = t.IndexOf("@"c)
            ' The first "@" must be at position 2 or 3. No three-letter prefix is listed below, so
            ' those still return Nothing.
            If punt < 2 OrElse punt > 3 Then Return Nothing
            Dim voorvoegsel = t.Substring(0, punt).ToUpperInvariant()
            Dim waarde = t.Substring(punt + 1).Trim()
            If waarde = "" Then Return Nothing
            Select Case voorvoegsel
                Case "PR" : Return ("project", waarde)
                Case "WB" : Return ("werkbon", waarde)
                Case "LV" : Return ("leveringsbon", waarde)
                Case "OR" : Return ("bestelbon", waarde)
                Case "PU" : Return ("aankoop", waarde)
                Case Else : Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Date as dd/dd/yy or yyyy, time with optional seconds, then one field without commas.
        ''' Everything after that, commas included, is the barcode.
        ''' </summary>
        Private Shared ReadOnly Cs3000 As New Regex("^\d{2}/\d{2}/\d{2,4},\d{2}:\d{2}(:\d{2})?,[^,]*,(?<ean>.+)$")

        ''' <summary>
        ''' De regels van een inventarisbestand: het formaat herken je aan de regels
        ''' zelf (spec §9.2, §17.4). Eén regel per barcode (aantal 1), tenzij een
        ''' formaat het aantal meegeeft; in het CS3000-formaat worden gelijke
        ''' barcodes samengeteld. Een regel die in geen formaat past, wordt gewoon
        ''' een barcode.
        ''' </summary>
        Public Shared Function Lees(inhoud As String) As List(Of ScanRegel)
            ' All line endings become LF, and blank lines are dropped before any format is chosen.
            Dim rijen = If(inhoud, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(vbLf(0)).
                   Where(Function(r) r.Trim() <> "").ToList()
            Dim allemaal As New List(Of ScanRegel)()
            If rijen.Count = 0 Then Return allemaal

            ' Formaat met sleutelwoorden: PROJ. geeft het project, ART. de code, AANT. het aantal.
            If rijen.Any(Function(r) r.TrimStart().StartsWith("ART.", StringComparison.OrdinalIgnoreCase)) Then
                Dim projekt = "", code = ""
                For Each ruwe In rijen
                    Dim r = ruwe.Trim()
                    If r.StartsWith("PROJ.", StringComparison.OrdinalIgnoreCase) Then
                        projekt = r.Substring(5).Trim()
                    ElseIf r.StartsWith("ART.", StringComparison.OrdinalIgnoreCase) Then
                        code = r.Substring(4).Trim()
                    ElseIf r.StartsWith("AANT.", StringComparison.OrdinalIgnoreCase) AndAlso code <> "" Then
                        ' Clearing the code means a second AANT. without a new ART. adds nothing.
                        ' An ART. without an AANT. after it is dropped. The project carries over
                        ' to later articles.
                        allemaal.Add(Maak(projekt, code, Getal(r.Substring(5)), "")) : code = ""
                    End If
                Next
                Return allemaal
            End If

            ' CS3000: datum, tijd, een veld en de barcode; elke regel telt als één stuk.
            If rijen.All(Function(r) Cs3000.IsMatch(r.Trim())) Then
                ' Identical barcodes are grouped by exact text. Three lines with the same barcode
                ' give one line with Aantal 3.
                For Each g In rijen.Select(Function(r) Cs3000.Match(r.Trim()).Groups("ean").Value.Trim()).
                              GroupBy(Function(c) c)
                    allemaal.Add(New ScanRegel With {.Code = g.Key, .Aantal = g.Count()})
                Next
                Return allemaal
            End If

            ' De gewone formaten: per regel herkend aan de vorm ervan; vooraan wat een project of werkbon is, achteraan wat hoeveel is.
            For Each ruw In rijen
                Dim r = ruw.TrimEnd()
                ' Separators are tried in this order, and the first one present wins. "A;B|C" is
                ' split on "|".
                Dim scheider = New Char() {"%"c, "|"c, ";"c, vbTab(0)}.FirstOrDefault(Function(t) r.Contains(t))
                If scheider <> vbNullChar Then
                    Dim o = r.Split(scheider).Select(Function(d) d.Trim()).ToArray()
                    If o.Length >= 3 Then
                        allemaal.Add(Maak(o(0), o(1), Getal(o(2)), "")) ' project, barcode, aantal
                    ElseIf o.Length = 2 Then
                        allemaal.Add(Maak("", o(0), If(Getal(o(1)) = 0, 1, Getal(o(1))), "")) ' barcode, aantal
                    End If
                ElseIf r.Length = 59 Then
                    allemaal.Add(Maak(r.Substring(10, 18).Trim(), r.Substring(28, 25).Trim(), Getal(r.Substring(53, 6)), r.Substring(0, 10).Trim()))
                ElseIf r.Length = 49 Then
                    ' Project 0–17, barcode 18–42, quantity 43–48.
                    allemaal.Add(Maak(r.Substring(0, 18).Trim(), r.Substring(18, 25).Trim(), Getal(r.Substring(43, 6)), ""))
                ElseIf r.Length = 46 Then
                    ' Project 0–14, barcode 15–39, quantity 40–45.
                    allemaal.Add(Maak(r.Substring(0, 15).Trim(), r.Substring(15, 25).Trim(), Getal(r.Substring(40, 6)), ""))
                Else
                    allemaal.Add(New ScanRegel With {.Code = r.Trim(), .Aantal = 1}) ' gewoon een barcode
                End If
            Next

            ' Empty barcodes are removed only on this path. The earlier formats return before
            ' reaching it.
            Return allemaal.Where(Function(r) r.Code <> "").ToList()
        End Function

        Private Shared Function Maak(project As String, code As String, aantal As Double, medewerker As String) As ScanRegel
            ' A quantity of 0, including text that did not parse, becomes 1. Negative quantities
            ' are kept.
            Dim r As New ScanRegel With {.Code = code, .Aantal = If(aantal = 0, 1, aantal), .Medewerker = medewerker}
            ' A project field "WB@123" fills Werkbon with "123" and leaves Project empty. Other
            ' prefixes stay in Project unchanged.
            If project.StartsWith("WB@", StringComparison.OrdinalIgnoreCase) Then
                r.Werkbon = project.Substring(3).Trim()
            Else
                r.Project = project
            End If
            Return r
        End Function

    End Class

End Namespace
