' Holds one transaction as settable properties, with optional contact, document and project fields
' after the core ones.
Namespace Boekhouding

    Public Class YukiTransactie

        Public Property Id As String
        Public Property Datum As DateTime
        Public Property Omschrijving As String
        Public Property Bedrag As Decimal
        Public Property Rekening As String

        ''' <summary>
        ''' These strings have no initializer, so they start as Nothing; the flags default to False
        ''' and the class never checks them against their fields.
        ''' </summary>
        Public Property HeeftContact As Boolean
        Public Property ContactNaam As String
        Public Property ContactCode As String
        Public Property ContactBtw As String

        Public Property HeeftDocument As Boolean
        Public Property DocumentId As String
        Public Property DocumentReferentie As String
        Public Property DocumentType As String

        Public Property ProjectCode As String
        Public Property ProjectNaam As String
    End Class

End Namespace
