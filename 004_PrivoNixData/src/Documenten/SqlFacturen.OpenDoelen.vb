' Finds the open target documents (delivery notes, invoices or credit notes) that a document can
' still be booked onto, and explains why a given target is refused. OpenDoelenVoorAsync reads
' customer and project from a source row through KlantEnProjectAsync, may switch an invoice to a
' credit note for a return delivery, and then hands off to OpenDoelenAsync. OpenDoelenAsync and
' OpenDoelFoutAsync both build on the shared DoelSql query text: the first lists candidates, and
' the second checks one number inside the caller's transaction.
Imports System.Threading
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten
    Partial Public Class SqlFacturen
        Implements PrivoNix.Documenten.IFacturen

        ''' <summary>
        ''' Haal de doelen op waar een pakbon, factuur, etc. (open) op kan aangerekend worden.
        ''' </summary>
        ''' <param name="soort">Soort doeldocumenten. 2=Leveringsbon</param>
        Public Async Function OpenDoelenAsync(soort As Integer, relatieId As Integer, projectId As String) As Task(Of List(Of PrivoNix.Documenten.Doeldocument)) Implements PrivoNix.Documenten.IFacturen.OpenDoelenAsync
            Using conn = Await _db.OpenAsync(CancellationToken.None)
                ' Delivery-note targets are queried under alias d and all others under alias f.
                ' Results are sorted newest date first, with id breaking ties so that equal dates
                ' keep a stable order.
                Dim order = If(soort = PrivoNix.Documenten.Doorboekspoor.Leveringsbon, " ORDER BY d.[date] DESC, d.id DESC", " ORDER BY f.[date] DESC, f.id DESC")
                ' The ORDER BY is appended after the DoelSql text, so that text must end without
                ' an ordering of its own.
                Return (Await conn.QueryAsync(Of PrivoNix.Documenten.Doeldocument)(DoelSql(soort) & order, DoelParameters(soort, relatieId, projectId))).ToList
            End Using
        End Function

        ''' <summary>
        ''' Voer de doelen-query uit voor een specifiek document waar van de
        ''' gegevende parameters; maak foutboodschap. Geef "" indien ok.
        ''' </summary>
        Friend Shared Async Function OpenDoelFoutAsync(conn As SqlConnection, tx As SqlTransaction, soort As Integer, nummer As String, relatieId As Integer, projectId As String) As Task(Of String)
            ' This uses the same alias choice as OpenDoelenAsync so that the id column of the
            ' DoelSql query can be addressed.
            Dim alias_ = If(soort = PrivoNix.Documenten.Doorboekspoor.Leveringsbon, "d", "f")

            ' Dropping TOP (50) keeps the row limit from hiding a valid target outside the first
            ' fifty. The extra AND narrows the open-target query to this one number, so a count
            ' above zero means the target is still open. A project of Nothing is sent as an empty
            ' string, and type is 2 for a credit note and 1 otherwise.
            Dim n = Await conn.ExecuteScalarAsync(Of Integer)($"SELECT COUNT(*) FROM ({DoelSql(soort).Replace("SELECT TOP (50)", "SELECT")} AND {alias_}.id = @nummer) AS x",
                                                              New With {.relatie = relatieId, .project = If(projectId, "").Trim, .type = If(soort = OpCreditnota, 2, 1), .nummer = nummer},
                                                              transaction:=tx)
            If n > 0 Then Return ""

            ' The target is not open, so a second count separates a missing document from one that
            ' exists but no longer qualifies; tabel only names it in the message.
            Dim tabel = If(soort = PrivoNix.Documenten.Doorboekspoor.Leveringsbon, "leveringsbon", If(soort = OpCreditnota, "creditnota", "factuur"))
            n = Await conn.ExecuteScalarAsync(Of Integer)(If(soort = PrivoNix.Documenten.Doorboekspoor.Leveringsbon, "SELECT COUNT(*) FROM TALTENIX.delivery WHERE id = @nummer", "SELECT COUNT(*) FROM TALTENIX.invoice WHERE id = @nummer AND type = @type"),
                                                          New With {.nummer = nummer,
                                                                    .type = If(soort = OpCreditnota, 2, 1)},
                                                          transaction:=tx)
            ' For example, soort Leveringsbon with nummer 123 and no delivery row gives
            ' "leveringsbon 123 bestaat niet", while an existing row gives the not-open message.
            Return If(n = 0, $"{tabel} {nummer} bestaat niet",
                             $"{tabel} {nummer} staat niet meer open om op bij te boeken (afgewerkt, gefactureerd, verstuurd, geboekt, betaald, of van een ander project of een andere klant)")
        End Function

        ''' <summary>
        ''' Haal de doelen waarop het gegeven document kan worden aangerekend op.
        ''' Doe dit op basis van relatie en project, op basis van het gegevende leveringsdocument of rechtstreeks van een order of werkdokument.
        ''' </summary>
        Public Async Function OpenDoelenVoorAsync(soort As Integer, bronSoort As Integer, bron As String) As Task(Of List(Of PrivoNix.Documenten.Doeldocument)) Implements PrivoNix.Documenten.IFacturen.OpenDoelenVoorAsync
            ' Delivery notes map to delivery and work documents to workdoc, and every other source
            ' kind maps to order_customer.
            Dim boekTabel = If(bronSoort = PrivoNix.Documenten.Doorboekspoor.Leveringsbon, "delivery", If(bronSoort = PrivoNix.Documenten.Doorboekspoor.Werkbon, "workdoc", "order_customer"))

            Dim k As (Integer, String)
            Using conn = Await _db.OpenAsync(CancellationToken.None)
                ' This runs without a transaction, and a missing source row yields the default
                ' tuple of 0 and Nothing.
                k = Await KlantEnProjectAsync(conn, Nothing, boekTabel, bron)
                ' An invoice booked onto a delivery flagged as returned goods must target credit
                ' notes instead. ISNULL treats an unset flag as not a return.
                If boekTabel = "delivery" AndAlso soort = OpFactuur AndAlso Await conn.ExecuteScalarAsync(Of Boolean)("SELECT CAST(ISNULL(fl_returnmentDoc, 0) AS bit) FROM TALTENIX.delivery WHERE id = @bron", New With {.bron = bron}) Then
                    soort = OpCreditnota
                End If
            End Using
            ' The connection is already disposed here, because OpenDoelenAsync opens its own.
            ' Without a customer or project there is nothing to filter on, so an empty list is
            ' returned instead of running a query.
            Return If(k.Item1 = 0 AndAlso If(k.Item2, "") = "",
                                    New List(Of PrivoNix.Documenten.Doeldocument),
                                    Await OpenDoelenAsync(soort, k.Item1, k.Item2))
        End Function

        ''' <summary>
        ''' tabel is placed into the SQL text as a table name, while nummer is sent as a parameter.
        ''' Null columns come back as 0 and an empty string.
        ''' </summary>
        Friend Shared Async Function KlantEnProjectAsync(conn As SqlConnection, tx As SqlTransaction, tabel As String, nummer As String) As Task(Of (Integer, String))
            Return Await conn.QuerySingleOrDefaultAsync(Of (Integer, String))(
                                $"SELECT ISNULL(relation_id, 0), ISNULL(project_id, N'') FROM TALTENIX.{tabel} WHERE id = @nummer",
                                New With {.nummer = nummer},
                                transaction:=tx)
        End Function

    End Class

End Namespace
