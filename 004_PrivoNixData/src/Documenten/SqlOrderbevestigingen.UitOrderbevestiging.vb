' Creates a new job-preparation order from a stored order confirmation, for the same customer and
' with the confirmation's article lines. The confirmation is read and filtered first. Each attempt
' then opens its own connection and transaction, checks that no job preparation already refers to
' this confirmation, builds the header with NieuwKopUitRelatieAsync and saves it with
' BewaarNieuwAsync. The transaction commits only when every step succeeds. A key conflict
' recognised by Nummering.IsSleutelconflict rolls back and starts a fresh attempt.
Imports PrivoNix
Imports PrivoNix.Catalogus
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten

Imports Dapper

Imports Microsoft.Data.SqlClient

Namespace Documenten
    Partial Public Class SqlOrderbevestigingen
        Implements IOrderbevestigingen,
                   IWeergavebron

        ''' <summary>
        ''' Maakt een werkvoorbereiding uit een orderbevestiging:
        ''' een nieuwe order voor dezelfde klant met de artikellijnen
        ''' van de orderbevestiging.
        ''' </summary>
        ''' <param name="nummer">Het nummer van de orderbevestiging.</param>
        Public Async Function UitOrderbevestigingAsync(nummer As String) As Task(Of OrderResultaat) Implements IOrderbevestigingen.UitOrderbevestigingAsync
            ' The method refuses unless this instance's _wv flag is set, and it checks this before
            ' touching the database.
            If Not _wv Then
                Return New OrderResultaat With {.Fout = "Enkel een werkvoorbereiding kan uit een orderbevestiging gemaakt worden."}
            End If
            ' The confirmation is read through a new SqlOrderbevestigingen on the same _db with
            ' False as the second argument. This read happens outside the transaction opened
            ' later, so it is not repeated on a retry.
            Dim bevestiging = Await (New SqlOrderbevestigingen(_db, False)).HaalAsync(nummer)
            If bevestiging Is Nothing Then
                Return New OrderResultaat With {.Fout = "De orderbevestiging bestaat niet meer."}
            End If
            ' vulwerk heeft geen fysieke lijn; enkel artikellijnen worden voorbereid
            Dim artikelLijnen = bevestiging.Lijnen.
                Where(Function(l) l.ArtikelId <> 0 AndAlso l.ArtikelType <> Artikeltype.Vulwerk AndAlso l.Aantal <> 0.0).
                ToList
            ' Lines without an article, fill-work lines and zero quantities are dropped. A
            ' confirmation holding only text lines, for example, creates nothing.
            If artikelLijnen.Count = 0 Then
                Return New OrderResultaat With {.Fout = "Deze orderbevestiging heeft geen artikellijnen om voor te bereiden."}
            End If

            ' Bij een sleutelconflict wordt de hele operatie in een nieuwe
            ' transactie herhaald, tot vijf pogingen.
            For poging As Integer = 1 To 5
                ' Both Using blocks dispose the connection and transaction on every exit,
                ' including the early Returns inside the Try.
                Using conn = Await _db.OpenAsync
                    Using transactie = conn.BeginTransaction
                        Try
                            ' Controleer, dan maak alles
                            Dim werkvoorbereidingNr = Await conn.ExecuteScalarAsync(Of String)(
                                "SELECT TOP (1) id FROM TALTENIX.order_customer WITH (UPDLOCK, HOLDLOCK) WHERE ISNULL(fl_jobpreparation, 0) <> 0 AND ref = @r",
                                New With {.r = $"Orderbevestiging {nummer}"}, transactie)
                            ' The lookup matches on the same reference text that is later written
                            ' into Referentie. UPDLOCK with HOLDLOCK keeps that range locked until
                            ' commit or rollback, so a concurrent call for the same number waits
                            ' and then finds the committed row. A non-Nothing id means the
                            ' confirmation was already converted.
                            If Not (werkvoorbereidingNr Is Nothing) Then
                                transactie.Rollback()
                                Return New OrderResultaat With {.Fout = $"Uit deze orderbevestiging is al werkvoorbereiding {werkvoorbereidingNr} gemaakt."}
                            End If

                            ' Nieuwe order met zelfde klant
                            Dim werkvoorbereiding = Await NieuwKopUitRelatieAsync(conn, transactie, bevestiging.RelatieId)
                            ' Nothing means the confirmation's RelatieId no longer resolves to a
                            ' customer, so the empty transaction is rolled back.
                            If werkvoorbereiding Is Nothing Then
                                transactie.Rollback()
                                Return New OrderResultaat With {.Fout = "De klant bestaat niet meer."}
                            End If
                            werkvoorbereiding.LeveringsadresVolgnr = bevestiging.LeveringsadresVolgnr
                            werkvoorbereiding.Contactpersoon = bevestiging.Contactpersoon
                            werkvoorbereiding.ReferentieKlant = bevestiging.ReferentieKlant
                            ' This exact text is what the duplicate check searches for. Changing
                            ' its format here without changing the query would allow a second job
                            ' preparation for the same confirmation.
                            werkvoorbereiding.Referentie = $"Orderbevestiging {nummer}"
                            werkvoorbereiding.ProjectId = bevestiging.ProjectId
                            werkvoorbereiding.ProjectNaam = bevestiging.ProjectNaam
                            werkvoorbereiding.DossierId = bevestiging.DossierId
                            werkvoorbereiding.Leverdatum = bevestiging.Leverdatum
                            werkvoorbereiding.KlantkortingPct = bevestiging.KlantkortingPct
                            werkvoorbereiding.Prijsbepaling = bevestiging.Prijsbepaling

                            ' Voorgaande referentie in korte doorverwijzing
                            werkvoorbereiding.Lijnen = New List(Of DocumentLijn) From {
                                New DocumentLijn With {
                                    .Omschrijving = $"Orderbevestiging {nummer}" & If(bevestiging.ProjectNaam <> "", " / " & bevestiging.ProjectNaam, "")
                                }
                            }
                            ' Each article line is copied field by field into a new DocumentLijn,
                            ' after the single reference line. Three article lines therefore give
                            ' a Lijnen count of four in the result.
                            werkvoorbereiding.Lijnen.AddRange(artikelLijnen.Select(Function(l) New DocumentLijn With {
                                    .ArtikelId = l.ArtikelId,
                                    .ArtikelType = l.ArtikelType,
                                    .Artikelcode = l.Artikelcode,
                                    .Omschrijving = l.Omschrijving,
                                    .Aantal = l.Aantal,
                                    .Eenheid = l.Eenheid,
                                    .Eenheidsprijs = l.Eenheidsprijs,
                                    .Prijstype = l.Prijstype,
                                    .Kortingsgroep = l.Kortingsgroep,
                                    .Korting = l.Korting,
                                    .Standaardprijs = l.Standaardprijs,
                                    .Catalogusprijs = l.Catalogusprijs,
                                    .Kostprijs = l.Kostprijs,
                                    .BtwCode = l.BtwCode
                                }))

                            Dim resultaat = Await BewaarNieuwAsync(conn, transactie, werkvoorbereiding, Nothing)
                            ' A save error rolls back everything written in this attempt and
                            ' passes on only the message.
                            If resultaat.Fout <> "" Then
                                transactie.Rollback()
                                Return New OrderResultaat With {.Fout = resultaat.Fout}
                            End If

                            ' Committing is the only path that returns a Nummer. ProjectId and
                            ' DossierId are taken from the confirmation, not read back from the
                            ' saved order.
                            transactie.Commit()
                            Return New OrderResultaat With {
                                    .Nummer = resultaat.Nummer,
                                    .Lijnen = werkvoorbereiding.Lijnen.Count,
                                    .ProjectId = bevestiging.ProjectId,
                                    .DossierId = bevestiging.DossierId
                                }

                        Catch ex As Exception When Nummering.IsSleutelconflict(ex) AndAlso
                            poging < 5

                            ' Only key conflicts on attempts one to four land here. After the
                            ' rollback, the loop retries with a new connection. On attempt five,
                            ' or for any other exception, the exception leaves the method.
                            transactie.Rollback()
                        End Try
                    End Using
                End Using
            Next
            Return New OrderResultaat With {.Fout = "Geen vrij nummer gevonden; probeer opnieuw."}
        End Function
    End Class
End Namespace
