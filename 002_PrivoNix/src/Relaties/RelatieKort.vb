' Holds a short summary of one relation, and derives from its fields a display number and a label
' for its roles.
Namespace Relaties
''' <summary>Beknopte informatie over een relatie.</summary>
Public Class RelatieKort
    Property Id As Integer
    Property Klantnummer As String = ""
    Property Leveranciersnummer As String = ""
    Property Naam As String = ""
    Property Gemeente As String = ""
    Property Telefoon As String = ""
    Property Email As String = ""
    Property Btw As String = ""
    Property IsKlant As Boolean
    Property IsLeverancier As Boolean
    Property IsOnderaannemer As Boolean
    Property Gearchiveerd As Boolean

    ''' <summary>Klantnummer of leveranciersnummer.</summary>
    Public ReadOnly Property Nummer As String
        Get
            ' A filled Klantnummer always wins; only an empty one falls back to
            ' Leveranciersnummer, which may be empty as well.
            If Klantnummer = "" Then Return Leveranciersnummer

            Return Klantnummer
        End Get
    End Property

    ''' <summary>Welke soort relatie.</summary>
    Public ReadOnly Property Soort As String
        Get
            ' Roles are collected in a fixed order, so a customer that is also a subcontractor
            ' gives the Klant and Onderaannemer labels joined by a comma.
            Dim t As New List(Of String)
            If IsKlant Then t.Add(Vt("Klant"))
            If IsLeverancier Then t.Add(Vt("Leverancier"))
            If IsOnderaannemer Then t.Add(Vt("Onderaannemer"))

            If t.Count <> 0 Then Return String.Join(", ", t)

            ' Reached only when none of the three role flags is set.
            Return Vt("Andere")

        End Get
    End Property

End Class
End Namespace
