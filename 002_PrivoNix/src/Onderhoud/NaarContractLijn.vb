' Holds one contract line with the same element, item, quantity, price and VAT fields as
' OnderhoudComponent, but no behaviour; its string fields start empty rather than Nothing.
Option Strict On
Option Explicit On

Namespace Onderhoud
''' <summary>
''' Pure data stub voor een contractlijn bij omzetting vanuit een onderhoud-bron.
''' </summary>
Public Class NaarContractLijn

    ''' <summary>
    ''' Integer here, whereas OnderhoudComponent.Volgnr is a Double.
    ''' </summary>
    Public Property BronVolgnr As Integer

    Public Property ElementId As Integer
    Public Property ElementCode As String = ""
    Public Property ElementOmschrijving As String = ""

    Public Property ChildId As Integer

    Public Property Type As Integer
    Public Property Code As String = ""
    Public Property Omschrijving As String = ""

    Public Property Aantal As Double
    Public Property Kostprijs As Double
    Public Property Verkoopprijs As Double

    Public Property BtwCode As Integer
    Public Property BtwType As Integer

End Class

End Namespace
