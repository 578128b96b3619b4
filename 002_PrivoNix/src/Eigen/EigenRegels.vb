' Turns readable names into storage keys, checks the structure of a user-defined table, and
' converts each entered value between a fixed stored form and a displayed form by field kind.
' Controle both validates and fills in a blank table key, singular name and field keys, so it
' changes the table and belongs before any rows are checked. ControleRij uses Normaliseer to test
' each row value, and Toon reads the stored form back. Numbers are stored in invariant culture and
' dates as yyyy-MM-dd, which is exactly what Toon parses.
Imports System.Globalization

Namespace Eigen
''' <summary>
''' Vaste regels rond de eigen tabellen: de sleutel van een veld of tabel
''' en het normaliseren/controleren van wat de gebruiker invult.
''' </summary>
Public NotInheritable Class EigenRegels
    ''' <summary>
    ''' Belgian Dutch culture that Toon uses for comma decimals, dot grouping and dd/MM/yyyy dates.
    ''' </summary>
    Private Shared ReadOnly Nl As CultureInfo = CultureInfo.GetCultureInfo("nl-BE")

    ''' <summary>
    ''' Private constructor: the class only offers shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    '==================== SLEUTELS ====================

    ''' <summary>Een technische sleutel uit een leesbare naam: kleine letters, cijfers, _.</summary>
    Public Shared Function MaakSleutel(naam As String) As String
        ' FormD splits an accented letter into its base letter plus a combining mark, which the
        ' loop then skips; "Café Nr.1" becomes "cafe_nr_1".
        Dim ontdaan As String =
            (If(naam, "")).Normalize(Text.NormalizationForm.FormD) 'ontvet letters (é → e)
        Dim sb As New Text.StringBuilder
        For Each c In ontdaan.ToLowerInvariant
            If CharUnicodeInfo.GetUnicodeCategory(c) = UnicodeCategory.NonSpacingMark Then Continue For
            If (c >= "a"c AndAlso c <= "z"c) OrElse
                    (c >= "0"c AndAlso c <= "9"c) Then
                sb.Append(c)
            ElseIf sb.Length > 0 AndAlso sb(sb.Length - 1) <> "_"c Then
                sb.Append("_"c)
            End If
        Next
        Dim s As String = sb.ToString.Trim("_"c)
        ' Keys must start with a letter: "2024 Plan" becomes "v_2024_plan", and input with no
        ' letters or digits becomes "v_", trimmed to "v" below.
        If s = "" OrElse Char.IsDigit(s(0)) Then s = "v_" & s 'altijd met een letter
        ' Capped at 40 characters, the same limit IsGeldigeSleutel checks.
        Return Left(s.TrimEnd("_"c), 40)
    End Function

    Private Shared Function Left(s As String, n As Integer) As String
        Return If(s.Length > n, s.Substring(0, n), s)
    End Function

    Public Shared Function IsGeldigeSleutel(s As String) As Boolean
        ' Char.IsLetter plus the All check together force the first character to be a to z.
        Return Not String.IsNullOrEmpty(s) AndAlso s.Length <= 40 AndAlso
            Char.IsLetter(s(0)) AndAlso
            s.All(Function(c) (c >= "a"c AndAlso c <= "z"c) OrElse
                              (c >= "0"c AndAlso c <= "9"c) OrElse c = "_"c)
    End Function

    '==================== CONTROLE ====================

    ''' <summary>De fouten in de tabelstructuur als één zin, of leeg.</summary>
    Public Shared Function Controle(t As EigenTabel) As String
        Dim fouten As New List(Of String)
        If String.IsNullOrWhiteSpace(t.Naam) Then fouten.Add("Geef de tabel een naam.")
        ' A blank table key is filled from the name before it is validated, so this changes t.
        If String.IsNullOrWhiteSpace(t.Sleutel) Then t.Sleutel = MaakSleutel(t.Naam)
        If Not IsGeldigeSleutel(t.Sleutel) Then
            fouten.Add(VertaalFuncties.VtF($"De sleutel '{t.Sleutel}' mag enkel kleine letters, cijfers en _ bevatten en moet met een letter beginnen."))
        End If
        If String.IsNullOrWhiteSpace(t.Enkelvoud) Then t.Enkelvoud = t.Naam
        If t.Koppeling <> "" AndAlso t.Koppeling <> "relatie" AndAlso t.Koppeling <> "project" Then
            fouten.Add(VertaalFuncties.VtF($"Onbekende koppeling '{t.Koppeling}'."))
        End If
        If t.Velden.Count = 0 Then fouten.Add("Geef de tabel minstens één veld.")
        ' Case-insensitive; the first loop records every explicit key so generated keys below
        ' never take one, and it reports duplicates that differ only in case.
        Dim gezien As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each v In t.Velden.Where(Function(x) Not String.IsNullOrEmpty(x.Sleutel))
            If Not gezien.Add(v.Sleutel) Then
                fouten.Add(VertaalFuncties.VtF($"Twee velden met dezelfde sleutel '{v.Sleutel}'."))
            End If
        Next
        For Each v In t.Velden
            If String.IsNullOrWhiteSpace(v.Label) Then
                fouten.Add("Elk veld heeft een naam nodig.") : Continue For
            End If
            If String.IsNullOrEmpty(v.Sleutel) Then
                ' With "prijs" taken this tries "prijs_2", then "prijs_3"; the base is cut so base
                ' plus suffix stays within 40 characters.
                Dim basis = MaakSleutel(v.Label), k = basis, i = 2
                While gezien.Contains(k)
                    k = Left(basis, 40 - ("_" & i).Length) & "_" & i : i += 1
                End While
                v.Sleutel = k : gezien.Add(k)
            End If
            If Not IsGeldigeSleutel(v.Sleutel) Then
                fouten.Add(VertaalFuncties.VtF($"Veld '{v.Label}': ongeldige sleutel '{v.Sleutel}'."))
            End If
            If Not VeldSoort.Alle.Any(Function(x) x.Item1 = v.Soort) Then
                fouten.Add(VertaalFuncties.VtF($"Veld '{v.Label}': onbekende soort '{v.Soort}'."))
            End If
            If v.Soort = "keuze" AndAlso v.KeuzeLijst.Count = 0 Then
                fouten.Add(VertaalFuncties.VtF($"Veld '{v.Label}': vul de keuzes in (één per regel)."))
            End If
        Next
        ' Distinct keeps a message such as a repeated missing-label error from appearing more than
        ' once.
        Return String.Join(" ", fouten.Distinct)
    End Function

    '==================== WAARDEN ====================

    ''' <summary>
    ''' Eén invoer omzetten naar de vaste opslagvorm, naar de soort van
    ''' het veld. Leeg blijft leeg; onleesbaar geeft <c>Nothing</c>.
    ''' </summary>
    Public Shared Function Normaliseer(soort As String, invoer As String) As String
        Dim t As String = If(invoer, "").Trim
        ' Empty input stays empty, which callers tell apart from Nothing for unreadable input.
        If t = "" Then Return ""
        Select Case soort
            Case "getal", "bedrag"
                Dim g As Decimal
                Dim m As CultureInfo = CultureInfo.GetCultureInfo("nl-BE")
                Dim s = t.Replace("€", "").Replace(" ", "").Trim
                ' With a comma the nl-BE rules apply, so "1.234,5" is stored as "1234.5"; without
                ' one, the invariant rules read "1.234" as 1.234.
                If s.Contains(",") Then
                    Return If(Decimal.TryParse(s, NumberStyles.Number, m, g), g.ToString(CultureInfo.InvariantCulture), Nothing)
                Else
                    Return If(Decimal.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, g),
                        g.ToString(CultureInfo.InvariantCulture), Nothing)
                End If
            Case "datum"
                Dim d As Date
                ' Only these exact formats are accepted; "5/3/2024" is stored as "2024-03-05".
                Return If(Date.TryParseExact(t, {"yyyy-MM-dd", "d/M/yyyy", "d-M-yyyy", "d/M/yy", "d.M.yyyy"},
                                             CultureInfo.InvariantCulture, DateTimeStyles.None, d),
                          d.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), Nothing)
            Case "janee"
                Select Case t.ToLowerInvariant
                    Case "1", "ja", "j", "true", "waar", "x" : Return "1"
                    Case "0", "nee", "n", "false", "onwaar" : Return "0"
                    Case Else : Return Nothing
                End Select
            Case "klant"
                Dim id As Integer
                ' NumberStyles.None rejects signs, spaces and separators, and zero is rejected as
                ' well.
                Return If(Integer.TryParse(t, NumberStyles.None, CultureInfo.InvariantCulture, id) AndAlso id > 0,
                          id.ToString(CultureInfo.InvariantCulture), Nothing)
            ' Other kinds, including keuze, are stored trimmed but unchanged; keuze values are
            ' checked in ControleRij.
            Case Else
                Return t
        End Select
    End Function

    ''' <summary>De lezer-vorm van een waarde zoals in het raster te zien.</summary>
    Public Shared Function Toon(v As EigenVeld, r As EigenRij) As String
        Dim w As String = r.Waarde(v.Sleutel)
        ' In VB a Nothing string also equals "", so a missing value shows as empty.
        If w = "" Then Return ""
        Select Case v.Soort
            Case "getal"
                Dim g As Decimal
                ' 1234.5 shows as "1.234,5" here and as "€ 1.234,50" for a bedrag; a value that
                ' does not parse is shown raw.
                Return If(Decimal.TryParse(w, NumberStyles.Number, CultureInfo.InvariantCulture, g),
                          g.ToString("#,##0.####", Nl), w)
            Case "bedrag"
                Dim g As Decimal
                Return If(Decimal.TryParse(w, NumberStyles.Number, CultureInfo.InvariantCulture, g),
                          g.ToString("€ #,##0.00", Nl), w)
            Case "datum"
                Dim d As Date
                Return If(Date.TryParseExact(w, "yyyy-MM-dd", CultureInfo.InvariantCulture,
                          DateTimeStyles.None, d), d.ToString("dd/MM/yyyy", Nl), w)
            Case "janee"
                ' Any stored value other than "1" shows as Nee.
                Return If(w = "1", "Ja", "Nee")
            Case "klant", "project"
                Dim naam As String = Nothing
                ' Shows the name found under the field key in r.Namen, falling back to the stored
                ' id.
                Return If(r.Namen.TryGetValue(v.Sleutel, naam), naam, w)
            Case Else
                ' Keeps multi-line text on one grid line: CR is dropped and each LF becomes " · ".
                Return w.Replace(vbCr, "").Replace(vbLf, " · ")
        End Select
    End Function

    ''' <summary>De fouten in één regel als één zin, of leeg.</summary>
    Public Shared Function ControleRij(t As EigenTabel, r As EigenRij) As String
        Dim fouten As New List(Of String)
        ' A missing relation id counts as 0 and so fails the check.
        If t.Koppeling = "relatie" AndAlso r.RelatieId.GetValueOrDefault <= 0 Then fouten.Add("Kies de klant of leverancier.")
        If t.Koppeling = "project" AndAlso String.IsNullOrWhiteSpace(r.ProjectId) Then fouten.Add("Kies het project.")
        For Each v In t.Velden
            Dim w As String = r.Waarde(v.Sleutel)
            If w = "" Then
                If v.Verplicht Then fouten.Add(VertaalFuncties.VtF($"Vul '{v.Label}' in."))
            ElseIf Normaliseer(v.Soort, w) Is Nothing Then
                fouten.Add(
                    If(v.Soort = "datum", VertaalFuncties.VtF($"'{v.Label}' is geen geldige datum."),
                    If(v.Soort = "janee", VertaalFuncties.VtF($"'{v.Label}' moet ja of nee zijn."),
                    VertaalFuncties.VtF($"'{v.Label}' is geen geldig getal."))))
            ElseIf v.Soort = "keuze" AndAlso
                     Not v.KeuzeLijst.Contains(w, StringComparer.OrdinalIgnoreCase) Then
                fouten.Add(VertaalFuncties.VtF($"'{w}' is geen keuze van '{v.Label}'."))
            End If
        Next
        ' Unlike Controle, repeated messages are not removed here.
        Return String.Join(" ", fouten)
    End Function

End Class
End Namespace
