' Two async helpers read print data through Dapper on an open SqlConnection that the caller
' supplies. The first finds the billing company id. It comes from the invoice or estimate row, or
' from the project for other document kinds, and its description is then looked up in the system
' code table under code 61. The second loads one estimate with its VAT rate and turns it into
' placeholder/value pairs through a DictionaryFormatter set to the requested language.
Imports PrivoNix.Afdrukken
Imports PrivoNix.Common
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Afdrukken

    Partial Public Class SqlVersturen
        Implements PrivoNix.Afdrukken.IVersturen

        ''' <summary>
        ''' Bepaal het facturatiebedrijf en de omschrijving ervan voor het gevraagde document.
        ''' Facturen en offertes nemen het uit het document zelf, de andere documenten uit het project.
        ''' </summary>
        Private Async Function FacturatiebedrijfAsync(conn As SqlConnection, soort As DocumentSoort, nummer As String, type As Integer, projectId As String) As Task(Of (Integer, String))
            ' Nothing on an Integer is 0, which stands for "no billing company". It stays 0 for
            ' other document kinds when no project id is given.
            Dim facturatieBedrijf As Integer = Nothing

            'Neem het facturatiebedrijf uit het document of uit het project
            If soort = DocumentSoort.FactuurIn OrElse soort = DocumentSoort.FactuurUit Then
                ' ISNULL(MAX(...), 0) always yields exactly one row. A missing invoice or a NULL
                ' company therefore gives 0 instead of an empty result.
                facturatieBedrijf = Await conn.ExecuteScalarAsync(Of Integer)("SELECT ISNULL(MAX(invoice_company), 0) FROM TALTENIX.invoice WHERE id = @nummer AND type = @type", New With {.nummer = nummer, .type = type})
            ElseIf soort = DocumentSoort.Offerte Then
                facturatieBedrijf = Await conn.ExecuteScalarAsync(Of Integer)("SELECT ISNULL(MAX(invoice_company), 0) FROM TALTENIX.estimate WHERE id = @nummer", New With {.nummer = nummer})
            ElseIf Not String.IsNullOrWhiteSpace(projectId) Then
                facturatieBedrijf = Await conn.ExecuteScalarAsync(Of Integer)("SELECT ISNULL(MAX(invoice_company), 0) FROM TALTENIX.project WHERE id = @projectId", New With {.projectId = projectId})
            End If

            ' Comparing an Integer with Nothing is a test for 0. A zero company returns (0, "")
            ' without querying the code table.
            If facturatieBedrijf = Nothing Then Return (0, "")

            'Bepaal de omschrijving van het facturatiebedrijf
            Dim code = Await conn.ExecuteScalarAsync(Of String)($"SELECT LTRIM(RTRIM(ISNULL(descr_l1, N''))) FROM {_db.Sys}code WHERE code = 61 AND value = @id", New With {.id = facturatieBedrijf})
            ' The scalar is Nothing when no code row matches, and the caller then gets an empty
            ' description.
            If code Is Nothing Then code = ""

            Return (facturatieBedrijf, code)
        End Function

        Private Async Function OfferteveldenAsync(conn As SqlConnection, nummer As String, taal As Integer) As Task(Of List(Of (String, String)))
            Dim formatter As New DictionaryFormatter()
            formatter.LanguageId = taal

            ' The untyped Dapper row is cast to a dictionary for the formatter and is Nothing when
            ' the estimate does not exist. The LEFT JOIN keeps estimates without a VAT code, and
            ' their missing percentage counts as 0, so incl equals excl.
            formatter.Values = CType(Await conn.QueryFirstOrDefaultAsync($"
SELECT ISNULL(e.descr, N'') AS naam, ISNULL(CAST(e.subject AS nvarchar(max)), N'') AS onderwerp, ISNULL(e.dossier_id, N'') AS dossier,
       ISNULL((SELECT d.descr FROM TALTENIX.dossier AS d WHERE d.id = e.dossier_id), N'') AS dossiernaam, ISNULL(e.title, N'') AS titel,
       ISNULL(e.title_contact, N'') AS contacttitel, ISNULL(e.contact_email, N'') AS contactmail, ISNULL(e.building_principal, N'') AS bouwheer,
       ISNULL(e.architect, N'') AS architect, ISNULL(e.fax, N'') AS fax, ISNULL(e.param1, N'') AS p1, ISNULL(e.param2, N'') AS p2, ISNULL(e.param3, N'') AS p3,
       ISNULL(e.total_price, 0) AS excl, ISNULL(e.total_price, 0) * (1 + ISNULL(v.percentage, 0) / 100) AS incl
FROM TALTENIX.estimate AS e LEFT JOIN {_db.Sys}vat_code AS v ON v.id = e.vat_code WHERE e.id = @nummer", New With {.nummer = nummer}), IDictionary(Of String, Object))

            Dim result As New List(Of (String, String))
            ' An unknown estimate number yields an empty list.
            If formatter.Values Is Nothing Then Return result

            ' The text columns are read with f, and only the two price columns use g.
            Dim f As Func(Of String, String) = AddressOf formatter.GetText
            Dim g As Func(Of String, String) = AddressOf formatter.GetAmount

            ' @LINE always maps to an empty string.
            result.AddRange({
                ("@ESTIMATENAME", f("naam")), ("@ESTIMATEDESC", f("onderwerp")), ("@DOSSIERID", f("dossier")), ("@DOSSIERNAME", f("dossiernaam")), ("@RELATIONTITLE", f("titel")),
                ("@CONTACTTITLE", f("contacttitel")), ("@CONTACTEMAIL", f("contactmail")), ("@PRINCIPAL", f("bouwheer")), ("@ARCHITECT", f("architect")), ("@FAX", f("fax")), ("@EXTRA1", f("p1")), ("@EXTRA2", f("p2")), ("@EXTRA3", f("p3")), ("@TOTPRICEEXCL", g("excl")), ("@TOTPRICEVATINCL", g("incl")), ("@LINE", "")})

            Return result
        End Function

    End Class

End Namespace
