' Checks recently made documents of one kind by rendering each again in a given house style to a
' PDF in a temporary folder, reading the PDF's text back, and testing that key values taken from
' the database appear in it. RecenteAsync supplies the document numbers, MaakAsync writes each
' PDF, PdfPig extracts the words and Dapper reads the expected values. Every problem becomes one
' message in the returned list, and the temporary folder is removed afterwards.
Imports System.IO
Imports PrivoNix.Documenten
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports UglyToad.PdfPig

Partial Public Class SjabloonAfdrukken
  Implements IAfdrukken, IHuisstijlen

  ' Bij controle worden er 3 documenten aangemaakt/bewerkt
  Const CONTROLEMARGE = 3

  ''' <summary>
  ''' Controleert recente documenten op juistheid.
  ''' </summary>
  ''' <param name="soort">Hetgeen te controleren. Bijv. "factuur" of "offerte"</param>
  ''' <param name="stijl">Een van de aan te maken huisstijlen</param>
  Public Async Function ControleerAsync(soort As DocumentSoort, stijl As Huisstijl, Optional bedrijfId As Integer = -1) As Task(Of List(Of String)) Implements IHuisstijlen.ControleerAsync

    Dim controleFouten As New List(Of String)

    Dim layoutsoortDoc = Layoutsoorten.Van(soort)
    ' An unknown document kind checks nothing and returns an empty list.
    If layoutsoortDoc Is Nothing Then Return controleFouten
    Dim naam = layoutsoortDoc.Woord

    ' Vind recente documenten
    Dim recenten = Await RecenteAsync(layoutsoortDoc.Sleutel, CONTROLEMARGE, bedrijfId)

    ' The GUID in "N" format gives each run its own folder, so parallel checks never share files.
    Dim temp = Path.Combine(Path.GetTempPath(), "PrivoNix", $"controle-{Guid.NewGuid:N}")
    Try
      For Each nummer In recenten

        ' A non-empty Fout is reported as an error and the text checks for that document are
        ' skipped.
        Dim resultaat = Await MaakAsync(soort, nummer, stijl, True, False, Path.Combine(temp, nummer & ".pdf"), False, False)
        If resultaat.Fout <> "" Then
          controleFouten.Add($"{Char.ToUpper(naam(0))}{naam.Substring(1)} {nummer}: {resultaat.Fout}")
          Continue For
        End If

        Dim tekst As String
        Using doc = PdfDocument.Open(resultaat.PdfPad)
          ' Words are joined without separators, so comparisons below must also ignore spaces and
          ' punctuation.
          tekst = String.Join("", doc.GetPages.SelectMany(Function(p) p.GetWords).Select(Function(w) w.Text))
        End Using

        If layoutsoortDoc.Sleutel <> "factuur" Then
          Dim bedrijfsnaam As String
          Using db = Await _db.OpenAsync()
            bedrijfsnaam = Await db.ExecuteScalarAsync(Of String)(
              $"SELECT ISNULL(name, N'') FROM TALTENIX.{Tabel(layoutsoortDoc.Sleutel)} WHERE id = @nummer",
              New With {.nummer = nummer}
            )
          End Using
          ' ExecuteScalarAsync yields Nothing when no row matches, which is treated as having no
          ' name.
          If bedrijfsnaam Is Nothing Then bedrijfsnaam = ""

          ' Keeps only letters and digits, so "AB-12 3" becomes "AB123".
          Dim clean = Function(x As String) New String(If(x, "").Where(Function(c) Char.IsLetterOrDigit(c)).ToArray)
          Dim tekstVrij = clean(tekst)
          Dim onvermeld As New List(Of String)
          If Not tekstVrij.Contains(clean(nummer)) Then onvermeld.Add("het nummer")
          Dim bedrijfsnaamVrij = clean(bedrijfsnaam)
          If bedrijfsnaamVrij <> "" Then
            ' Only the first 12 cleaned characters must appear, so a long name that is cut off on
            ' the PDF still matches.
            If Not tekstVrij.Contains(If(bedrijfsnaamVrij.Length > 12, bedrijfsnaamVrij.Substring(0, 12), bedrijfsnaamVrij)) Then onvermeld.Add($"de naam van de {layoutsoortDoc.Relatie}")
          End If

          If onvermeld.Count > 0 Then
            controleFouten.Add($"Op {naam} {nummer} ontbreekt {String.Join(", ", onvermeld)}.")
            Continue For
          End If

        Else
          Dim details As (Datum As Date?, Bedrag As Double, Btw As String, Bedrijf As String, Taal As Integer)
          Using db = Await _db.OpenAsync
            ' QuerySingleAsync throws unless exactly one invoice of type 1 matches. The VAT number
            ' comes from the invoice company when one is set, otherwise from the system row, and
            ' language 0 or NULL becomes 1.
            details = Await db.QuerySingleAsync(Of (Date?, Double, String, String, Integer))(
            "
SELECT i.date, ISNULL(i.total_price, 0), ISNULL(CASE WHEN ISNULL(i.invoice_company, 0) <> 0
           THEN (SELECT TOP (1) vat FROM TALTENIX.invoice_companies WHERE id = i.invoice_company) END, (SELECT TOP (1) VAT FROM TALTENIX.[system])),
       ISNULL(i.name, N''), ISNULL(NULLIF(i.language, 0), 1)
FROM TALTENIX.invoice AS i WHERE i.id = @nummer AND i.type = 1",
            New With {.nummer = nummer}
            )
          End Using

          ' Commas are kept here so the decimal part of amounts stays distinct: "1.234,50" becomes
          ' "1234,50".
          Dim clean = Function(x As String) New String(If(x, "").Where(Function(c) Char.IsLetterOrDigit(c) OrElse c = ","c).ToArray)
          Dim tekstVrij = clean(tekst)
          Dim onvermeld As New List(Of String)
          If Not tekstVrij.Contains(clean(nummer)) Then onvermeld.Add($"het factuurnummer")
          ' The slashes in the dd/MM/yyyy date are removed by clean, so only its eight digits are
          ' compared.
          If details.Item1.HasValue AndAlso Not tekstVrij.Contains(clean(details.Item1.Value.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture))) Then onvermeld.Add("de factuurdatum")
          If clean(details.Btw) = "" Then
            onvermeld.Add("het btw-nummer van je bedrijf (niet ingevuld in TALTENIX, Bedrijfsgegevens facturatiebedrijven)")
          ElseIf Not tekstVrij.Contains(clean(details.Btw)) Then
            onvermeld.Add($"het btw-nummer van je bedrijf")
          End If

          Dim bedrijfsnaamVrij = clean(details.Bedrijf)
          If bedrijfsnaamVrij <> "" Then
            If Not tekstVrij.Contains(If(bedrijfsnaamVrij.Length > 12, bedrijfsnaamVrij.Substring(0, 12), bedrijfsnaamVrij)) Then onvermeld.Add("de naam van de klant")
          End If

          Dim bedrag = Math.Round(details.Bedrag, 2, MidpointRounding.AwayFromZero)
          ' The total is rounded away from zero to two decimals and formatted with the culture of
          ' the document language: 1234.5 with comma decimals gives "1.234,50", which is cleaned
          ' to "1234,50".
          If Not tekstVrij.Contains(clean(bedrag.ToString("N2", Documenttaal.Cultuur(details.Taal)))) Then onvermeld.Add("het totaal")

          If onvermeld.Count > 0 Then
            controleFouten.Add($"Op factuur {nummer} ontbreekt {String.Join(", ", onvermeld)}.")
          End If
        End If


      Next
    Finally
      Try
        ' Errors while deleting are ignored, so cleanup never replaces the result or an exception
        ' already in flight.
        If Directory.Exists(temp) Then Directory.Delete(temp, True)
      Catch
      End Try
    End Try

    Return controleFouten

  End Function

End Class
