' Turns a Billit order JSON element into plain objects. BillitOrder.Lees fills the scalar fields
' through the BillitJson helpers, whose field lookup falls back to a case-insensitive match. It
' hands nested objects to BillitPartij.Lees and BillitBestandRef.Lees, and builds order lines
' inline. A field that is missing or has the wrong JSON kind leaves its property Nothing instead
' of raising an error.
Imports System.Text.Json

Namespace Boekhouding
''' <summary>
''' Een Order/aankoopfactuur zoals Billit hem teruggeeft (<c>Accountancy/2025-10/Orders/List</c>). 
''' De public read-definitie van een Order-object.
''' </summary>
Friend Class BillitOrder

    ' Billit-identificatie van de order, als tekst.
    Public Property OrderID As String = ""

    Public Property OrderNumber As String

    ' Zoals 'Purchase'.
    Public Property OrderType As String
    ' 'Income' of 'Outcome'.
    Public Property OrderDirection As String

    ''' <summary>
    ''' Parsed with RoundtripKind, so a trailing offset or "Z" decides the Kind of the Date. Text
    ''' that cannot be parsed gives Nothing.
    ''' </summary>
    Public Property OrderDate As Date?
    Public Property ExpiryDate As Date?

    Public Property Reference As String
    Public Property PaymentReference As String

    ' Bedragen zijn altijd in euro en dus zonder munteenheid
    Public Property TotalExcl As Decimal?
    Public Property TotalIncl As Decimal?
    Public Property TotalVAT As Decimal?
    Public Property PaymentDiscountPercentage As Decimal?
    Public Property PaymentDiscountAmount As Decimal?

    Public Property CounterParty As BillitPartij

    Public Property OrderPDF As BillitBestandRef
    ''' <summary>
    ''' Both lists start out empty and Lees only adds to them, so they are never Nothing, even when
    ''' the JSON has no such array.
    ''' </summary>
    Public Property Attachments As New List(Of BillitBestandRef)

    Public Property OrderLines As New List(Of BillitOrderlijn)

#Region "Lezen"

    ''' <summary>
    ''' Leest een <c>Billit Order</c>. Onbekende velden worden genegeerd; 
    ''' ontbrekende of ongeldige velden blijven <c>Nothing</c>.
    ''' </summary>
    Friend Shared Function Lees(e As JsonElement) As BillitOrder
        ' OrderID falls back to "" because Tekst returns Nothing for a missing or null field. A
        ' numeric ID is kept as its raw text, so 42 becomes "42".
        Dim order As New BillitOrder With {
            .OrderID = If(BillitJson.Tekst(e, "OrderID"), ""),
            .OrderNumber = BillitJson.Tekst(e, "OrderNumber"),
            .OrderType = BillitJson.Tekst(e, "OrderType"),
            .OrderDirection = BillitJson.Tekst(e, "OrderDirection"),
            .OrderDate = BillitJson.Datum(e, "OrderDate"),
            .ExpiryDate = BillitJson.Datum(e, "ExpiryDate"),
            .Reference = BillitJson.Tekst(e, "Reference"),
            .PaymentReference = BillitJson.Tekst(e, "PaymentReference"),
            .TotalExcl = BillitJson.Getal(e, "TotalExcl"),
            .TotalIncl = BillitJson.Getal(e, "TotalIncl"),
            .TotalVAT = BillitJson.Getal(e, "TotalVAT"),
            .PaymentDiscountPercentage = BillitJson.Getal(e, "PaymentDiscountPercentage"),
            .PaymentDiscountAmount = BillitJson.Getal(e, "PaymentDiscountAmount")
            }

        ' Veld returns a default (Undefined) element for a missing field, so checking ValueKind is
        ' enough. CounterParty stays Nothing when the field is absent, null or not an object.
        Dim cp = Veld(e, "CounterParty")
        If cp.ValueKind = JsonValueKind.Object Then order.CounterParty = BillitPartij.Lees(cp)

        Dim pdf = Veld(e, "OrderPDF")
        If pdf.ValueKind = JsonValueKind.Object Then order.OrderPDF = BillitBestandRef.Lees(pdf)

        Dim bijlagen = Veld(e, "Attachments")
        If bijlagen.ValueKind = JsonValueKind.Array Then
            For Each a As JsonElement In bijlagen.EnumerateArray()
                ' Entries that are not objects, such as null or a string, are skipped. Attachments
                ' can therefore hold fewer items than the JSON array.
                If a.ValueKind = JsonValueKind.Object Then order.Attachments.Add(BillitBestandRef.Lees(a))
            Next
        End If

        Dim lijnen = Veld(e, "OrderLines")
        If lijnen.ValueKind = JsonValueKind.Array Then
            For Each lijn As JsonElement In lijnen.EnumerateArray()
                If lijn.ValueKind = JsonValueKind.Object Then
                    ' Lines are built here because BillitOrderlijn has no reader of its own. Getal
                    ' accepts both JSON numbers and numeric strings, so "2.5" and 2.5 both give
                    ' 2.5D.
                    order.OrderLines.Add(New BillitOrderlijn() With {
                                           .Description = BillitJson.Tekst(lijn, "Description"),
                                           .Reference = BillitJson.Tekst(lijn, "Reference"),
                                           .Quantity = BillitJson.Getal(lijn, "Quantity"),
                                           .UnitPriceExcl = BillitJson.Getal(lijn, "UnitPriceExcl"),
                                           .VATPercentage = BillitJson.Getal(lijn, "VATPercentage")
                    })
                End If
            Next
        End If

        Return order
    End Function

