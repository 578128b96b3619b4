Imports PrivoNix.Offertes

''' <summary>Herkent in een ingelezen werkblad de meetstaat: kopregel en kolommen (Meetstaat.Herken).</summary>
Public NotInheritable Class Meetstaatbestand

    Private Sub New()
    End Sub

    Public Shared Function Detecteer(blad As Tabelbestand.Werkblad) As MeetstaatbestandData
        Dim det As New MeetstaatbestandData
        ' A missing or row-less sheet returns unfilled data: Werkblad stays Nothing and Velden
        ' stays empty.
        If blad Is Nothing OrElse blad.Rijen.Count = 0 Then Return det
        det.Werkblad = blad
        det.Herkenning = Meetstaat.Herken(blad.Rijen)
        Dim kop As String() = If(det.HeaderRij >= 0, blad.Rijen(det.HeaderRij), Array.Empty(Of String)())
        For k = 0 To det.Herkenning.Kolommen.Count - 1
            ' Names come trimmed from the header row. Null cells, columns past its end, or no
            ' header at all give "". For example, 5 columns over 3 header cells leave columns 3
            ' and 4 unnamed.
            det.Velden.Add((k, If(k < kop.Length, If(kop(k), "").Trim(), "")))
        Next
        Return det
    End Function

End Class
