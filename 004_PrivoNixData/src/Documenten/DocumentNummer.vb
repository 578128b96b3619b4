' Derives the next document number from the highest existing one. It increments one run of digits,
' keeps that run's width with leading zeros, and leaves the surrounding text unchanged.
Namespace Documenten
    Public Module DocumentNummer

        Public Function Volgende(hoogste As String, Optional vandaag As Date = Nothing) As String
            ' An omitted Date arrives as its default value, which is replaced by today.
            If vandaag = Nothing Then vandaag = Date.Today
            Dim trimmed = If(hoogste, "").Trim

            ' An empty or null input starts a series made of the two-digit year followed by 0001.
            If trimmed = "" Then Return vandaag.ToString("yy") & "0001"

            ' "0099" becomes "0100"; "999" becomes "1000" because PadLeft never shortens.
            If trimmed.All(AddressOf Char.IsDigit) Then
                Return (Long.Parse(trimmed) + 1).ToString.PadLeft(trimmed.Length, "0"c)
            ElseIf Char.IsDigit(trimmed(0)) Then

                ' For leading digits, only that run is incremented: "0042A" becomes "0043A".
                Dim digits = trimmed.TakeWhile(AddressOf Char.IsDigit).Count
                Dim gedeelte1 = trimmed.Substring(0, digits)
                Return (Long.Parse(gedeelte1) + 1).ToString.PadLeft(digits, "0"c) & trimmed.Substring(digits)
            Else

                Dim splitsIndex = trimmed.Length
                ' Scans back from the end to find trailing digits: "INV009" becomes "INV010".
                While splitsIndex > 0 AndAlso Char.IsDigit(trimmed.Chars(splitsIndex - 1))
                    splitsIndex -= 1
                End While

                If splitsIndex = trimmed.Length Then
                    ' With no digits at all, "1" is appended: "ABC" becomes "ABC1".
                    Return trimmed & 1
                Else
                    Dim gedeelte1 = trimmed.Substring(splitsIndex)
                    Dim gedeelte2 = trimmed.Substring(0, splitsIndex)
                    Return gedeelte2 & (Long.Parse(gedeelte1) + 1).ToString.PadLeft(gedeelte1.Length, "0"c)
                End If
            End If
        End Function

    End Module
End Namespace
