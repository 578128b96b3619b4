' Holds the settings of one search and builds a readable title from them, joining the filled-in
' parts with a middle dot.
Namespace Zoeken


    Public Class Zoekvraag

        Public Property Scherm As String = ""
        Public Property Balk As String = ""
        Public Property Meervoud As String = ""
        Public Property Filter As Integer
        Public Property Toestand As String = ""
        Public Property Onderwerp As String = ""
        Public Property Mijn As Boolean
        Public Property PersoonVeld As String = ""

        ' Periode
        Public Property Periode As String = ""
        Public Property Van As Date?
        Public Property Tot As Date?
        Public Property PeriodeTekst As String = ""

        ' Bedrag
        Public Property BedragVan As Double?
        Public Property BedragTot As Double?
        Public Property BedragTekst As String = ""

        Public ReadOnly Property Titel As String
            Get
                ' With Mijn set, Meervoud is lowercased after "Mijn ", and a subject gets " met "
                ' on the Onderhoud screen or " van " otherwise; for example, "Taken" with Mijn,
                ' subject "X" and screen "Lijst" gives "Mijn taken van X".
                Dim hoofd As String = If(Mijn, "Mijn " & Meervoud.ToLowerInvariant, Meervoud) &
                    If(Onderwerp <> "", If(Scherm = "Onderhoud", " met ", " van ") & Onderwerp, "")
                Dim scheiding As String = " · "
                Dim delen As String() = {hoofd, Toestand, BedragTekst, PeriodeTekst}
                ' Empty parts are left out, so no separator is doubled.
                Return String.Join(scheiding, delen.Where(Function(x) x <> ""))
            End Get
        End Property
    End Class

End Namespace
