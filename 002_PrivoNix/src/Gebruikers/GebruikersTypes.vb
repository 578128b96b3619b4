Namespace Gebruikers
    ''' <summary>Rij in de gebruikerslijst.</summary>
    Public Class GebruikerKort
        Public Property Id As Integer
        Public Property Login As String = ""
        Public Property Naam As String = ""
        Public Property Email As String = ""
        Public Property Actief As Boolean
        Public Property Administrator As Boolean
        ''' <summary>
        ''' Here the groups are a single string, whereas GebruikerFiche keeps names and ids as
        ''' separate lists.
        ''' </summary>
        Public Property Groepen As String = ""
        Public Property Werknemer As String = ""
        Public Property IsGroep As Boolean
        Public Property Leden As Integer
    End Class

    ''' <summary>Alles van één gebruiker (of groep) die in het beheer getoond
    '''wordt.</summary>
    Public Class GebruikerFiche
        Public Property Id As Integer
        Public Property Login As String = ""
        Public Property Naam As String = ""
        Public Property Email As String = ""
        Public Property Telefoon As String = ""
        Public Property Taal As Integer = 1
        ''' <summary>
        ''' A new fiche starts active, while GebruikerKort.Actief has no default and starts False.
        ''' </summary>
        Public Property Actief As Boolean = True
        Public Property Administrator As Boolean
        ''' <summary>
        ''' Groepen and GroepIds are separate lists, and nothing here keeps them the same length or
        ''' order.
        ''' </summary>
        Public Property Groepen As New List(Of String)()
        Public Property GroepIds As New List(Of Integer)()
        Public Property IsGroep As Boolean
        Public Property KostprijzenVerbergen As Boolean
        Public Property KostprijzenOpDocumentenVerbergen As Boolean
        Public Property Bestelbudget As Double
        Public Property GoedkeuringNodig As Boolean
        Public Property GoedkeuringVanaf As Double
        Public Property MagBestellingenGoedkeuren As Boolean

        ''' <summary>Nieuw wachtwoord.</summary>
        Public Property NieuwWachtwoord As String = ""
        ''' <summary>
        ''' The property is nullable, so a missing change date is Nothing rather than a default
        ''' date.
        ''' </summary>
        Public Property GewijzigdOp As Date?
        Public Property GewijzigdDoor As String = ""
        ''' <summary>
        ''' Voorkeuren is never Nothing on a new fiche, so its fields can be set directly.
        ''' </summary>
        Public Property Voorkeuren As New GebruikerVoorkeuren()
    End Class

    ''' <summary>Gebruiker-specifieke voorkeuren.</summary>
    Public Class GebruikerVoorkeuren
        Public Property WerknemerId As Integer
        Public Property TechniekerBijNieuweWerkbon As Boolean
    End Class

    ''' <summary>
    ''' Eén menu-item met zijn plaats in het menu.
    ''' </summary>
    Public Class Schermmenu
        ''' <summary>Uniek menu-ID.</summary>
        Public Property Id As Integer
        Public Property Naam As String = ""
        ''' <summary>Naam van het hoofdmenu-item (bovenste niveau).</summary>
        Public Property Hoofd As String = ""
        ''' <summary>Volgorde van het hoofdmenu.</summary>
        Public Property HoofdVolgorde As Integer
        ''' <summary>Volgorde binnen het hoofdmenu.</summary>
        Public Property Volgorde As Integer
        ''' <summary>Niet getoond in menu of zijbalk.</summary>
        Public Property Verborgen As Boolean
        ''' <summary>Opgenomen in de licentie.</summary>
        Public Property InLicentie As Boolean = True
        ''' <summary>Tot welk niveau de toegangsrechten gelden.</summary>
        Public Property MaxNiveau As Integer = 5
    End Class

    ''' <summary>
    ''' Een toegangsrecht van een gebruiker op een menu-item.
    ''' </summary>
    Public Class Recht
        Public Property MenuId As Integer
        Public Property Scherm As Integer
        Public Property Detail As Integer
    End Class

End Namespace
