Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten
Partial Public Class SqlFacturen
    Implements IFacturen, Global.PrivoNix.Lijsten.IWeergavebron

#Region "Orders (verkoop, levering en facturatie)"

    ''' <summary>
    ''' Zet een verkooporder, of een deel van zijn lijnen, om naar een factuur.
    ''' Bij een conflict in de nummering wordt opnieuw geprobeerd.
    ''' </summary>
    Public Async Function OrderNaarFactuurAsync(
        order As String,
        facturatiebedrijf As Integer,
        Optional lijnen As IEnumerable(Of Integer) = Nothing,
        Optional naarFactuur As String = "") As Task(Of DocumentResultaat) _
            Implements IFacturen.OrderNaarFactuurAsync

        ' Retry wordt nodig doordat het autonummer voor de factuur pas achteraf wordt gevonden
        ' aan het eind van de transactie
        Const maxPogingen As Integer = 5
        ' Nothing means all lines, an empty list means no lines, and duplicates are dropped, e.g.
        ' {3,3,7} gives " AND seq_nr IN (3,7)".
        Dim tekstFilterLijnen As String = If(lijnen Is Nothing,
            "",
            If(lijnen.Any(),
                " AND seq_nr IN " + $"({String.Join(",", lijnen.Distinct())})",
                " AND 1 = 0"))

        ' Each attempt opens its own connection and transaction, so a failed attempt leaves
        ' nothing behind.
        For poging = 1 To maxPogingen

            Using verbinding = Await _db.OpenAsync()

                Using transactie = verbinding.BeginTransaction()

                    Try
                        ' A Nothing target is passed as an empty string, and spaces are trimmed.
                        Dim result = Await OrderNaarFactuurInTransactieAsync(
                            verbinding,
                            transactie,
                            order,
                            facturatiebedrijf,
                            tekstFilterLijnen,
                            If(naarFactuur, "").Trim())

                        ' A business error rolls back and returns at once, without a retry.
                        If result.Fout <> "" Then
                            transactie.Rollback()
                        Else
                            transactie.Commit()
                        End If

                        Return result

                    Catch ex As Exception When Nummering.IsSleutelconflict(ex) AndAlso poging < maxPogingen
                        transactie.Rollback()
                    End Try

                End Using
            End Using
        Next

        Return New DocumentResultaat With {
            .Fout = "geen vrij nummer gevonden; probeer opnieuw"
        }
    End Function

    ''' <summary>
    ''' Tel de orderlijnen met een hoeveelheid die nog niet doorgeboekt zijn.
    ''' </summary>
    Public Async Function OrderTeFacturerenAsync(order As String) As Task(Of Integer) _
           Implements IFacturen.OrderTeFacturerenAsync

        Using verbinding = Await _db.OpenAsync()
            ' A null transfer_type or quantity counts as 0.
            Return Await verbinding.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.order_line_customer WHERE invoice_id = @order AND ISNULL(transfer_type, 0) = 0 AND ISNULL(quantity, 0) <> 0", New With {.order = order})
        End Using
    End Function

#End Region

End Class
End Namespace
