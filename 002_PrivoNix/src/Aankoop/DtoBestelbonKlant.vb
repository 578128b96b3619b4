Namespace Aankoop
''' <summary>
''' Lijnen starts as an empty list.
''' </summary>
Public Class BestelbonNaarKlant
    ''' <summary>
    ''' KlantId starts at zero while the text fields start empty; ProjectId is held as text, not as
    ''' a number.
    ''' </summary>
    Property KlantId As Integer
    Property Klant As String = ""
    Property ProjectId As String = ""
    Property Referentie As String = ""
    Property ReferentieKlant As String = ""
    Property Lijnen As New List(Of BestelbonKlantLijn)
    ''' <summary>
    ''' Fout is plain text that starts empty; this class never fills it itself.
    ''' </summary>
    Property Fout As String = ""
End Class

''' <summary>
''' Quantities and prices are Double.
''' </summary>
Public Class BestelbonKlantLijn
    ''' <summary>
    ''' SeqNr, ArtId, ArtType and BtwCode start at zero; unlike BestelArtikel.ArtType, ArtType here
    ''' has no default of 1.
    ''' </summary>
    Property SeqNr As Integer
    Property ArtId As Integer
    Property ArtType As Integer
    Property Code As String = ""
    Property Omschrijving As String = ""
    Property Eenheid As String = ""
    Property Aantal As Double
    Property Verkoopprijs As Double
    Property Kostprijs As Double
    Property BtwCode As Integer
End Class
End Namespace
