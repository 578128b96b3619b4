' Writes accounting-link mutations to an SQL audit table and reads them back. LogAsync prepares
' the table with MaakTabel, then inserts one row per mutation. LogboekAsync lists only row
' metadata, newest first, and LogInhoudAsync fetches the large content of a single row by id.
' Diagnostic text goes to a log file instead, and IsStandaardAsync tells whether a company has the
' lowest invoice-company id.
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Boekhouding

Namespace Boekhouding

Partial Public Class SqlBoekhouding

#Region "Audit log"

    ''' <summary>Logt een mutatie naar de auditlog.</summary>
    Private Async Function LogAsync(koppeling As BoekhoudKoppeling, soort As String, sleutel As String, r As BoekhoudResultaat) As Task
        Using conn As SqlConnection = Await _db.OpenAsync()
            Await conn.ExecuteAsync(MaakTabel)
            ' Text fields are cut to their column sizes: key 80, external id 100, message 2000 and
            ' content 1,000,000 characters. Empty content is stored as NULL, which LogboekAsync
            ' later reports as HeeftInhoud = 0.
            Await conn.ExecuteAsync(
                "
INSERT INTO TALTENIX.erp_boekhouding_log (tijd, wie, bedrijf, pakket, soort, sleutel, status, extern_id, melding, inhoud)
VALUES (GETDATE(), @wie, @bedrijf, @pakket, @soort, @sleutel, @status, @extern, @melding, @inhoud)",
                New With {
                    .wie = Wie, .bedrijf = koppeling.Bedrijf, .pakket = koppeling.Pakket.ToString(), .soort = soort,
                    .sleutel = Left(sleutel, 80), .status = r.Status, .extern = Left(r.ExternId, 100),
                    .melding = Left(r.Melding, 2000),
                    .inhoud = If(r.Inhoud = "", Nothing, Left(r.Inhoud, 1000000))})
        End Using
    End Function

    ''' <summary>Levert de laatste max log-regels (meta, zonder grote inhoud), nieuwste eerst.</summary>
    Public Async Function LogboekAsync(bedrijf As Integer, Optional max As Integer = 500) As Task(Of List(Of BoekhoudLogRegel)) Implements IBoekhouding.LogboekAsync
        Using conn As SqlConnection = Await _db.OpenAsync()
            ' When LogBestaatAsync reports false, an empty list is returned without running the
            ' query.
            If Not Await LogBestaatAsync(conn) Then Return New List(Of BoekhoudLogRegel)
            ' TOP (@max) caps the rows, and id DESC puts the newest first. ISNULL turns missing
            ' text into empty strings, and only a bit flag stands in for the content.
            Return (Await conn.QueryAsync(Of BoekhoudLogRegel)(
                "
SELECT TOP (@max) id AS Id, tijd AS Tijd, ISNULL(wie, N'') AS Wie, bedrijf AS Bedrijf, pakket AS Pakket, soort AS Soort, sleutel AS Sleutel, status AS Status,
       ISNULL(extern_id, N'') AS ExternId, ISNULL(melding, N'') AS Melding, CAST(CASE WHEN inhoud IS NULL THEN 0 ELSE 1 END AS bit) AS HeeftInhoud
FROM TALTENIX.erp_boekhouding_log WHERE bedrijf = @bedrijf ORDER BY id DESC",
                New With {.max = max, .bedrijf = bedrijf})).ToList
        End Using
    End Function

    ''' <summary>Haalt de volledige inhoud (request/antwoord-JSON) van een enkele log-regel op.</summary>
    Public Async Function LogInhoudAsync(id As Long) As Task(Of String) Implements IBoekhouding.LogInhoudAsync
        Using conn As SqlConnection = Await _db.OpenAsync()
            Dim inhoud As String = Await conn.ExecuteScalarAsync(Of String)(
                "SELECT inhoud FROM TALTENIX.erp_boekhouding_log WHERE id = @id", New With {.id = id})
            ' Both a missing row and a NULL content give an empty string.
            Return If(inhoud, "")
        End Using
    End Function

    ''' <summary>Een diagnoseregel van een stekker, met bedrijf en pakket ervoor, in het logbestand.</summary>
    Private Shared Function LogTextAsync(koppeling As BoekhoudKoppeling, regel As String) As Task
        ' Task.Run moves the synchronous file write off the caller, with lines such as "3 Pakket:
        ' text".
        Return Task.Run(Sub() BoekhoudLogbestand.Schrijf($"{koppeling.Bedrijf} {koppeling.Pakket}: {regel}"))
    End Function

#End Region

    ''' <summary>Is het bedrijf het standaard boekhouding-bedrijf (laagste id in invoice_companies)?</summary>
    Private Shared Async Function IsStandaardAsync(conn As SqlConnection, bedrijf As Integer) As Task(Of Boolean)
        Dim laagste As Integer? = Await conn.ExecuteScalarAsync(Of Integer?)("SELECT MIN(id) FROM TALTENIX.invoice_companies")
        ' MIN over an empty table gives NULL, so company 1 then counts as standard. With ids 4 and
        ' 7, only 4 is standard.
        Return bedrijf = laagste.GetValueOrDefault(1)
    End Function

End Class

End Namespace
