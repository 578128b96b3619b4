' Carries one summary row of a workorder list as ready-made strings plus three status flags, which
' Toestand folds into a single state word.
Namespace Documenten

Public Class WerkbonKort

    Public Property Nummer As String = ""

    Public Property Datum As DateTime?

    Public Property Klant As String = ""

    Public Property Gemeente As String = ""

    Public Property Beschrijving As String = ""

    Public Property Techniekers As String = ""

    Public Property Status As String = ""

    Public Property Totaal As Double

    Public Property IsAfgewerkt As Boolean

    Public Property IsGeannuleerd As Boolean

    Public Property IsGefactureerd As Boolean

    Public ReadOnly Property Toestand As String
        Get
            ' The flags are tested in the order cancelled, invoiced, finished, so an invoiced and
            ' finished bon shows Gefactureerd, and a bon with no flag set shows Open.
            Return If(IsGeannuleerd, "Geannuleerd", If(IsGefactureerd, "Gefactureerd", If(IsAfgewerkt, "Afgewerkt", "Open")))
        End Get
    End Property

End Class

End Namespace
