' Plain data holder for one catalogue article: its code, description, gross price, discount,
' purchase price, date and supplier id.
Namespace Beheer

    Public Class CatalogusArtikel
        Public Property Id As Integer
        Public Property CatalogusId As Integer
        Public Property Catalogus As String = ""
        Public Property Code As String = ""
        Public Property Omschrijving As String = ""
        Public Property Brutoprijs As Double
        Public Property Korting As Double
        Public Property Aankoopprijs As Double
        ''' <summary>
        ''' Nullable, so an article may carry no date at all.
        ''' </summary>
        Public Property Datum As Date?
        Public Property LeverancierId As Integer
    End Class

End Namespace
