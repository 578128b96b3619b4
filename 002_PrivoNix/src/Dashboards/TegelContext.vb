Namespace Dashboards

    ''' <summary>
    ''' Context die aan een tegel wordt aangeleverd.
    ''' </summary>
    Public Class TegelContext

        ''' <summary>Volledige naam van de aangemelde gebruiker.</summary>
        Public Property GebruikerNaam As String = ""

        ''' <summary>
        ''' Login van de aangemelde gebruiker.
        ''' </summary>
        Public Property GebruikerLogin As String = ""

        ''' <summary>Mag de gebruiker kosten zien?</summary>
        Public Property MagKost As Boolean = True

        ''' <summary>
        ''' True als kosten verborgen moeten blijven.
        ''' </summary>
        Public Property KostVerborgen As Boolean

        ''' <summary>Is de aangemelde gebruiker beheerder?</summary>
        Public Property IsBeheerder As Boolean

        ''' <summary>
        ''' True om de 'Mijn'-variant af te dwingen.
        ''' </summary>
        Public Property ForceerMijn As Boolean

        ''' <summary>Vandaag: tijdreeksen e.d. worden t.o.v. deze datum bepaald.</summary>
        Public Property Vandaag As Date = Date.Today

    End Class

End Namespace
