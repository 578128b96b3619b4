' Data shapes for the stock module: a dashboard summary, a detailed movement row and a reservation
' record. The summary groups totals with a per-location list, the rows with the largest value and
' one tuple per month. VoorraadBeweging is the only type here that derives a value: its BronNaam
' turns the stored Bron code into a label through VoorraadBron.Naam.
Namespace Voorraad
''' <summary>Samenvatting voor de dashboard-tegels van de voorraad-module.</summary>
Public Class VoorraadOverzicht
    Public Property Waarde As Double
    Public Property Artikels As Integer
    Public Property OnderMinimum As Integer
    Public Property GeenVoorraad As Integer
    Public Property BovenMaximum As Integer
    Public Property ZonderBeweging As Integer
    Public Property ZonderBewegingWaarde As Double
    Public Property Gereserveerd As Integer
    ''' <summary>
    ''' Both lists are created together with the object, so a summary that was never filled hands
    ''' out empty lists rather than Nothing, and callers can Add straight away.
    ''' </summary>
    Public Property PerLocatie As New List(Of Locatie)
    Public Property GrootsteWaarde As New List(Of VoorraadRij)

    ''' <summary>Per maand: mutaties, besteld.</summary>
    Public Property Maanden As New List(Of (Maand As Date, Mutaties As Integer, Besteld As Integer))
End Class

''' <summary>Een rijk beeld van één voorraadmutatie (beweging), voor de mutaties-lijst.</summary>
Public Class VoorraadBeweging
    Public Property Id As Integer
    Public Property Datum As Date?
    ''' <summary>Bron (oorsprong) van de mutatie, zie VoorraadBron.</summary>
    Public Property Bron As Integer
    ''' <summary>
    ''' Text fields start as empty strings rather than Nothing, so a movement read without a
    ''' document, location or relation still yields usable text.
    ''' </summary>
    Public Property Document As String = ""
    Public Property DocumentDatum As Date?
    Public Property LocatieId As Integer
    Public Property Locatie As String = ""
    Public Property Plaats As String = ""
    Public Property Aantal As Double
    ''' <summary>Restaantal erna (aantal_na).</summary>
    Public Property Daarna As Double
    Public Property Aankoopprijs As Double
    Public Property Relatie As String = ""
    Public Property ProjectVan As String = ""
    Public Property ProjectNaar As String = ""
    Public Property Gebruiker As String = ""
    ''' <summary>
    ''' BronNaam is computed on every read, so it follows any later change to Bron. A Bron of 0 or
    ''' an unknown code shows as "(onbekend)".
    ''' </summary>
    Public ReadOnly Property BronNaam As String
        Get
            Return VoorraadBron.Naam(Bron)
        End Get
    End Property
End Class

''' <summary>Een reservering voor een artikel — bv. op een dienst- of werkbon.</summary>
Public Class Reservatie
    ''' <summary>
    ''' DocumentType is a plain integer; this code gives no named constants for it.
    ''' </summary>
    Public Property DocumentType As Integer
    Public Property Document As String = ""
    Public Property LocatieId As Integer
    Public Property Locatie As String = ""
    Public Property Plaats As String = ""
    Public Property Aantal As Double
    Public Property Van As Date?
    Public Property Tot As Date?
    Public Property Klant As String = ""
    Public Property Project As String = ""
End Class
End Namespace
