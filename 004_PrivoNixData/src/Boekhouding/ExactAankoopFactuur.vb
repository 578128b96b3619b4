' Plain data holder for one purchase invoice: header amounts, payment references and its
' ExactAankoopLijn lines.
Namespace Boekhouding
Public Class ExactAankoopFactuur

    Public Property Factuurnummer As String = ""
    ''' <summary>
    ''' Assigning Nothing to a Date gives its default, 1/1/0001, not a null.
    ''' </summary>
    Public Property Datum As Date = Nothing
    Public Property Omschrijving As String = ""
    Public Property Excl As Decimal
    Public Property Incl As Decimal
    Public Property Btw As Decimal
    Public Property Korting As Decimal
    Public Property Ogm As String = ""

    Public Property Betaalreferentie As String = ""
    Public Property Betaalinfo As String = ""
    Public Property Soort As Integer = 1
    Public Property Ref As String = ""
    ''' <summary>
    ''' Starts as an empty list rather than Nothing, so lines can be added directly.
    ''' </summary>
    Public Property Lijnen As New List(Of ExactAankoopLijn)

End Class
End Namespace
