''' <summary>Opmaak van getallen en bedragen voor de gebruikersvensters.</summary>
Public Module Fmt
    Private ReadOnly Nl As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo("nl-BE")
    ''' <summary>Bedrag op euro, zonder centen, met duizendtallen.</summary>
    Public Function Euro(v As Double) As String
        ' Amounts that round to zero, such as -0.4, show as "€ 0" without a minus sign.
        Return (If(v < -0.5, "−€ ", "€ ")) & Math.Abs(v).ToString("N0", Nl)
    End Function
    Public Function Euro(v As Double?) As String
        If Not v.HasValue Then Return "—"
        Return Euro(v.Value)
    End Function
    ''' <summary>Prijs op euro, met twee decimalen en duizendtallen.</summary>
    Public Function Prijs(v As Double) As String
        ' As with Euro, the cutoff sits at half the last shown digit.
        Return (If(v <= -0.005, "−€ ", "€ ")) & Math.Abs(v).ToString("N2", Nl)
    End Function
    ''' <summary>Kort bedrag op euro voor totalen en meters (k = duizend, mln of M = miljoen).</summary>
    Public Function EuroKort(v As Double) As String
        Dim w = Math.Abs(v)
        Dim t = If(v < 0, "−", "")
        ' For example, 2,500,000 gives "€ 2,5 mln", 12,345 gives "€ 12 k", 1,500 gives "€ 1,5 k"
        ' and 999 gives "€ 999". Any negative value keeps its minus sign, even when it rounds to
        ' 0.
        If w >= 1000000 Then
            Return $"{t}€ {(w / 1000000).ToString("0.#", Nl)}" & If(Vertaling.IsFrans, " M", " mln")
        ElseIf w >= 10000 Then
            Return $"{t}€ {(w / 1000).ToString("0", Nl)} k"
        ElseIf w >= 1000 Then
            Return $"{t}€ {(w / 1000).ToString("0.#", Nl)} k"
        End If
        Return $"{t}€ {w.ToString("0", Nl)}"
    End Function
    ''' <summary>Korte naam: het eerste deel voluit, daarna één initiaal per volgend deel.</summary>
    Public Function KortNaam(naam As String) As String
        ' Null gives "". Names starting with "(" are returned unchanged.
        If String.IsNullOrWhiteSpace(naam) OrElse naam.StartsWith("(") Then Return If(naam, "")
        Dim delen = naam.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If delen.Length = 1 Then Return delen(0)
        ' For example, "Jan van Peeters" gives "Jan V.P.". Only plain spaces split parts.
        Return delen(0) & " " & String.Concat(delen.Skip(1).Select(Function(d) CStr(Char.ToUpperInvariant(d(0))) & "."))
    End Function
    ''' <summary>Percentage, «20,5 %» of een lege streep wanneer het ontbreekt.</summary>
    Public Function Pct(v As Double?, Optional decimalen As Integer = 1) As String
        If Not v.HasValue Then Return "—"
        Return v.Value.ToString("N" & decimalen, Nl) & " %"
    End Function
    ''' <summary>Geheel getal met duizendtallen, zonder euroteken.</summary>
    Public Function Getal(v As Double) As String
        Return v.ToString("N0", Nl)
    End Function
    ''' <summary>Datum als «dd/MM/yyyy», een lege streep wanneer ze ontbreekt.</summary>
    Public Function Datum(v As Date?) As String
        If Not v.HasValue Then Return "—"
        Return v.Value.ToString("dd/MM/yyyy", Nl)
    End Function
    ''' <summary>Maand in het kort, in het Frans of het Nederlands: «mei 26».</summary>
    Public Function MaandKort(v As Date) As String
        Return v.ToString("MMM yy", If(Vertaling.IsFrans,
            System.Globalization.CultureInfo.GetCultureInfo("fr-BE"), Nl))
    End Function
End Module
