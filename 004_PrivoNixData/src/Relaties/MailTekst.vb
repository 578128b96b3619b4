' Turns raw mail text into a readable message and converts between text and HTML. ZonderCitaat
' first strips a sender banner, then cleans the text with Opgekuist, then cuts at the first line
' that marks quoted history. HandtekeningenWeg edits a set of messages in place: per sender it
' removes a trailing block that matches an earlier message from the same address. All patterns are
' shared, read-only regexes, and the class has only shared members.
Imports PrivoNix.Relaties
Imports System.Net
Imports System.Text.RegularExpressions

Namespace Relaties
''' <summary>
''' Maakt van de ruwe tekst van een mail een leesbaar bericht.
''' Coupeert: de citaatgrens zoeken (citaatregel, kop-blok, "op … schreef"-
''' regel, voorwaartse lijn, afzender-met-adres), afzendersbanners en
''' herhaalde handtekeningen verwijderen.
''' </summary>
Public NotInheritable Class MailTekst
    ''' <summary>
    ''' The private constructor prevents instances; every member is shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' A "From:"-style line marks a quoted header only when ZonderCitaat also finds a follow-up
    ''' header line just below it.
    ''' </summary>
    Private Shared ReadOnly Kop As New Regex(
    "^\s*(van|from|de|von)\s*:\s*.+", RegexOptions.IgnoreCase)
    Private Shared ReadOnly KopVervolg As New Regex(
    "^\s*(verzonden|sent|envoyé|gesendet|datum|date|aan|to|onderwerp|subject)\s*:", RegexOptions.IgnoreCase)
    ''' <summary>
    ''' Matches lines like "On … wrote:", with 4 to 200 characters between the opening word and the
    ''' verb.
    ''' </summary>
    Private Shared ReadOnly Schreef As New Regex(
    "^\s*(op|on|le|am)\s.{4,200}(schreef|wrote|a écrit|schrieb)\b.*:?\s*$", RegexOptions.IgnoreCase)
    Private Shared ReadOnly Lijn As New Regex(
    "^\s*(-{2,}\s*(original message|oorspronkelijk bericht|oorspronkelijk e-mailbericht|message d'origine|doorgestuurd bericht|forwarded message|ursprüngliche nachricht)\s*-{2,}|_{10,})\s*$", RegexOptions.IgnoreCase)
    ''' <summary>
    ''' Matches a line ending in an address in angle brackets and a colon, preceded by a four-digit
    ''' run. The match is case-sensitive.
    ''' </summary>
    Private Shared ReadOnly MetAdres As New Regex(
    "^.{6,200}\d{4}.{0,60}<[^<>\s]+@[^<>\s]+>\s*:\s*$")

    ''' <summary>
    ''' Banner "External (x@y)" boven een bericht.
    ''' </summary>
    Private Shared ReadOnly Extern As New Regex(
    "^\s*(External|Extern|Externe afzender)\s*\([^)]*@[^)]*\)\s*$", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Verwijdert een banner in de eerste regels van het bericht, samen
    ''' met alles wat erboven staat.
    ''' </summary>
    Public Shared Function ZonderBanner(ByVal tekst As String) As String
        Dim regels As List(Of String)

        ' CRLF is folded to LF before splitting. An empty or null text still yields one empty
        ' line, so the loop below always runs.
        regels = (If(tekst, "").Replace(vbCrLf, vbLf).
            Split(vbLf.Single).ToList)
        ' Only indices 0 to 12 are checked, so a banner further down stays in the text.
        For i As Integer = 0 To Math.Min(12, regels.Count - 1)
            If Extern.IsMatch(regels(i)) Then
                Dim einde As Integer = i

                ' Vervolgregels binnen vijf regels: spamfilter-info (phish-
                ' inschatting, graymail) hoort bij hetzelfde bannerblok en
                ' gaat mee weg
                For v As Integer = i + 1 To Math.Min(i + 5, regels.Count - 1)
                    If regels(v).Contains("Phish", StringComparison.OrdinalIgnoreCase) OrElse
                            regels(v).Contains("Graymail", StringComparison.OrdinalIgnoreCase) Then einde = v
                Next
                ' The banner, everything above it and any spam-filter lines are dropped. When no
                ' banner is found, the original text comes back unnormalised.
                Return String.Join(vbLf, regels.Skip(einde + 1)).Trim
            End If
        Next
        Return If(tekst, "")
    End Function

    Public Shared Function ZonderCitaat(ByVal tekst As String) As String
        Dim regels As String()

        ' ZonderBanner runs before Opgekuist, so the text is split only after CR characters are
        ' gone and blank runs are collapsed.
        regels = Opgekuist(ZonderBanner(tekst)).Split({vbLf}, StringSplitOptions.None)
        ' Starting at the line count means the whole text is kept when no marker is found.
        Dim einde As Integer = regels.Length

        For i As Integer = 0 To regels.Length - 1
            Dim regel As String = regels(i)

            ' The first marker found wins, and Take(einde) also drops the marker line itself.
            If (regel.TrimStart().StartsWith(">") OrElse
                Lijn.IsMatch(regel) OrElse
                Schreef.IsMatch(regel) OrElse
                MetAdres.IsMatch(regel)) Then
                einde = i
                Exit For
            End If
            ' Math.Min keeps the look-ahead inside the array, and for the last line the range is
            ' empty. For example, "From: X" followed by "Sent: …" cuts at "From".
            If Kop.IsMatch(regel) AndAlso
            Enumerable.Range(i + 1, Math.Min(4, regels.Length - i - 1)).
                Any(Function(j) KopVervolg.IsMatch(regels(j))) Then
                einde = i
                Exit For
            End If
        Next
        Dim ingekort = String.Join(vbLf, regels.Take(einde)).Trim()

        ' If the message starts with quoted text, the cut leaves nothing, so the full cleaned text
        ' is returned instead.
        If ingekort <> "" Then
            Return ingekort
        End If
        Return String.Join(vbLf, regels).Trim
    End Function

    Public Shared Function Opgekuist(ByVal tekst As String) As String
        ' Steps: map CR to LF, drop [cid:…] image placeholders, drop <mailto:…> and <http…> links,
        ' strip trailing spaces and tabs, then collapse three or more newlines into one blank
        ' line.
        Return Regex.Replace(Regex.Replace(Regex.Replace(Regex.Replace(If(tekst, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf),
            "\[cid:[^\]]*\]", ""), "<(mailto|https?):[^>\s]*>", ""),
            "[ \t]+\n", vbLf), "\n{3,}", vbLf & vbLf).Trim()
    End Function

    ''' <summary>
    ''' Identieke handtekeningen verwijderen
    ''' </summary>
    Public Shared Sub HandtekeningenWeg(ByVal berichten As IEnumerable(Of HubspotBericht))
        ' Only external messages that have a sender address take part, grouped by that address
        ' without regard to case.
        For Each g In berichten.Where(Function(b) Not b.IsIntern AndAlso b.Van.Email <> "").
            GroupBy(Function(b) b.Van.Email.ToLowerInvariant())
            ' Messages are ordered by time. The earliest message in each group is left alone, and
            ' each later one is compared with all earlier ones.
            Dim lijst = g.OrderBy(Function(b) b.Tijd).ToList
            For i As Integer = 1 To lijst.Count - 1
                Dim bericht = lijst(i)
                Dim bl = bericht.Tekst.Split(vbLf.Single).ToList
                Dim staart As Integer = 0

                For j As Integer = 0 To i - 1
                    ' The longest tail shared with any earlier message is the one that is removed.
                    staart = Math.Max(staart, GedeeldeStaart(bl,
                        lijst(j).Tekst.Split(vbLf.Single).ToList))
                Next
                If staart >= 3 Then
                    Dim zonderHandtekening As String

                    zonderHandtekening = String.Join(vbLf, bl.Take(bl.Count - staart)).Trim()
                    ' A message that would become empty is left unchanged. Volledig is filled only
                    ' once, so it keeps the text from before any removal.
                    If zonderHandtekening <> "" Then
                        If bericht.Volledig = "" Then bericht.Volledig = bericht.Tekst
                        bericht.Tekst = zonderHandtekening
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' De lengte van de gedeelde staart (identieke regels van het
    ''' eind), alleen als daar drie of meer niet-lege regels in zitten.
    ''' </summary>
    Private Shared Function GedeeldeStaart(ByVal a As List(Of String),
                                ByVal b As List(Of String)) As Integer
        Dim n As Integer = 0, regels As Integer = 0

        ' Lines are compared from the end after trimming. Blank lines count toward n but not
        ' toward regels. For example, a shared tail "Groet", "", "Jan", "Tel" gives n=4 and
        ' regels=3, so the result is 4.
        While n < a.Count AndAlso n < b.Count AndAlso
                a(a.Count - 1 - n).Trim() = b(b.Count - 1 - n).Trim()
            If a(a.Count - 1 - n).Trim() <> "" Then regels += 1
            n += 1
        End While
        If regels < 3 Then Return 0
        Return n
    End Function

    ''' <summary>
    ''' Platte tekst uit een HTML-bericht: style- en scriptblokken en
    ''' opmaak weg, regeleinden bewaard.
    ''' </summary>
    Public Shared Function UitHtml(ByVal html As String) As String
        If String.IsNullOrWhiteSpace(html) Then Return ""
        ' Order matters. Style and script blocks go with their content first; Singleline lets them
        ' span lines, and \1 matches the same tag. Then br and closing block tags become line
        ' breaks, li becomes a bullet, and other tags are removed. Entities are decoded last, so
        ' an encoded "&lt;" survives as text.
        Return Opgekuist(WebUtility.HtmlDecode(
            Regex.Replace(Regex.Replace(Regex.Replace(Regex.Replace(Regex.Replace(
            html, "<(style|script)[^>]*>.*?</\1>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline),
            "<br\s*/?>", vbLf, RegexOptions.IgnoreCase),
            "</(p|div|li|tr|h\d)>", vbLf, RegexOptions.IgnoreCase),
            "<li[^>]*>", "• ", RegexOptions.IgnoreCase),
            "<[^>]+>", "")))
    End Function

    ''' <summary>
    ''' Tekst omzetten naar html, met een citaat gedempt weergegeven
    ''' </summary>
    Public Shared Function NaarMailHtml(ByVal tekst As String) As String
        ' Each cleaned line is HTML-encoded. Lines starting with ">" (after leading spaces) are
        ' greyed, and the lines are joined with <br> inside one styled div.
        Dim regels() As String = Opgekuist(tekst).Split(vbLf.Single)

        Return "<div style=""font-family:Calibri,Arial,sans-serif;font-size:11pt"">" &
            String.Join("<br>", regels.Select(Function(r As String)
                                                  Dim html As String

                                                  html = WebUtility.HtmlEncode(r)
                                                  If r.TrimStart().StartsWith(">") Then
                                                      Return $"<span style=""color:#6b7280"">{html}</span>"
                                                  Else
                                                      Return html
                                                  End If
                                              End Function)) & "</div>"
    End Function

    ''' <summary>
    ''' Tekst omzetten naar html, bij het opstellen van een nieuw bericht:
    ''' een alinea per regel, lege regel blijft een lege alinea
    ''' </summary>
    Public Shared Function NaarHtml(ByVal tekst As String) As String
        ' Opgekuist is not applied here, so blank lines and spacing survive. A whitespace-only
        ' line becomes an empty paragraph holding a <br>.
        Dim regels() As String = (If(tekst, "").Replace(vbCrLf, vbLf).
            Split(vbLf.Single))

        Return String.Join("", regels.Select(Function(r)
                                                 If r.Trim() = "" Then Return "<p><br></p>"
                                                 Return $"<p>{WebUtility.HtmlEncode(r)}</p>"
                                             End Function))
    End Function
End Class
End Namespace
