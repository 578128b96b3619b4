Imports PrivoNix.Aankoop
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Aankoop
    Partial Public Class SqlAankoopfacturen : Implements IAankoopfacturen, Global.PrivoNix.Lijsten.IWeergavebron

        ''' <summary>
        ''' Voer <paramref name="werk"/> uit in een transactie
        ''' </summary>
        ''' <param name="werk">De functie die het werk uitvoert. De geopende verbinding en de transactie worden meegegeven.
        ''' Treedt een SqlException op, dan wordt gerollbacked.
        ''' Retourwaarde van lege string is succes (anders rollback)</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Async Function InTransactieAsync(werk As Func(Of SqlConnection, SqlTransaction, Task(Of String))) As Task(Of String)
            Using cn = Await _db.OpenAsync
                Using transactie = cn.BeginTransaction
                    Try
                        Dim vervolg = Await werk(cn, transactie)
                        ' Only an empty string commits. Any other value is treated as an error
                        ' message.
                        If vervolg = "" Then
                            transactie.Commit()
                        Else
                            transactie.Rollback()
                        End If

                        Return vervolg

                    Catch ex As SqlException
                        transactie.Rollback()
                        ' A SqlException is returned as the message. Other exceptions propagate,
                        ' and disposing the uncommitted transaction rolls it back.
                        Return ex.Message
                    End Try
                End Using
            End Using
        End Function


        ''' <summary>
        ''' Algemene hulproutine voor routines die een of meerdere ids en een optionele set namen verwachten
        ''' </summary>
        ''' <param name="ids"></param>
        ''' <param name="namen"></param>
        ''' <returns>Integers: aantal succesvol uitgevoerd, Strings: gegenereerde foutmeldingen. Niet te vinden elementen worden zonder fout overgeslagen</returns>
        Public Async Function ToewijzenAsync(ids As IEnumerable(Of Integer), Optional namen As IList(Of String) = Nothing) As Task(Of (Integer, String)) Implements IAankoopfacturen.ToewijzenAsync
            Dim goedkeuringsInstellingen = Await GoedkeurInstellingenAsync()
            Dim rijenBijgewerkt As Integer = 0
            Dim opmerkingen As New List(Of String)
            Using cn = Await _db.OpenAsync
                Using transactie = cn.BeginTransaction
                    Try
                        For Each id In ids.Distinct
                            Dim rij = Await LeesPlaatsenAsync(cn, transactie, id)
                            If IsNothing(rij) Then Continue For

                            ' Given names apply to every id. Without them, each invoice gets its
                            ' own proposal.
                            Dim voorstel = If(namen, Await VoorstelAsync(cn, transactie, id, goedkeuringsInstellingen))

                            'Puur toevoegen
                            Dim aangevuldeNamen = (From n In voorstel
                            Select n.Trim).Where(Function(n) n <> "").ToList

                            Dim voorstelNamen = rij.Namen
                            Dim opmerking As New List(Of String)

                            For Each naam In aangevuldeNamen
                                ' The comparison ignores case, so "Jan" does not get a second slot
                                ' next to "jan".
                                If voorstelNamen.Contains(naam, StringComparer.OrdinalIgnoreCase) Then Continue For

                                ' An empty string marks a free slot.
                                Dim index = Array.FindIndex(voorstelNamen, Function(x) x = "")
                                If index < 0 Then
                                    'Lijsten zijn vol; stoppen
                                    opmerkingen.Add(id.ToString)
                                    ' The remaining names for this invoice are dropped. Names
                                    ' already placed stay and are still logged.
                                    Exit For
                                Else
                                    ' Writing the name into the array means a repeated name later
                                    ' in the same input is also skipped by the check above.
                                    voorstelNamen(index) = naam
                                    ' index is zero-based and the columns are one-based: index 0
                                    ' fills approve_name1. The approval flag and remark of that
                                    ' slot are reset for the new name.
                                    Await cn.ExecuteAsync($"UPDATE TALTENIX.purchase SET approve_name{index + 1} = @n, approve{index + 1} = 0, approve_remark{index + 1} = N'' WHERE id = @id", New With {.n = naam, .id = id}, transactie)
                                    opmerking.Add($"Goedkeuring {index + 1} door {naam}")
                                End If
                            Next

                            If opmerking.Count > 0 Then
                                Await LogAsync(cn, transactie, id, rij.Opmerking, String.Join(", ", opmerking))
                                rijenBijgewerkt += 1
                            End If
                        Next

                        transactie.Commit()

                        Return (rijenBijgewerkt, If(opmerkingen.Count > 0, $"{opmerkingen.Count} factuur/facturen hadden al drie goedkeurders: daar is niet iedereen bijgezet.", ""))
                    Catch ex As SqlException
                        ' Any SqlException undoes all invoices, so the count is 0.
                        transactie.Rollback()
                        Return (0, ex.Message)
                    End Try

                End Using
            End Using
        End Function

        ''' <summary>
        ''' Algemene hulproutine voor het zetten van de betalings- en boekhoudvlaggen
        ''' </summary>
        ''' <param name="ids"></param>
        ''' <returns>Integers: aantal succesvol uitgevoerd, Strings: gegenereerde foutmeldingen. Deze worden door aanroepende partij samengevoegd</returns>
        Public Async Function VlaggenAsync(ids As IEnumerable(Of Integer), betaling As Boolean?, boekhouding As Boolean?) As Task(Of (Integer, String)) Implements IAankoopfacturen.VlaggenAsync
            If IsNothing(betaling) AndAlso IsNothing(boekhouding) Then Return (0, "")

            ' Only invoices whose flags really change are written, logged and counted.
            Dim vlaggen As New ApprovalFlagSync(Nothing) With {.Ids = ids, .ApprovePayment = betaling, .ApproveAccountancy = boekhouding, .Owner = Me}
            Dim vervolg = Await InTransactieAsync(AddressOf vlaggen.SyncApprovalFlagsAsync)

            ' After a rollback, nothing was saved, so report 0.
            Return (If(vervolg = "", vlaggen.ChangeCount, 0), vervolg)
        End Function
    End Class
End Namespace
