' Holds one supplier line for an article, with codes, prices, a date and an optional link to a
' catalogue entry; Bron turns that link into a short source label.
Namespace Beheer

    Public Class ArtikelLeverancier
        Public Property LeverancierId As Integer
        Public Property Leverancier As String = ""
        Public Property Volgnr As Integer
        Public Property Code As String = ""
        Public Property Omschrijving As String = ""
        Public Property Brutoprijs As Double
        Public Property Korting As Double
        Public Property Aankoopprijs As Double
        Public Property Datum As Date?
        ''' <summary>
        ''' Zero means the line has no catalogue link, and Bron then returns "zelf ingevuld".
        ''' </summary>
        Public Property GekoppeldId As Integer
        Public Property GekoppeldCatalogus As String = ""
        Public Property GekoppeldCode As String = ""
        Public Property IsVoorkeur As Boolean
        Public ReadOnly Property Bron As String
            Get
                ' Example: GekoppeldId 5, catalogue "X", GekoppeldCode "B2" and Code "A1" give "X
                ' · B2"; the suffix is dropped when GekoppeldCode is empty or equals Code.
                Return If(
                    GekoppeldId <> 0,
                    GekoppeldCatalogus & If(GekoppeldCode <> "" AndAlso GekoppeldCode <> Code, " · " & GekoppeldCode, ""),
                    "zelf ingevuld")
            End Get
        End Property

    End Class

End Namespace
