Imports System.Text.Json

Namespace Boekhouding
''' <summary>
''' Een uitgaande factuur (Accountancy/2025-10/Orders, OrderDirection 'Income') 
''' zoals ze naar Billit gaat.
''' </summary>
Friend Class BillitVerkooporder

    Public Property OrderNumber As String
    Public Property OrderType As String
    ''' <summary>
    ''' Dates are passed as text and written unchanged. This class applies no date format.
    ''' </summary>
    Public Property OrderDate As String
    Public Property ExpiryDate As String
    Public Property Reference As String
    Public Property OrderTitle As String
    Public Property PaymentReference As String
    ''' <summary>
    ''' Lijnen is never Nothing by default. An empty list writes an empty OrderLines array.
    ''' </summary>
    Public Property Lijnen As New List(Of BillitVerkooplijn)
    Public Property PdfNaam As String
    Public Property Pdf As Byte()
    ' True: bij Billit af te wikkelen onder het btw-stelsel Verlegging van heffing naar de afnemer
    Public Property VATShifted As Boolean
    ' Billit-ID van de klant
    Public Property CustomerID As Integer?


    ''' <summary>
    ''' Serialiseren volgens het Billit Order Object van een Verkoop: Accountancy/2025-10/Orders/Add
    ''' </summary>
    ''' <param name="echtePdf">True: de PDF wordt als Base64 meegestuurd. 
    ''' False: alleen een aanduiding met de grootte van de PDF (bv. voor debug-uitvoer).</param>
    Friend Function Json(echtePdf As Boolean) As String
        ' The output is always indented.
        Return MaakJson(Sub(w)
                            ' We bouwen de create-json als volgt, met vanboven nederwaarts
                            ' de gedefinieerde Billit-velden, in de gedefinieerde volgorde.
                            w.WriteStartObject()
                            w.WriteNull("Id") ' Niet te definieren door gebruiker
                            SchrijfTekst(w, "OrderNumber", OrderNumber)
                            SchrijfTekst(w, "OrderType", OrderType)
                            ' This is always "Income", whatever else is set.
                            w.WriteString("OrderDirection", "Income")
                            w.WriteNull("Status") ' Niet te definieren door gebruiker
                            w.WriteNull("Date") ' Niet te definieren door gebruiker
                            w.WriteNull("DueDate") ' Niet te definieren door gebruiker
                            ' TotalAmount is always sent as 0.0 and never computed from the lines.
                            SchrijfBedrag(w, "TotalAmount", 0D)
                            w.WriteNull("Currency")
                            SchrijfTekst(w, "OrderDate", OrderDate)
                            SchrijfTekst(w, "ExpiryDate", ExpiryDate)
                            SchrijfTekst(w, "Reference", Reference)
                            SchrijfTekst(w, "OrderTitle", OrderTitle)
                            SchrijfTekst(w, "PaymentReference", PaymentReference)
                            w.WriteNull("CounterParty") ' CustomerID wordt apart meegegeven
                            w.WriteStartArray("OrderLines")
                            For Each l As BillitVerkooplijn In Me.Lijnen
                                w.WriteStartObject()
                                ' Every line gets OrderLineID 0.
                                w.WriteNumber("OrderLineID", 0) ' Niet te definieren door gebruiker
                                ' Nothing writes null. A whole quantity such as 2 is written as
                                ' 2.0.
                                SchrijfBedrag(w, "Quantity", l.Quantity)
                                SchrijfBedrag(w, "UnitPriceExcl", l.UnitPriceExcl)
                                SchrijfTekst(w, "Reference", l.Reference)
                                SchrijfTekst(w, "Description", l.Description)
                                w.WriteNull("TotalExcl") ' Niet te definieren door gebruiker
                                w.WriteNull("TotalVAT") ' Niet te definieren door gebruiker
                                SchrijfBedrag(w, "VATPercentage", l.VATPercentage)
                                w.WriteNull("VentilationCode")
                                w.WriteNull("CustomFields")
                                w.WriteBoolean("InclLeading", False)
                                w.WriteNull("TotalIncl") ' Niet te definieren door gebruiker
                                w.WriteNull("DescriptionExtended") ' Niet te definieren door gebruiker
                                SchrijfGeheel(w, "VATType", l.VATType)
                                w.WriteEndObject()
                            Next
                            w.WriteEndArray()
                            ' The OrderPDF object is always present, even without a PDF. FileName
                            ' is null only when PdfNaam is Nothing.
                            w.WriteStartObject("OrderPDF")
                            w.WriteNull("FileID") ' Niet te definieren door gebruiker
                            SchrijfTekst(w, "FileName", PdfNaam)
                            ' With echtePdf False, FileContent holds a size label such as "[PDF
                            ' 2048 bytes]", which is not Base64 and cannot be decoded as the file.
                            ' An empty array gives "" or "[PDF 0 bytes]".
                            If Pdf Is Nothing Then
                                w.WriteNull("FileContent")
                            ElseIf echtePdf Then
                                w.WriteString("FileContent", Convert.ToBase64String(Pdf))
                            Else
                                w.WriteString("FileContent", $"[PDF {Pdf.Length} bytes]")
                            End If
                            w.WriteEndObject()
                            ' The PDF is always requested as an e-mail attachment, and UBL never
                            ' is.
                            w.WriteBoolean("EmailAttachmentPDF", True)
                            w.WriteBoolean("EmailAttachmentUBL", False)
                            w.WriteBoolean("VATShifted", VATShifted)
                            ' A CustomerID of Nothing writes null. With CounterParty also null, no
                            ' customer is named at all.
                            SchrijfGeheel(w, "CustomerID", CustomerID)
                            w.WriteEndObject()
                        End Sub, ingesprongen:=True)
    End Function

End Class
End Namespace
