' Data carriers for quotations: choice lists, lock attempts, new element posts with their
' resources, reusable block lists, new-quote options, article descriptions, and the records for
' replacing articles. The classes hold no logic beyond two ToString overrides. VervangArtikel and
' VervangVoorstel describe an article in use and a scored candidate. Omzetting groups
' OmzettingPaar from/to mappings. VervangDoel points at a post or resource, and VervangUitkomst
' tallies a replacement run.
Namespace Offertes

Public Class OfferteKeuzes
        ''' <summary>
        ''' The initializer uses an unnamed tuple list, which is assignable because tuple element
        ''' names are not part of the type; the list starts empty rather than Nothing.
        ''' </summary>
        Public Property Arbeid As List(Of (Id As Integer, Omschrijving As String, Uurprijs As Double)) = New List(Of (Integer, String, Double))
        Public Property Transportkost As Double
        Public Property Statussen As List(Of (Id As Integer, Omschrijving As String)) = New List(Of (Integer, String))
        Public Property Meettypes As List(Of (Id As Integer, Omschrijving As String)) = New List(Of (Integer, String))
    End Class

    ''' <summary>
    ''' Gegevens bij een vergrendelpoging
    ''' </summary>
    Public Class Vergrendeling
        Public Property Gelukt As Boolean
        ''' <summary>
        ''' Defaults to an empty string, so reading it after a failed or unfilled attempt never
        ''' yields Nothing.
        ''' </summary>
        Public Property Door As String = ""
        Public Property ZelfdeGebruiker As Boolean
    End Class

''' <summary>
''' Gegevens voor een nieuwe elementpost met eventuele middelen
''' </summary>
Public Class NieuwePost
    Public Property Lijn As New OfferteLijn
    Public Property Middelen As New List(Of ElementMiddel)
    Public Property Uitleg As String = ""
    Public Property PrijsVergrendelen As Boolean
End Class

Public Class Bloklijst

    Public Property Id As Integer
    Public Property Naam As String = ""

    ''' <summary>
    ''' Both counts are set independently; nothing in this class keeps them in step with
    ''' Lijnen.Count, so they can be filled while Lijnen stays empty.
    ''' </summary>
    Public Property AantalLijnen As Integer
    Public Property AantalPosten As Integer

    Public Property AangemaaktDoor As String = ""
    ''' <summary>
    ''' Nothing means no modification date is known.
    ''' </summary>
    Public Property GewijzigdOp As Date?

    Public Property Lijnen As New List(Of OfferteLijn)
    Public Property Middelen As New List(Of ElementMiddel)

    ''' <summary>
    ''' List and combo controls display items through ToString, so the block list appears by its
    ''' name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.Naam
    End Function
End Class

Public Class NieuweOfferteOpties
    Public Property Verkoopprijs As Integer
    Public Property PrijstypeKlant As Boolean
    Public Property PrijsVergrendelen As Boolean
    Public Property FotosAfdrukken As Boolean
End Class

''' <summary>
''' Beschrijvende gegevens van een artikel
''' </summary>
Public Class ArtikelInfo
    Public Property Type As Integer
    Public Property Id As Integer
    Public Property Code As String = ""
    Public Property Omschrijving As String = ""
    Public Property Leverancier As String = ""
    Public Property Merk As String = ""
    Public Property Groep As String = ""
End Class

''' <summary>
''' Eventuele vervangingsgegevens van een in gebruik zijnd artikel
''' </summary>
Public Class VervangArtikel
    Public Property Sleutel As String = ""

    Public Property Type As Integer
    Public Property Id As Integer
    Public Property Code As String = ""
    Public Property Omschrijving As String = ""
    Public Property Merk As String = ""
    Public Property Posten As Integer
    Public Property Middelen As Integer
    Public Property Hoeveelheid As Double
End Class

''' <summary>
''' Mogelijk vervangingsartikel
''' </summary>
Public Class VervangVoorstel
    Public Property Type As Integer
    Public Property Id As Integer
    Public Property Code As String = ""
    Public Property Omschrijving As String = ""
    Public Property Eenheid As String = ""
    Public Property Kostprijs As Double
    Public Property Score As Double
End Class

''' <summary>
''' Nog te vervangen artikel
''' </summary>
Public Class OmzettingPaar

    Public Property VanType As Integer
    Public Property VanId As Integer
    Public Property VanCode As String = ""
    Public Property VanOmschrijving As String = ""

    Public Property NaarType As Integer
    Public Property NaarId As Integer
    Public Property NaarCode As String = ""
    Public Property NaarOmschrijving As String = ""

End Class

Public Class Omzetting

    Public Property Id As Integer
    Public Property Naam As String = ""

    Public Property Zoek As String = ""
    Public Property Vervang As String = ""

    ''' <summary>
    ''' Starts as an empty list, so pairs can be added without a null check.
    ''' </summary>
    Public Property Paren As New List(Of OmzettingPaar)

    Public Property AangemaaktDoor As String = ""
    Public Property GewijzigdOp As Date?

    ''' <summary>
    ''' Shows the conversion by name in list controls, like Bloklijst does.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Naam
    End Function

End Class

''' <summary>
''' Vervangingsdoel op offerte.
''' </summary>
Public Class VervangDoel
    Public Property Post As NieuwePost
    Public Property Middel As ElementMiddel
End Class

''' <summary>
''' Uitkomst van een vervangactie.
''' </summary>
Public Class VervangUitkomst
    Public Property Posten As Integer
    Public Property Middelen As Integer
    Public Property Overgeslagen As Integer
    ''' <summary>
    ''' A HashSet stores each element id once, even when several posts or resources of the same
    ''' element were changed.
    ''' </summary>
    Public Property Elementen As New HashSet(Of Integer)
    Public Property Gewijzigd As New List(Of OfferteLijn)
End Class

End Namespace
