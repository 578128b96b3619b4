Namespace Voorraad

    ''' <summary>
    ''' Het artikel dat bij een barcode hoort, zoals het wordt opgehaald bij het
    ''' scannen (spec §9.2), met de locatie en plaats waar het ligt.
    ''' </summary>
    Public Class ScanArtikel
        Public Property ArtId As Integer
        ''' <summary>
        ''' Defaults to 1, not 0, so an article built without setting the type carries type 1.
        ''' </summary>
        Public Property ArtType As Integer = 1
        Public Property Code As String = ""
        Public Property Omschrijving As String = ""
        Public Property Eenheid As String = ""
        Public Property Ean As String = ""
        Public Property Kostprijs As Double
        Public Property LocatieId As Integer
        Public Property Locatie As String = ""
        Public Property Plaats As String = ""
        Public Property Vrij As Double
        Public Property GevondenOp As String = ""
    End Class

    ''' <summary>
    ''' Een gescand artikel (spec §9.2), aangevuld met het aantal en de barcode
    ''' zoals ze gescand werd.
    ''' </summary>
    Public Class ScanLijn
        Inherits ScanArtikel
        ''' <summary>
        ''' Defaults to one piece, the same as a single scan in ScanRegel.
        ''' </summary>
        Public Property Aantal As Double = 1
        Public Property Gescand As String = "" ' de barcode zoals geteld
    End Class

End Namespace
