Imports PrivoNix.Aankoop
Imports PrivoNix.Adressen
Imports PrivoNix.Btw
Imports PrivoNix.Verkoop
Imports PrivoNix.Lijsten
Imports PrivoNix.Reporting
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Aankoop
    Partial Public Class SqlAankoopfacturen
        Implements IAankoopfacturen, IWeergavebron

        ''' <inheritdoc/>
        Public Async Function HaalIngaveAsync(id As Integer) As Task(Of AankoopIngave) Implements IAankoopfacturen.HaalIngaveAsync

            Using connectie = Await _db.OpenAsync

                Dim r = Await connectie.QueryFirstOrDefaultAsync(Of IngaveRij)(String.Format(KopSql, ""), New With {.id = id})
                If r Is Nothing Then Return Nothing
                r.Vergrendeld = r.Reden

                r.Memo = Await Teksten.LeesAsync(connectie, r.MemoId)

                Dim l = Await connectie.QueryAsync(Of LijnRijDb)(String.Format(LijnenSql, ""), New With {.id = id})
                r.Lijnen = l.Select(Function(d) New IngaveLijn(d)).ToList

                Return r
            End Using

        End Function

        ''' <inheritdoc/>
        Public Async Function BewaarIngaveAsync(f As AankoopIngave) As Task(Of IngaveResultaat) Implements IAankoopfacturen.BewaarIngaveAsync

            Dim resultaat As New IngaveResultaat

            If f Is Nothing Then
                resultaat.Fout = "Niets om te bewaren."
                Return resultaat
            End If

            resultaat.Id = f.Id

            If f.Soort <> Boekhouding.Dagboeken.Verkoopfactuur AndAlso f.Soort <> Boekhouding.Dagboeken.Creditnota Then
                resultaat.Fout = "Kies factuur of creditnota."
                Return resultaat
            End If

            If f.LeverancierId = 0 Then
                resultaat.Fout = "Kies de leverancier."
                Return resultaat
            End If

            Dim factuurnummer As String = Kort(f.Factuurnummer, 50)

            If factuurnummer = "" Then
                resultaat.Fout = "Vul het factuurnummer van de leverancier in (verplicht, zoals in TALTENIX)."
                Return resultaat
            End If

            ' Lege lijnen eruit (net zoals bij de verkoopfacturen)
            Dim l = f.Lijnen.Where(Function(x) If(x.Rekening, "").Trim <> "" OrElse Not (Math.Abs(x.Bedrag) < 0.005) OrElse Not (Math.Abs(x.Btw) < 0.005)).ToList

            For r As Integer = 0 To l.Count - 1
                If If(l(r).Rekening, "").Trim = "" Then
                    resultaat.Fout = $"Lijn {r + 1}: de rekening is niet ingevuld."
                    Return resultaat
                End If
            Next

            ' Each attempt uses its own connection and transaction, so a failed attempt leaves
            ' nothing behind for the next one.
            For pogingen = 1 To 5

                Using connectie = Await _db.OpenAsync
                    Using transactie = connectie.BeginTransaction
                        Try

                            Dim s = Await SchrijfIngaveAsync(connectie, transactie, f, factuurnummer, l, resultaat)

                            ' An empty string from the write means success; any other text is the
                            ' error to report.
                            If s = "" Then
                                transactie.Commit()
                            Else
                                transactie.Rollback()
                                resultaat.Fout = s
                                ' The transaction was rolled back, so whatever the write put into
                                ' the result is reset to match.
                                resultaat.Meldingen.Clear()

                                resultaat.Id = f.Id
                                If f.Id = 0 Then resultaat.Journaal = ""
                            End If
                            Return resultaat


                        Catch ex As SqlException When f.Id = 0 AndAlso Nummering.IsSleutelconflict(ex)
                            ' In het geval van een gelijktijdig opgeslagen verkoopfactuur, trekt het systeem zich niks aan van onze
                            ' poging om hetzelfde interne factuurnummer te gebruiken. We kunnen opnieuw proberen, want de volgende 
                            ' keer vragen we een nieuw interne factuurnummer op, dat ongebruikt is. 

                            transactie.Rollback()
                            ' Only new entries get here and retry; clear what this attempt set so
                            ' the next starts clean.
                            resultaat.Id = 0
                            resultaat.Journaal = ""
                            resultaat.Meldingen.Clear()

                        Catch ex As SqlException

                            ' Other SQL errors, and key conflicts on an existing entry, end
                            ' without retrying.
                            transactie.Rollback()
                            resultaat.Fout = ex.Message
                            resultaat.Id = f.Id
                            Return resultaat

                        End Try
                    End Using
                End Using
            Next

            ' Reached only when all five attempts hit a key conflict.
            resultaat.Fout = "Geen vrij nummer gevonden na 5 pogingen (TALTENIX maakt gelijktijdig aankoopfacturen)."
            Return resultaat

        End Function

    End Class

End Namespace
