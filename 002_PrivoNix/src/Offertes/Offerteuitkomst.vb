Namespace Offertes
    Public Module Offerteuitkomst

        Public Const Lopend As String = "Lopend"
        Public Const Gewonnen As String = "Gewonnen"
        Public Const Verloren As String = "Verloren"
        Public Const Geannuleerd As String = "Geannuleerd"

        ''' <summary>
        ''' Leidt de uitkomst af uit de omschrijving van de status.
        ''' Tolerant voor talen (NL, FR, EN) en variaties.
        ''' </summary>
        ''' <param name="omschrijving">De omschrijving van de status, bv. "Won", "Gewonnen", "Besteld"</param>
        Public Function Van(omschrijving As String) As String
            ' Nothing becomes empty text and yields Lopend. Invariant lowercasing makes every
            ' keyword match regardless of case.
            Dim o = (If(omschrijving, "")).ToLowerInvariant()
            ' Order matters: "niet goedgekeurd" contains "goedgekeurd", so the lost check must run
            ' before the won check or rejected quotes would count as won.
            If {"cancel", "annul"}.Any(Function(x) o.Contains(x)) Then Return Geannuleerd
            If {"verloren", "perdu", "lost", "niet goedgekeurd",
                "afgewezen", "refus", "rejected"}.Any(Function(x) o.Contains(x)) Then Return Verloren
            If {"won", "gewonnen", "gagn", "besteld", "order", "goedgekeurd",
                "akkoord", "approuv", "accept"}.Any(Function(x) o.Contains(x)) Then Return Gewonnen
            Return Lopend
        End Function

    End Module
End Namespace
