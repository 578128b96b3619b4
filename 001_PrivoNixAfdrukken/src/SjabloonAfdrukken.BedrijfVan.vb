' Finds the company number for a document, reading it from invoices directly or through the linked
' project for other tables.
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Contract
Imports PrivoNix.Data
Imports Dapper

Partial Public Class SjabloonAfdrukken
    Implements IAfdrukken, IHuisstijlen

    Private Async Function BedrijfVanAsync(conn As SqlConnection, sleutel As String, nummer As String,
                            type As Integer) As Task(Of Integer)
        Dim tabelNaam As String = Tabel(sleutel)
        Select Case tabelNaam
            ' ISNULL over MAX gives 0 rather than null when no row matches, and only this branch
            ' filters on type.
            Case "invoice" : Return Await conn.
                ExecuteScalarAsync(Of Integer) _
                ("SELECT ISNULL(MAX(invoice_company), 0) FROM TALTENIX.invoice WHERE id = @nummer AND type = @type",
                 New With {nummer, type})
            ' The company comes from the document's project, and type is ignored here.
            Case Else : Return Await conn.
                ExecuteScalarAsync(Of Integer) _
                ($"
SELECT ISNULL(MAX(p.invoice_company), 0) FROM TALTENIX.{tabelNaam} AS d INNER JOIN TALTENIX.project AS p ON p.id = d.project_id WHERE d.id = @nummer", New With {nummer})
        End Select
    End Function

End Class
