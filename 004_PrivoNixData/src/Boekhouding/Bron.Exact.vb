' Turns JSON elements into plain accounting records and bundles them per entry. ExactRegel,
' ExactLeverancier, ExactDocumentInfo and ExactBijlage each have a shared Uit that reads named
' fields through ExactJson.Tekst, Datum and Getal into a new instance. ExactBoekstuk collects
' lines, a supplier, document info and attachments, and converts itself to and from JSON text with
' System.Text.Json, so NaarJson and VanJson depend on the same property names.
Namespace Boekhouding
    Public Class ExactRegel

        ''' <summary>
        ''' String properties start as empty text, so an instance built without Uit holds no Nothing
        ''' strings.
        ''' </summary>
        Public Property Boekstuk As String = ""

        Public Property Boekstuknummer As String = ""

        Public Property Omschrijving As String = ""

        Public Property Rekening As String = ""

        Public Property RekeningOmschrijving As String = ""

        ''' <summary>
        ''' Dates and amounts are nullable, so they can hold no value instead of 0 or Date.MinValue.
        ''' </summary>
        Public Property Datum As Date?

        Public Property Vervaldatum As Date?

        Public Property Relatie As String = ""

        Public Property Bedrag As Decimal?

        Public Property BtwBedrag As Decimal?

        Public Property BtwPercentage As Decimal?

        Public Property Onderwerp As String = ""

        Public Property Betaalreferentie As String = ""

        Public Property Soort As Integer

        Public Property UwRef As String = ""

        Public Property Divisie As String = ""

        Public Property Dagboek As String = ""

        Public Property Factuurnummer As String = ""

        ''' <summary>
        ''' Copies each JSON field into a property by name; only Type is converted here, and all
        ''' other conversions are left to ExactJson.
        ''' </summary>
        Public Shared Function Uit(e As System.Text.Json.JsonElement) As ExactRegel
            Dim soortGetal As Integer
            ' The TryParse result is not checked: when the Type text is absent or not an integer,
            ' soortGetal keeps its initial 0, so Soort becomes 0. For example, " 12 " gives 12
            ' because NumberStyles.Integer allows surrounding spaces and a sign, while "1.5" gives
            ' 0.
            Integer.TryParse(ExactJson.Tekst(e, "Type"), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, soortGetal)
            Return New ExactRegel With {
                .Boekstuk = ExactJson.Tekst(e, "EntryID"),
                .Boekstuknummer = ExactJson.Tekst(e, "EntryNumber"),
                .Omschrijving = ExactJson.Tekst(e, "Description"),
                .Rekening = ExactJson.Tekst(e, "GLAccountCode"),
                .RekeningOmschrijving = ExactJson.Tekst(e, "GLAccountDescription"),
                .Datum = ExactJson.Datum(e, "Date"),
                .Vervaldatum = ExactJson.Datum(e, "DueDate"),
                .Relatie = ExactJson.Tekst(e, "Account"),
                .Bedrag = ExactJson.Getal(e, "AmountFC"),
                .BtwBedrag = ExactJson.Getal(e, "AmountVATFC"),
                .BtwPercentage = ExactJson.Getal(e, "VATPercentage"),
                .Onderwerp = ExactJson.Tekst(e, "DocumentSubject"),
                .Betaalreferentie = ExactJson.Tekst(e, "PaymentReference"),
                .Soort = soortGetal,
                .UwRef = ExactJson.Tekst(e, "YourRef"),
                .Divisie = ExactJson.Tekst(e, "Division"),
                .Dagboek = ExactJson.Tekst(e, "JournalCode"),
                .Factuurnummer = ExactJson.Tekst(e, "InvoiceNumber")
            }
        End Function

    End Class

    Public Class ExactLeverancier

        Public Property Id As String = ""

        Public Property Naam As String = ""

        Public Property Btw As String = ""

        Public Property Adres1 As String = ""

        Public Property Adres2 As String = ""

        Public Property Gemeente As String = ""

        Public Property Land As String = ""

        Public Property Email As String = ""

        Public Property Telefoon As String = ""

        ''' <summary>
        ''' Adres1 and Adres2 come from two separate address lines and are kept apart, not joined.
        ''' </summary>
        Public Shared Function Uit(e As System.Text.Json.JsonElement) As ExactLeverancier
            Return New ExactLeverancier With {
                .Id = ExactJson.Tekst(e, "ID"),
                .Naam = ExactJson.Tekst(e, "Name"),
                .Btw = ExactJson.Tekst(e, "VATNumber"),
                .Adres1 = ExactJson.Tekst(e, "AddressLine1"),
                .Adres2 = ExactJson.Tekst(e, "AddressLine2"),
                .Gemeente = ExactJson.Tekst(e, "City"),
                .Land = ExactJson.Tekst(e, "Country"),
                .Email = ExactJson.Tekst(e, "Email"),
                .Telefoon = ExactJson.Tekst(e, "Phone")
            }
        End Function

    End Class

    Public Class ExactDocumentInfo

        Public Property Id As String = ""

        Public Property Onderwerp As String = ""

        Public Property Boekstuk As String = ""

        Public Property Bedrag As Decimal?

        Public Property Datum As Date?

        Public Shared Function Uit(e As System.Text.Json.JsonElement) As ExactDocumentInfo
            Return New ExactDocumentInfo With {
                .Id = ExactJson.Tekst(e, "ID"),
                .Onderwerp = ExactJson.Tekst(e, "Subject"),
                .Boekstuk = ExactJson.Tekst(e, "FinancialTransactionEntryID"),
                .Bedrag = ExactJson.Getal(e, "AmountFC"),
                .Datum = ExactJson.Datum(e, "DocumentDate")
            }
        End Function

    End Class

    Public Class ExactBijlage

        Public Property Id As String = ""

        Public Property Document As String = ""

        Public Property Bestandsnaam As String = ""

        Public Property Url As String = ""

        Public Shared Function Uit(e As System.Text.Json.JsonElement) As ExactBijlage
            Return New ExactBijlage With {
                .Id = ExactJson.Tekst(e, "ID"),
                .Document = ExactJson.Tekst(e, "Document"),
                .Bestandsnaam = ExactJson.Tekst(e, "FileName"),
                .Url = ExactJson.Tekst(e, "Url")
            }
        End Function

    End Class

    ''' <summary>
    ''' Groups one entry's lines, supplier, document and attachments together with its division and
    ''' administration keys.
    ''' </summary>
    Public Class ExactBoekstuk

        Public Property Divisie As String = ""

        Public Property Administratie As String = ""

        Public Property Boekstuk As String = ""

        ''' <summary>
        ''' The lists start empty, while Leverancier and Document start as Nothing and serialize as
        ''' null until assigned.
        ''' </summary>
        Public Property Regels As New List(Of ExactRegel)

        Public Property Leverancier As ExactLeverancier

        Public Property Document As ExactDocumentInfo

        Public Property Bijlagen As New List(Of ExactBijlage)

        Public Function NaarJson() As String
            ' Uses default serializer options, so every public property, nested lists and objects
            ' included, is written under its own name.
            Return System.Text.Json.JsonSerializer.Serialize(Me)
        End Function

        Public Shared Function VanJson(tekst As String) As ExactBoekstuk
            ' Null, empty or whitespace-only text returns Nothing without calling the
            ' deserializer, which would throw on such input.
            If String.IsNullOrWhiteSpace(tekst) Then Return Nothing
            ' Default options match property names case-sensitively, so this reads the text
            ' NaarJson writes; malformed JSON throws JsonException.
            Return System.Text.Json.JsonSerializer.Deserialize(Of ExactBoekstuk)(tekst)
        End Function

    End Class
End Namespace
