' Computes the next customer number after a given one by incrementing its last part. Pure digits
' count up, a trailing "digit plus dot" steps that digit, a trailing digit run counts up at the
' same width, and a final letter moves to the next character. Empty input gives an empty string.
Namespace Relaties
''' <summary>
''' Berekent het klantnummer na het huidige.
''' </summary>
Public Module Klantnummer
    Public Function Volgende(ByVal huidig As String) As String
        If String.IsNullOrEmpty(huidig) Then Return ""

        Dim c As Long

        ' Pure digit strings that fit in a Long just count up, e.g. "123" gives "124".
        If huidig.All(AddressOf Char.IsDigit) AndAlso
           Long.TryParse(huidig, c) Then
            Return (c + 1L).ToString()
        End If

        Dim laatste As Char = huidig(huidig.Length - 1)

        ' A number ending in a dot steps the character before the dot: "A3." gives "A4.", and
        ' "A9." gives "A10.".
        If laatste = "."c AndAlso huidig.Length >= 2 Then
            Dim voorlaatste As Char = huidig(huidig.Length - 2)
            If voorlaatste = "9"c Then
                Return huidig.Substring(0, huidig.Length - 2) & "10."
            Else
                Return huidig.Substring(0, huidig.Length - 2) &
                       ChrW(AscW(voorlaatste) + 1) & "."
            End If
        End If

        ' Only the trailing digit run counts up, padded back to its old width: "K0099" gives
        ' "K0100", while "K99" grows to "K100".
        If Char.IsDigit(laatste) Then
            Dim i As Integer = huidig.Length
            While i > 0 AndAlso Char.IsDigit(huidig(i - 1))
                i -= 1
            End While
            Dim prefix As String = huidig.Substring(0, i)
            Dim getal As String = huidig.Substring(i)
            Dim volgend As String = (Long.Parse(getal) + 1L).ToString()
            Return prefix & volgend.PadLeft(getal.Length, "0"c)
        End If

        ' After "z" or "Z" a "1" is appended, e.g. "ABZ" gives "ABZ1"; any other last character
        ' moves to the next code point, "ABC" gives "ABD".
        If Char.ToLowerInvariant(laatste) = "z"c Then
            Return huidig & "1"
        End If

        Return huidig.Substring(0, huidig.Length - 1) & ChrW(AscW(laatste) + 1)
    End Function
End Module
End Namespace
