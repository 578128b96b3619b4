Namespace Beheer

    ''' <summary>
    ''' De rechten van de aangemelde gebruiker die de beheerfiches nodig hebben. SqlAanmelding zet
    ''' <see cref="Huidige"/> bij het aanmelden; tot dan zijn alle rechten uit.
    ''' </summary>
    Public NotInheritable Class GebruikerssessieBeheerder

        Public Shared Property Huidige As New GebruikerssessieBeheerder

        Public Property Admin As Boolean

        Public Property SuperGebruiker As Boolean

    End Class

End Namespace