#End Region

End Class

''' <summary>Een <c>Partij</c> van Billit.</summary>
Friend Class BillitPartij
    ''' <summary>
    ''' Filled through Geheel, which keeps only whole values within the Integer range. For example
    ''' 12 or 12.0 gives 12, while 12.5 or a value above Integer.MaxValue gives Nothing.
    ''' </summary>
    Public Property PartyID As Integer?
    Public Property PartyType As String

    Public Property Nr As String
    Public Property Name As String
    Public Property DisplayName As String
    Public Property VATNumber As String

    Public Property Email As String
    Public Property Street As String
    Public Property StreetNumber As String
    Public Property ZipCode As String
    Public Property City As String
    Public Property CountryCode As String

    ''' <summary>Leest een <c>Partij</c>. Onbekende velden worden genegeerd, ontbrekende velden blijven Nothing.</summary>
    Friend Shared Function Lees(e As System.Text.Json.JsonElement) As BillitPartij
        ' ZipCode is read from the key "Zipcode". The case-insensitive fallback in Veld also
        ' matches "ZipCode" or "ZIPCODE".
        Return New BillitPartij With {
            .PartyID = Geheel(e, "PartyID"),
            .PartyType = BillitJson.Tekst(e, "PartyType"),
            .Nr = BillitJson.Tekst(e, "Nr"),
            .Name = BillitJson.Tekst(e, "Name"),
            .DisplayName = BillitJson.Tekst(e, "DisplayName"),
            .VATNumber = BillitJson.Tekst(e, "VATNumber"),
            .Email = BillitJson.Tekst(e, "Email"),
            .Street = BillitJson.Tekst(e, "Street"),
            .StreetNumber = BillitJson.Tekst(e, "StreetNumber"),
            .ZipCode = BillitJson.Tekst(e, "Zipcode"),
            .City = BillitJson.Tekst(e, "City"),
            .CountryCode = BillitJson.Tekst(e, "CountryCode")
        }
    End Function
End Class

''' <summary>
''' Een verwijzing naar een <c>Bestand</c> bij Billit.
''' </summary>
Friend Class BillitBestandRef
    Public Property FileID As String
    Public Property FileName As String

    Friend Shared Function Lees(e As JsonElement) As BillitBestandRef
        ' Both fields go through Tekst, so a numeric FileID arrives as its raw digits, and a
        ' missing field leaves Nothing.
        Return New BillitBestandRef With {
            .FileID = BillitJson.Tekst(e, "FileID"),
            .FileName = BillitJson.Tekst(e, "FileName")
        }
    End Function

End Class

''' <summary>
''' Een <c>OrderLine</c> (lijn van een order of factuur).
''' De public read-definitie van een OrderLine-object.
''' </summary>
Friend Class BillitOrderlijn
    Public Property Description As String
    Public Property Reference As String
    ''' <summary>
    ''' Nothing when the line omits the value or it is not numeric, so callers must handle a missing
    ''' quantity or price.
    ''' </summary>
    Public Property Quantity As Decimal?
    Public Property UnitPriceExcl As Decimal?
    Public Property VATPercentage As Decimal?

End Class
End Namespace
