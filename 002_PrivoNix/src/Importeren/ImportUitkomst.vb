' Rows are collected as ImportRijUitkomst items in Rijen, and ImportUitkomst counts them per
' action through its default indexer. From those counts, Proef, Melding and NietsGedaan it derives
' an overall outcome and a one-line summary. Labels come from ImportActie.Label, which also
' receives the Proef flag.
Imports System.Runtime.CompilerServices

Namespace Importeren
' Het resultaat van een import: hoe één rij is afgelopen.
Public Class ImportRijUitkomst
    Public Property Nummer As Integer
    Public Property Sleutel As String = ""
    Public Property Actie As String = "nieuw"   ' nieuw, bijgewerkt, ongewijzigd, overgeslagen, fout
    Public Property Wat As String = ""
    Public Property Melding As String = ""
    Public Property Id As String = ""
    Public Property Proef As Boolean

    Public ReadOnly Property ActieTekst As String
        Get
            Return ImportActie.Label(Actie, Proef)
        End Get
    End Property
End Class

' Totaaloverzicht van een import: hoeveel rijen er nieuw, bijgewerkt,
' ongewijzigd, overgeslagen of fout zijn.
Public Class ImportUitkomst
    Public Property Proef As Boolean
    Public Property Rijen As New List(Of ImportRijUitkomst)
    Public Property Melding As String = ""
    Public Property NietsGedaan As Boolean       ' niets geïmporteerd

    Default Public ReadOnly Property Aantal(actie As String) As Integer
        Get
            Return Rijen.Where(Function(r) r.Actie = actie).Count()
        End Get
    End Property

    Public ReadOnly Property Fouten As Integer
        Get
            Return Aantal("fout")
        End Get
    End Property

    Public ReadOnly Property Uitkomst As String
        Get
            ' A trial run reports "proef" whatever the rows say, so IsFout is then False.
            If Proef Then Return "proef"

            Dim [imports] As Integer = Rijen.Where(Function(r) r.Actie <> "fout").Count()
            ' Example: three rows with one "fout" give imports 2, hence "deels"; with NietsGedaan
            ' set it becomes "fout". A Melding with no rows also gives "fout".
            If Fouten > 0 OrElse (Melding <> "" AndAlso Rijen.Count = 0) Then
                Return If([imports] > 0 AndAlso Not NietsGedaan, "deels", "fout")
            Else
                ' No errors and no rows gives "niets".
                Return If(Rijen.Count = 0, "niets", "gedaan")
            End If
        End Get
    End Property


    Public ReadOnly Property IsFout As Boolean
        Get
            Return Uitkomst = "fout" OrElse Uitkomst = "deels"
        End Get
    End Property

    Public ReadOnly Property Samenvatting As String
        Get
            Dim delen As New List(Of String)
            ' The actions are listed in a fixed order, and rows with any other action are left out
            ' of the summary. Actions with a zero count are skipped.
            For Each actie In {"nieuw", "bijgewerkt", "ongewijzigd", "overgeslagen", "fout"}
                Dim telling As Integer = Me(actie)
                If telling > 0 Then delen.Add($"{telling} {ImportActie.Label(actie, Proef).ToLowerInvariant()}")
            Next
            Dim tekst As String = If(delen.Count = 0, "geen rijen", String.Join(", ", delen))
            If NietsGedaan Then tekst &= " — niets geïmporteerd"

            Return tekst & If(Melding <> "", $" — {Melding}", "")
        End Get
    End Property
End Class

End Namespace
