' Holds the data of one quote line: its kind, the article it refers to, its quantity, its cost per
' category with markup factors, its totals and its flags. Read-only properties classify the line
' from Titel and ArtType and compute labour cost on each read, and Kopie duplicates a line.
Namespace Offertes

''' <summary>
''' Een lijn van een offerte.
''' </summary>
Public Class OfferteLijn

    Public Property SeqNr As Integer

    ''' <summary>
    ''' "T" voor een titel, "P" voor een post.
    ''' </summary>
    Public Property Titel As String = "P"

    Property Positie As String = ""

    Property ArtType As Integer

    Property ArtId As Integer

    Property Code As String = ""

    Property Omschrijving As String = ""

    ''' <summary>
    ''' HoeveelheidDoorvoeren copies this value onto the posts below a line, and PostenMetNul picks
    ''' out posts where it is 0.
    ''' </summary>
    Property Aantal As Double

    Property Eenheid As String = ""

    Property KostMateriaal As Double

    Property KostMaterieel As Double

    Property KostOnderaanneming As Double

    Property Norm As Double

    Property Uurkost As Double

    Property FactorMateriaal As Double

    Property FactorArbeid As Double
    Property FactorMaterieel As Double
    Property FactorOnderaanneming As Double

    ''' <summary>
    ''' SamenvoegenAlsMiddelen puts the gap between the old summed Totaal and the new element total
    ''' here when the price is kept.
    ''' </summary>
    Property ExtraKost As Double

    Property Eenheidsprijs As Double

    Property Totaal As Double

    Property TotaalKost As Double
    Property TotaalKostMateriaal As Double
    Property TotaalKostArbeid As Double
    Property TotaalKostMaterieel As Double
    Property TotaalKostOnderaanneming As Double
    Property TotaalUren As Double

    ''' <summary>
    ''' Defaults to True, so a new post counts in TeltMee until it is unapproved.
    ''' </summary>
    Property Goedgekeurd As Boolean = True

    Property IsVariant As Boolean

    Property Vergrendeld As Boolean

    Property Prijstype As Integer

    Property CompositionId As Integer

    Property VasteHoeveelheid As Boolean

    Property GroepId As Integer

    Property Projectfase As Integer

    Property Meettype As Integer

    Property ArtikelGewijzigd As Boolean

    Property AfbeeldingId As Integer?

    Property ArbeidId As Integer

    Property CatalogusId As Integer

    Property LeverancierId As Integer

    'Artikel leverancier
    Property Leverancier As String = ""

    Property Merk As String = ""
    Property Referentie As String = ""
    Property Url As String = ""

    Property PaginaEinde As Boolean

    Property Opmerking As String = ""

    Public ReadOnly Property IsTitel As Boolean
        Get
            ' The comparison is exact, so any other value, including lower-case letters, makes
            ' both IsTitel and IsPost False.
            Return Titel = "T"
        End Get
    End Property

    Public ReadOnly Property IsPost As Boolean
        Get
            Return Titel = "P"
        End Get
    End Property

    Public ReadOnly Property IsElement As Boolean
        Get
            ' SamenvoegenAlsMiddelen sets 5 when it turns a line into an element.
            Return ArtType = 5
        End Get
    End Property

    Public ReadOnly Property TeltMee As Boolean
        Get
            Return IsPost AndAlso Goedgekeurd AndAlso Not IsVariant
        End Get
    End Property

    Public ReadOnly Property KostArbeid As Double
        Get
            ' Computed from Norm and Uurkost on every read and never stored, so it follows changes
            ' to either one.
            Return Offerteberekening.R(Norm * Uurkost, 4)
        End Get
    End Property

    Public Function Kopie() As OfferteLijn
        ' The copy is shallow; every property here is a value type, a string or Integer?.
        Return DirectCast(MemberwiseClone(), OfferteLijn)
    End Function
End Class
End Namespace
