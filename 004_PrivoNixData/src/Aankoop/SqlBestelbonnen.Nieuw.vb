' Builds new purchase orders and supplies the lookups they need, all through Dapper queries
' against the TALTENIX tables. NieuwAsync opens one connection and reuses it for the supplier
' lookup, the delivery-day setting, ContactAsync and StandaardAdresAsync. StandaardAdresAsync is
' shared by NieuwAsync and LeveradresAsync, so both use the same default delivery address from the
' system table. Text results fall back to an empty string rather than Nothing.
Imports PrivoNix.Aankoop
Imports PrivoNix.Lijsten
Imports PrivoNix.Relaties
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Aankoop

    Partial Public Class SqlBestelbonnen
        Implements IBestelbonnen, IPrijsaanvragen, IWeergavebron

#Region "Gedeelde helpers (bestelbon + prijsaanvraag)"

        ''' <summary>
        ''' Reads the first row of the system table and builds the default delivery address as name,
        ''' street and "zipcode city", with one line for each.
        ''' </summary>
        Private Shared Async Function StandaardAdresAsync(ByVal conn As SqlConnection, ByVal tx As SqlTransaction) As Task(Of String)
            Dim rij = Await conn.QueryFirstOrDefaultAsync(Of (String, String, String, String))(
                "
SELECT TOP (1) ISNULL(order_deliveryaddress_name, N''), ISNULL(order_deliveryaddress_street, N''), ISNULL(order_deliveryaddress_zipcode, N''), ISNULL(order_deliveryaddress_city, N'')
FROM TALTENIX.[system]", transaction:=tx)
            ' Each column is wrapped in ISNULL, so Item1 is Nothing only when the table has no row
            ' at all.
            If rij.Item1 Is Nothing Then Return ""
            ' Trim removes the space between zipcode and city when both are empty, so that line
            ' stays blank.
            Return Adres(String.Join(vbCrLf, rij.Item1, rij.Item2, (rij.Item3 & " " & rij.Item4).Trim()))
        End Function

#End Region

#Region "IBestelbonnen"

        ''' <summary>
        ''' Returns Nothing when the supplier id is not found in the relation table.
        ''' </summary>
        Public Async Function NieuwAsync(ByVal leverancierId As Integer) As Task(Of Bestelbon) Implements IBestelbonnen.NieuwAsync
            Using conn = Await _db.OpenAsync()
                Dim leverancier = Await conn.QueryFirstOrDefaultAsync(Of (String, String))(
                    "SELECT ISNULL(name, N''), ISNULL(ref, N'') FROM TALTENIX.relation WHERE id = @leverancierId",
                    New With {.leverancierId = leverancierId})
                ' The ISNULL in the query means Item1 is Nothing only when no relation row
                ' matches.
                If leverancier.Item1 Is Nothing Then Return Nothing
                Dim leverTijd = Await conn.ExecuteScalarAsync(Of Integer)("SELECT TOP (1) ISNULL(order_delivery_days, 0) FROM TALTENIX.[system]")
                ' A delivery-day setting of 0 or less still gives a delivery date of tomorrow. For
                ' example, a setting of 5 gives today plus 5 days.
                Dim resultaat = New Bestelbon() With {
                    .LeverancierId = leverancierId,
                    .Leverancier = leverancier.Item1,
                    .LeverancierNummer = leverancier.Item2,
                    .Datum = Date.Today,
                    .Leverdatum = Date.Today.AddDays(If(leverTijd > 0, leverTijd, 1)),
                    .Contactpersoon = Await ContactAsync(conn, leverancierId),
                    .Leveradres = Await StandaardAdresAsync(conn, Nothing)
                }
                resultaat.AangemaaktDoor = Wie
                Return resultaat
            End Using
        End Function

        ''' <summary>
        ''' Returns the first contact of the supplier that has a non-empty name.
        ''' </summary>
        Private Shared Async Function ContactAsync(ByVal conn As SqlConnection, ByVal leverancierId As Integer) As Task(Of String)
            ' Contacts with a contact_link row for document 8 sort first, and seq_nr breaks ties
            ' within each group.
            Dim contact As String = Await conn.ExecuteScalarAsync(Of String)("
SELECT TOP (1) c.name FROM TALTENIX.relation_contact AS c
WHERE c.relation_id = @leverancierId AND ISNULL(c.name, N'') <> N''
ORDER BY CASE WHEN EXISTS (SELECT 1 FROM TALTENIX.contact_link AS k WHERE k.relation_id = c.relation_id AND k.seq_nr = c.seq_nr AND k.document_id = 8) THEN 0 ELSE 1 END, c.seq_nr",
                New With {.leverancierId = leverancierId})
            ' A supplier without named contacts yields an empty string.
            If contact Is Nothing Then contact = ""
            Return contact
        End Function

        Public Async Function StatussenAsync() As Task(Of List(Of Keuze)) Implements IBestelbonnen.StatussenAsync
            Using conn = Await _db.OpenAsync()
                ' The table name is the _db.Sys prefix followed by "code". Descriptions are
                ' trimmed and null descriptions become empty strings.
                Return (Await conn.QueryAsync(Of Keuze)(String.Format("SELECT value AS Waarde, LTRIM(RTRIM(ISNULL(descr_l1, N''))) AS Tekst FROM {0}code WHERE code = 22 ORDER BY value", _db.Sys))).ToList()
            End Using
        End Function

#End Region

#Region "IPrijsaanvragen"

        ''' <summary>
        ''' Returns the delivery address for a project, or an empty string when the project id is
        ''' unknown.
        ''' </summary>
        Public Async Function LeveradresAsync(ByVal projectId As String) As Task(Of String) Implements IBestelbonnen.LeveradresAsync
            Using conn = Await _db.OpenAsync()
                Dim adresRij = Await conn.QueryFirstOrDefaultAsync(Of (Boolean, String))("
SELECT CAST(ISNULL(p.fl_default_delivery_address, 0) AS bit), ISNULL(CAST(t.txt AS nvarchar(max)), N'')
FROM TALTENIX.project AS p LEFT JOIN TALTENIX.txt AS t ON t.txt_id = p.project_address AND p.project_address > 0
WHERE p.id = @projectId",
                    New With {.projectId = projectId})
                ' The text column is wrapped in ISNULL, so Nothing here means no project row
                ' matched.
                If adresRij.Item2 Is Nothing Then Return ""
                ' When the project's default-address flag is set, its own address text is ignored
                ' and the system default is used instead.
                If adresRij.Item1 Then Return Await StandaardAdresAsync(conn, Nothing) Else Return Adres(adresRij.Item2)
            End Using
        End Function

#End Region

    End Class

End Namespace
