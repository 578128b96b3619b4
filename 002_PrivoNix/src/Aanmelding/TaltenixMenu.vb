' Named integer ids for the screens, used as keys such as the menuId that Gebruiker.Mag and
' MagDetail look up in Licentie.GeslotenMenus, Rechten and DetailRechten.
Namespace Aanmelding

  ''' <summary>
  ''' De identificatie van de schermen (id's van de menuopties).
  ''' </summary>
  Public NotInheritable Class TaltenixMenu

    ''' <summary>
    ''' The values are neither contiguous nor in declaration order, and no two share a value. A
    ''' shared value would make two screens share one rights entry. For example, Facturen (14)
    ''' listed in GeslotenMenus makes Mag(14, …) return False even for an administrator.
    ''' </summary>
    Public Const Relaties As Integer = 11
    Public Const Leveringsbonnen As Integer = 34
    Public Const Facturen As Integer = 14
    Public Const Werkbonnen As Integer = 71
    Public Const Offertes As Integer = 32
    Public Const Bestelbonnen As Integer = 35
    Public Const Aankoopfacturen As Integer = 79
    Public Const Verkoopoffertes As Integer = 51
    Public Const Orderbevestigingen As Integer = 36
    Public Const Werkvoorbereidingen As Integer = 89
    Public Const Dossiers As Integer = 69
    Public Const Projecten As Integer = 38
    Public Const Onderhoud As Integer = 74
    Public Const Projectresultaten As Integer = 73
    Public Const VerkorteIngave As Integer = 60
    Public Const Betalingen As Integer = 99
    Public Const Boekhoudkoppeling As Integer = 95
    Public Const Documenten As Integer = 21
    Public Const Instellingen As Integer = 19
    Public Const Ticketten As Integer = 93
    ''' <summary>
    ''' Arbeid through Groepen fill the consecutive range 2 to 8.
    ''' </summary>
    Public Const Arbeid As Integer = 2
    Public Const Materiaal As Integer = 3
    Public Const Onderaanneming As Integer = 4
    Public Const Materieel As Integer = 5
    Public Const Elementen As Integer = 6
    Public Const Catalogi As Integer = 7
    Public Const Groepen As Integer = 8
    Public Const Gebruikers As Integer = 23
    Public Const Codes As Integer = 20
    Public Const Personeel As Integer = 42
    Public Const Voorraad As Integer = 54
    Public Const Voorraadbewegingen As Integer = 55
    Public Const Reservaties As Integer = 56
    Public Const Bestelvoorstel As Integer = 57
    Public Const Voorraadhistoriek As Integer = 58
    Public Const Locaties As Integer = 59
    Public Const Prestaties As Integer = 46
    Public Const Urenlijsten As Integer = 47
    Public Const Looncodes As Integer = 63
    Public Const Voorraadoverzicht As Integer = 61

    ''' <summary>
    ''' The private constructor blocks instances, so the constants are read only through the class
    ''' name.
    ''' </summary>
    Private Sub New()
    End Sub

  End Class

End Namespace
