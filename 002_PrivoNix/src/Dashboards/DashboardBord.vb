Namespace Dashboards

    ''' <summary>
    ''' Eén bord: een naam, een eigenaar, een volgorde in de
    ''' bord-keuze en een verzameling tegels met elk hun eigen
    ''' instelling.
    ''' </summary>
    Public Class DashboardBord

        ''' <summary>Uniek nummer van het bord.</summary>
        Public Property Id As Integer

        ''' <summary>Id van de gebruiker die het bord in beheer heeft.</summary>
        Public Property EigenaarId As Integer

        ''' <summary>Weergave-naam van de eigenaar.</summary>
        Public Property EigenaarNaam As String = ""

        ''' <summary>Naam van het bord.</summary>
        Public Property Naam As String = ""

        ''' <summary>
        ''' Volgorde in de bord-keuze.
        ''' </summary>
        Public Property Volgorde As Integer

        ''' <summary>
        ''' True als dit bord gedeeld is met andere gebruikers.
        ''' </summary>
        Public Property Gedeeld As Boolean

        ''' <summary>
        ''' True als dit het standaard-bord is.
        ''' </summary>
        Public Property Standaard As Boolean

        ''' <summary>
        ''' True als dit bord als openingsbord voor de aangemelde
        ''' gebruiker is aangewezen.
        ''' </summary>
        Public Property OpStart As Boolean

        ''' <summary>Tijdstip van de laatste wijziging, bij opgave.</summary>
        Public Property Gewijzigd As DateTime?

        ''' <summary>De tegels van dit bord.</summary>
        Public Property Tegels As New List(Of DashboardTegel)

        ''' <summary>Is dit een bord van een andere gebruiker dat door de aangemelde gebruiker wordt gevolgd?</summary>
        Public Property Gevolgd As Boolean

        ''' <summary>
        ''' Maak een kopie van dit bord onder een nieuwe naam, met
        ''' diepe kopieën van de tegels.
        ''' </summary>
        Public Function Kopie(naam As String) As DashboardBord
            ' Only Naam and the tiles are carried over. Id, EigenaarId, EigenaarNaam, Volgorde,
            ' Gedeeld, Standaard, OpStart, Gewijzigd and Gevolgd take their defaults (0, "", False
            ' or Nothing), and every copied tile has Id 0. Tegels must not be Nothing or contain
            ' Nothing.
            Return New DashboardBord() With {
                .Naam = naam,
                .Tegels = Tegels.Select(Function(t) t.Kopie()).ToList()}
        End Function

    End Class

End Namespace
