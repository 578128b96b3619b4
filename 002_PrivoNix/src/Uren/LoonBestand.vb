' Builds a delimited payroll export text for one month from a profile and the month's hour lines.
' Groepeer keeps only lines whose wage code the profile maps to a non-empty export code. It then
' adds up the hours either per employee, date and export code, or per employee and export code for
' the whole month. Maak calls Groepeer, optionally writes a header row from the profile's columns,
' and renders one quoted line per group.
Imports System.Globalization

Namespace Uren
Public NotInheritable Class LoonBestand

    ''' <summary>
    ''' The private constructor blocks instances, so the class is used through its shared functions
    ''' only.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' <see cref="LoonRegel"/> met lookup op looncode
    ''' gegroepeerd per dag of per maand(/medewerker)
    ''' </summary>
    Public Shared Function Groepeer(p As LoonProfiel, m As LoonMaand) As List(Of (LoonRegel, String))
        ' Filter op bekende Looncodes
        Dim l = m.Regels.Select(Function(r) (r, p.Code(r.Looncode))).Where(Function(x) x.Item2 <> "").ToList

        ' Groepeer per dag
        If p.PerDag Then
            ' Name, Nummer, Looncode and Dagtaak come from the group's first line. When several
            ' wage codes map to the same export code, only the first wage code is kept. Results
            ' are sorted by name, then date, then export code.
            Return l.GroupBy(Function(x) (x.Item1.MedewerkerId, x.Item1.Datum, x.Item2)).
                Select(Function(g) (New LoonRegel With {
                    .MedewerkerId = g.Key.Item1,
                    .Naam = g.First.Item1.Naam,
                    .Nummer = g.First.Item1.Nummer,
                    .Datum = g.Key.Item2,
                    .Looncode = g.First.Item1.Looncode,
                    .Uren = g.Sum(Function(x) x.Item1.Uren),
                    .Dagtaak = g.First.Item1.Dagtaak
                }, g.Key.Item3)).
                OrderBy(Function(x) x.Item1.Naam).ThenBy(Function(x) x.Item1.Datum).ThenBy(Function(x) x.Item2).
                Select(Function(x) (x.Item1, x.Item2)).ToList

        Else
            ' Tel uren en dagtaak
            Return l.GroupBy(Function(x) (x.Item1.MedewerkerId, x.Item2)).
                Select(Function(g) (New LoonRegel With {
                    .MedewerkerId = g.Key.Item1,
                    .Naam = g.First.Item1.Naam,
                    .Nummer = g.First.Item1.Nummer,
                    .Datum = New Date(m.Jaar, m.Maand, 1),
                    .Looncode = g.First.Item1.Looncode,
                    .Uren = g.Sum(Function(x) x.Item1.Uren),
                    .Dagtaak = g.Sum(Function(x) x.Item1.Uren) / Math.Max(0.01, g.Sum(Function(x) x.Item1.Uren / Math.Max(0.01, x.Item1.Dagtaak)))
                }, g.Key.Item2)).
                OrderBy(Function(x) x.Item1.Naam).ThenBy(Function(x) x.Item2).
                Select(Function(x) (x.Item1, x.Item2)).ToList

        End If
    End Function

    Public Shared Function Maak(p As LoonProfiel, m As LoonMaand) As String

        ' Scheidingsteken en nummer formatting
        Dim scheiding As String = If(p.Scheiding = "\t" OrElse p.Scheiding = "TAB", vbTab, p.Scheiding)
        ' The invariant culture's format is read-only, so a writable clone is changed instead.
        Dim numfmt = CType(CultureInfo.InvariantCulture.NumberFormat.Clone(), NumberFormatInfo)
        ' Any Decimaal value other than "," gives a period.
        numfmt.NumberDecimalSeparator = If(p.Decimaal = ",", ",", ".")

        ' Uses CSV-style quoting. A field that contains the separator, a double quote or a line
        ' feed is wrapped in quotes, with inner quotes doubled. With an empty separator nothing is
        ' quoted.
        Dim haakjes As Func(Of String, String) =
            Function(s)
                s = If(s, "")
                If scheiding <> "" AndAlso
                   (s.Contains(scheiding) OrElse s.Contains("""") OrElse s.Contains(vbLf)) Then
                    Return """" + s.Replace("""", """""") + """"
                End If
                Return s
            End Function

        Dim z = Groepeer(p, m)
        Dim b As New System.Text.StringBuilder
        ' A "Leeg" column gives an empty header cell. Unknown column names still appear in the
        ' header but give empty values below.
        If p.MetKop Then b.Append(String.Join(scheiding, p.Kolommen.Select(Function(k) haakjes(If(k = "Leeg", "", k))))).Append(vbCrLf)
        For Each r In z
            Dim loon = r.Item1

            Dim regel As String = String.Join(scheiding, p.Kolommen.Select(Function(k)
                                                                               Select Case k
                                                                                   Case "Werknemernummer" : Return loon.Nummer
                                                                                   Case "Naam" : Return loon.Naam
                                                                                   ' Monthly rows carry the first of the month as their
                                                                                   ' date, so the column is left empty unless the
                                                                                   ' export is per day.
                                                                                   Case "Datum" : Return If(p.PerDag, (loon.Datum.ToString(p.DatumFormaat, CultureInfo.InvariantCulture)), "")
                                                                                   Case "Jaar" : Return m.Jaar.ToString(CultureInfo.InvariantCulture)
                                                                                   Case "Maand" : Return m.Maand.ToString(CultureInfo.InvariantCulture)
                                                                                   Case "Code" : Return r.Item2
                                                                                   Case "Looncode" : Return loon.Looncode.ToString(CultureInfo.InvariantCulture)
                                                                                   Case "Omschrijving" : Return m.LooncodeNaam(loon.Looncode)
                                                                                   ' For example, 7.5 hours with a "," decimal gives
                                                                                   ' "7,5", and 8 gives "8".
                                                                                   Case "Uren" : Return Math.Round(loon.Uren, 2).ToString("0.##", numfmt)
                                                                                   ' Divides hours by Dagtaak, with a floor of 0.01
                                                                                   ' against zero. In monthly mode Dagtaak is hours
                                                                                   ' divided by summed per-line days. So 8h at Dagtaak
                                                                                   ' 8 plus 4h at Dagtaak 4 gives 12/(1+1)=6, and here
                                                                                   ' 12/6=2 days.
                                                                                   Case "Dagen" : Return Math.Round(loon.Uren / Math.Max(0.01, loon.Dagtaak), 2).ToString("0.##", numfmt)
                                                                                   Case Else : Return ""
                                                                               End Select
                                                                           End Function).Select(haakjes))
            ' Every row, including the last, ends with CRLF.
            b.Append(regel).Append(vbCrLf)
        Next
        Return b.ToString
    End Function
End Class
End Namespace
