Imports System.IO
Imports System.Text
Imports System.Globalization
Imports ExcelDataReader

''' <summary>Tabelbestanden (.xlsx, .xls, .csv, .txt) als Werkblad.</summary>
Public Module Tabelbestand

    ''' <summary>Een werkblad: de ingelezen rijen van een tabelbestand, elke als een
    ''' rij tekst.</summary>
    Public Class Werkblad
        Public Property Naam As String = ""
        Public Property Rijen As New List(Of String())

        Public Overrides Function ToString() As String
            Return VTF($"{Naam} ({Rijen.Count} rijen)")
        End Function
    End Class

    ''' <summary>
    ''' Registered once, on the first call to Lees.
    ''' </summary>
    Private _codepagina As Boolean

    ''' <summary>Lees een tabelbestand in als werkbladen: Excel-bestanden (.xlsx en
    ''' .xls) per werkblad, .csv en .txt als een werkblad met de naam van het bestand.
    ''' Lege kolommen achteraan vallen weg, alle rijen krijgen dezelfde breedte, en
    ''' werkbladen zonder ingevulde cel vallen weg.</summary>
    Public Function Lees(pad As String) As List(Of Werkblad)
        ' De oude codepagina's zijn sinds .NET Core niet standaard beschikbaar.
        If Not _codepagina Then
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
            _codepagina = True
        End If
        Dim werkbladen As New List(Of Werkblad)
        ' ReadWrite sharing lets a file be read while another program still has it open for
        ' writing.
        Using bestand As New FileStream(pad, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            ' Only the extension decides; every other file goes to CreateReader as Excel.
            Dim csv =
                {".csv", ".txt"}.Contains(Path.GetExtension(pad).ToLowerInvariant())
            Using lezer = If(csv,
                             ExcelReaderFactory.CreateCsvReader(bestand, New ExcelReaderConfiguration With {
                                 .AutodetectSeparators = New Char() {";"c, ","c, ControlChars.Tab, "|"c}}),
                             ExcelReaderFactory.CreateReader(bestand))
                ' One pass per worksheet; a CSV file yields a single pass.
                Do
                    Dim breedte As Integer
                    Dim w As New Werkblad With {
                        .Naam = If(csv, Path.GetFileNameWithoutExtension(pad), lezer.Name)}
                    Do While lezer.Read()
                        ' FieldCount can differ per row, so rows have different lengths until they
                        ' are evened out below.
                        Dim r(lezer.FieldCount - 1) As String
                        For i = 0 To lezer.FieldCount - 1
                            r(i) = Tekst(lezer.GetValue(i))
                        Next
                        w.Rijen.Add(r)
                    Loop
                    ' De breedte is de laatste ingevulde kolom over alle rijen.
                    breedte = w.Rijen.Select(
                        Function(r) Array.FindLastIndex(r, Function(c) c <> "") + 1).DefaultIfEmpty(0).Max()
                    ' Longer rows are cut to the width and shorter ones filled with empty strings.
                    w.Rijen = w.Rijen.Select(
                        Function(r) r.Take(breedte).Concat(
                            Enumerable.Repeat("", Math.Max(0, breedte - r.Length))).ToArray()).ToList()
                    ' An empty CSV file therefore yields an empty list.
                    If w.Rijen.Any(Function(r) r.Any(Function(c) c <> "")) Then
                        werkbladen.Add(w)
                    End If
                Loop While lezer.NextResult()
            End Using
        End Using
        Return werkbladen
    End Function

    ''' <summary>De celwaarde als leesbare tekst.</summary>
    Private Function Tekst(v As Object) As String
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return ""
        If TypeOf v Is Double Then
            ' Belgian Dutch gives a decimal comma without grouping and at most ten decimals,
            ' trailing zeros dropped; for example, 1234.5 becomes "1234,5" and 3.0 becomes "3".
            Return CDbl(v).ToString("0.##########", CultureInfo.GetCultureInfo("nl-BE"))
        End If
        If TypeOf v Is Date Then
            ' The invariant culture keeps the slashes as written.
            Return CDate(v).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
        End If
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        ' CRLF goes to LF first so it is not doubled, then a lone CR, then every LF becomes CRLF;
        ' for example, "a\nb" becomes "a\r\nb".
        Return Convert.ToString(v, CultureInfo.InvariantCulture) _
            .Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, vbCrLf).Trim()
    End Function

End Module
