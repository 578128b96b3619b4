' Converts a quotation into an order inside a database transaction, retrying with a fresh
' connection and transaction when Nummering.IsSleutelconflict accepts the thrown exception.
Imports PrivoNix.Documenten
Imports PrivoNix.Finance
Imports Dapper

Namespace Documenten

    ''' <summary>
    ''' SQL-gestuurde bedrijfslogica voor orderbevestigingen.
    ''' </summary>
    Partial Public Class SqlOrderbevestigingen
        Implements IOrderbevestigingen, Global.PrivoNix.Lijsten.IWeergavebron

        ''' <summary>
        ''' Zet een offerte <paramref name="offerteId"/> om in een order.
        ''' </summary>
        ''' <param name="offerteId">De offerte die omgezet moet worden.</param>
        ''' <param name="opties">Omzettingsinstellingen.</param>
        Public Async Function UitOfferteAsync(ByVal offerteId As String, ByVal opties As DoorboekOpties) As Task(Of OrderResultaat) _
            Implements IOrderbevestigingen.UitOfferteAsync

            ' Null options fall back to defaults.
            If opties Is Nothing Then opties = New DoorboekOpties()

            For poging As Integer = 1 To 5
                Using cn = Await _db.OpenAsync(), tx = cn.BeginTransaction()
                    Try
                        Dim resultaat = Await UitOfferteInTransactieAsync(cn, tx, offerteId, opties)
                        ' A non-empty Fout rolls back everything the conversion wrote, yet the
                        ' result is still returned.
                        If resultaat.Fout <> "" Then tx.Rollback() Else tx.Commit()
                        Return resultaat
                    Catch ex As Exception When Nummering.IsSleutelconflict(ex) AndAlso poging < 5
                        tx.Rollback()
                    Catch ex As InvalidOperationException
                        tx.Rollback()
                        ' Reported as a failed result rather than thrown.
                        Return New OrderResultaat() With {.Fout = ex.Message}
                    End Try
                End Using
            Next

            Return New OrderResultaat() With {.Fout = "Geen vrij nummer gevonden; probeer opnieuw."}
        End Function

    End Class

End Namespace
