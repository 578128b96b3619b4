' Defines plain data classes: a line with quantity, unit price and VAT fields, a customer record
' that writes itself as JSON, and an exception type. BillitNieuweKlant.Json passes a lambda to
' BillitJson.MaakJson and adds fixed values that no property stores.
Namespace Boekhouding
    Friend Class BillitVerkooplijn

        Public Property Quantity As Decimal

        Public Property UnitPriceExcl As Decimal

        Public Property Reference As String

        Public Property Description As String

        Public Property VATPercentage As Decimal

        ''' <summary>
        ''' Nullable, so an unset VAT type stays Nothing rather than defaulting to 0.
        ''' </summary>
        Public Property VATType As Integer?

    End Class

    Friend Class BillitNieuweKlant

        Public Property Phone As String

        Public Property Mobile As String

        Public Property Nr As String

        Public Property Name As String

        Public Property VATNumber As String

        Public Property VATLiable As Boolean

        Public Property Email As String

        Public Property Street As String

        Public Property Zipcode As String

        Public Property City As String

        Public Property CountryCode As String

        Public Property SendUBL As Boolean

        ''' <summary>
        ''' Writes keys in a fixed order; Name fills both Name and DisplayName, and the address
        ''' fields go out twice, at top level and inside BillingAddress.
        ''' </summary>
        Friend Function Json() As String
            Return BillitJson.MaakJson(
                Sub(w)
                    w.WriteStartObject()
                    ' PartyType, VATDeductable, Language and SendPDF are constants here, so
                    ' changing them means editing this method.
                    w.WriteString("PartyType", "Customer")
                    BillitJson.SchrijfTekstAlsIngevuld(w, "Phone", Phone)
                    BillitJson.SchrijfTekstAlsIngevuld(w, "Mobile", Mobile)
                    BillitJson.SchrijfTekstAlsIngevuld(w, "Nr", Nr)
                    BillitJson.SchrijfTekstAlsIngevuld(w, "Name", Name)
                    BillitJson.SchrijfTekstAlsIngevuld(w, "DisplayName", Name)
                    BillitJson.SchrijfTekstAlsIngevuld(w, "VATNumber", VATNumber)
                    w.WriteBoolean("VATLiable", VATLiable)
                    w.WriteBoolean("VATDeductable", False)
                    w.WriteString("Language", "NL")
                    BillitJson.SchrijfTekstAlsIngevuld(w, "Email", Email)
                    BillitJson.SchrijfTekstAlsIngevuld(w, "Street", Street)
                    BillitJson.SchrijfTekstAlsIngevuld(w, "Zipcode", Zipcode)
                    BillitJson.SchrijfTekstAlsIngevuld(w, "City", City)
                    BillitJson.SchrijfTekstAlsIngevuld(w, "CountryCode", CountryCode)
                    w.WriteBoolean("SendPDF", True)
                    w.WriteBoolean("SendUBL", SendUBL)
                    w.WriteStartObject("BillingAddress")
                    BillitJson.SchrijfTekstAlsIngevuld(w, "Street", Street)
                    ' Inside the nested object the postcode key is spelled ZipCode, while the
                    ' top-level key is Zipcode.
                    BillitJson.SchrijfTekstAlsIngevuld(w, "ZipCode", Zipcode)
                    BillitJson.SchrijfTekstAlsIngevuld(w, "City", City)
                    BillitJson.SchrijfTekstAlsIngevuld(w, "CountryCode", CountryCode)
                    ' The first WriteEndObject closes BillingAddress and the second closes the
                    ' outer object; reordering or dropping either unbalances the JSON.
                    w.WriteEndObject()
                    w.WriteEndObject()
                End Sub, False)
        End Function

    End Class

    Friend Class BillitFout
        Inherits Exception

        Public Sub New(boodschap As String, status As Integer)
            MyBase.New(boodschap)
            ' Sets the backing field of the read-only auto property; Status is assigned nowhere
            ' else.
            _Status = status
        End Sub

        Public ReadOnly Property Status As Integer

    End Class
End Namespace
