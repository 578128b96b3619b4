Namespace Lijsten
Public Class LijstactieUitkomst
    ' De uitkomst geeft aan hoeveel records (regels) de actie heeft gedaan
    Public Property Gedaan As Integer
    Public Property Overgeslagen As New List(Of String)

    ' De tekst die de gebruiker bij de melding ziet
    Public Function Tekst(gedaanWoord As String) As String
        Dim t = $"{Gedaan} {gedaanWoord}."
        If Overgeslagen.Count > 0 Then
            ' At most eight names are listed; with 11 skipped, the rest reads " en nog 3".
            t &= " Overgeslagen: " & String.Join(", ", Overgeslagen.Take(8)) &
                 If(Overgeslagen.Count > 8, $" en nog {Overgeslagen.Count - 8}", "") & "."
        End If
        Return t
    End Function
End Class
End Namespace
