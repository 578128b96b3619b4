' Plain data holders for a project page and for entering project costs. ProjectFiche gathers a
' project's summary, sales and planning details, plus lists of result rows and of cost per source,
' per validation, per month and per employee. ProjectKostInvoer is one cost line whose totals and
' cost-type label are worked out from its own fields on every read.
Namespace Projecten
Public Class ResultaatRij
    Public Property Soort As String = ""
    Public Property Offerte As Double
    Public Property Bijkomend As Double
    Public Property Kost As Double
    Public Property Winst As Double
    Public Property WinstPct As Double
End Class

Public Class KostPerBron
    Public Property Soort As String = ""
    Public Property Bron As String = ""
    Public Property Kost As Double
End Class

Public Class ProjectMaand
    Public Property Maand As Date
    Public Property Kost As Double
    Public Property Gefactureerd As Double
    Public Property Uren As Double
End Class

''' <summary>
''' Alle projectgegevens en analyse voor een projectpagina.
''' </summary>
Public Class ProjectFiche

    Public Property Kort As New ProjectKort
    Public Property KlantNummer As String = ""
    Public Property Adres As String = ""

    ' Verkoop
    Public Property ReferentieKlant As String = ""
    Public Property OnzeReferentie As String = ""
    Public Property AangemaaktDoor As String = ""
    Public Property GewijzigdOp As Date?
    Public Property GewijzigdDoor As String = ""

    ' Planning
    Public Property WerfleiderId As Integer
    Public Property Afstand As Double
    Public Property WerfStraat As String = ""
    Public Property WerfPostcode As String = ""
    Public Property WerfGemeente As String = ""

    Public Property Resultaat As New List(Of ResultaatRij)

    ' Kostprijs
    Public Property PerBron As New List(Of KostPerBron)
    Public Property PerValidatie As New List(Of (invoer As String, kosten As Double, verkoop As Double))
    Public Property Maanden As New List(Of ProjectMaand)
    Public Property Medewerkers As New List(Of (naam As String, uren As Double, kost As Double))

End Class

''' <summary>
''' Een kostregel die op een project ingevoerd wordt.
''' </summary>
Public Class ProjectKostInvoer

    Public Property ArtId As Integer
    ''' <summary>
    ''' The default type code 1 maps to "Materiaal" through KostsoortNaam, and any code missing from
    ''' Kostsoortnamen shows as "Onbekend".
    ''' </summary>
    Public Property ArtType As Integer = 1
    Public Property Code As String = ""
    Public Property Omschrijving As String = ""
    Public Property Aantal As Double = 1
    Public Property Eenheid As String = ""
    Public Property Kostprijs As Double
    Public Property Verkoopprijs As Double
    ''' <summary>
    ''' Date.Today is read when each instance is created, so a new line carries the date it was
    ''' made.
    ''' </summary>
    Public Property Datum As Date = Date.Today
    Public Property Bonnummer As String = ""
    Public Property Doorrekenen As Boolean
    Public Property Validatie As Integer

    Public ReadOnly Property SoortTekst As String
        Get
            Return KostsoortNaam(ArtType)
        End Get
    End Property

    Public ReadOnly Property TotaalKost As Double
        Get
            ' This is recomputed on every read and rounded to two decimals, so Aantal 2.5 ×
            ' Kostprijs 10.333 = 25.8325 gives 25.83; TotaalVerkoop works the same way.
            Return Math.Round(Aantal * Kostprijs, 2)
        End Get
    End Property

    Public ReadOnly Property TotaalVerkoop As Double
        Get
            Return Math.Round(Aantal * Verkoopprijs, 2)
        End Get
    End Property

End Class

End Namespace
