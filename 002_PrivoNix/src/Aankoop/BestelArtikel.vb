Namespace Aankoop
''' <summary>
''' Holds one orderable article as plain auto-properties with no validation or derived values; the
''' Integer and Double fields start at zero.
''' </summary>
Public Class BestelArtikel
    Property Id As Integer
    ''' <summary>
    ''' Defaults to 1, which BestelLijn.IsVoorraadartikel treats as a stock item.
    ''' </summary>
    Property ArtType As Integer = 1
    ''' <summary>
    ''' Text fields start as empty strings, so they are not Nothing unless a caller sets them so.
    ''' </summary>
    Property Code As String = ""
    Property Omschrijving As String = ""
    Property Eenheid As String = ""
    Property Catalogusprijs As Double
    Property Korting As Double
    Property Aankoopprijs As Double
    Property RefLeverancier As String = ""
    Property OmschrijvingLeverancier As String = ""
    Property GewichtPerEenheid As Double
    Property Prijsbron As String = ""
    Property KeerBesteld As Integer
End Class
End Namespace
