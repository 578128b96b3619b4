' Turns a maintenance contract into a work order and links it back to the contract.
' WerkbonMakenAsync checks the contract and the requested service, builds the document from the
' contract and its due components, and saves it through SqlWerkbonnen. It then uses one
' transaction to write the contract, dossier and project onto the stored document, mark the
' service as done and move the replacement date of recurring components. BeurtLosmakenAsync clears
' the service link, so a later call can attach a new work order to the same date.
Imports Dapper
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Lijsten
Imports PrivoNix.Onderhoud
Imports PrivoNix.Documenten
Imports Microsoft.Data.SqlClient

Namespace Onderhoud

    Partial Public Class SqlOnderhoud

        Implements IWeergavebron, IOnderhoud

        ''' <summary>
        ''' Returns (work order number, error text, line count); a rejected request gives an empty
        ''' number, a filled error text and a count of 0.
        ''' </summary>
        Public Async Function WerkbonMakenAsync(contractId As String,
                                                beurt As Date?,
                                                datum As Date,
                                                techniekers As IEnumerable(Of Integer),
                                                van As TimeSpan?,
                                                tot As TimeSpan?) As Task(Of (String, String, Integer)) Implements IOnderhoud.WerkbonMakenAsync
            ' alle componenten moeten uitgevoerd worden.

            Dim contract As Onderhoudscontract = Await HaalAsync(contractId)

            If contract Is Nothing Then
                Return ("", "Het contract bestaat niet.", 0)
            End If

            If contract.Geblokkeerd Then
                Return ("", "Het contract is geblokkeerd.", 0)
            End If

            ' The service date must exactly equal one of contract.Beurten, while the SQL further
            ' down compares only its date part; without a beurt, no service gets linked.
            If beurt.HasValue AndAlso Not contract.Beurten.Any(Function(b) b.Datum = beurt.Value) Then
                Return ("", $"Er is geen open beurt op {beurt.Value:dd/MM/yyyy} (al een werkbon?).", 0)
            End If

            Dim werkbonnen As New SqlWerkbonnen(_db) With {.GebruikerNaam = GebruikerNaam}
            ' NieuwAsync is given the contract's customer; Nothing means that customer no longer
            ' exists, and this is checked before any field is filled in.
            Dim verkoopdocument As Werkbon = Await werkbonnen.NieuwAsync(contract.RelatieId)

            If verkoopdocument Is Nothing Then
                Return ("", "De klant van het contract bestaat niet meer.", 0)
            End If

            verkoopdocument.Datum = datum.Date
            ' A zero or empty contract value keeps whatever NieuwAsync put on the new document.
            If contract.LeveringsadresVolgnr <> 0 Then verkoopdocument.LeveringsadresVolgnr = contract.LeveringsadresVolgnr
            If contract.Afstand > 0 Then verkoopdocument.Afstand = contract.Afstand
            verkoopdocument.Contactpersoon = contract.ContactNaam
            If contract.ContactEmail <> "" Then verkoopdocument.Email = contract.ContactEmail
            ' Omschrijving counts as empty after trimming, but FactuurOmschrijving only when it is
            ' literally empty; if both are empty, the text names the contract id.
            verkoopdocument.Opmerking1 = If(contract.Omschrijving.Trim <> "", contract.Omschrijving, If(contract.FactuurOmschrijving <> "", contract.FactuurOmschrijving, $"Onderhoud volgens contract {contract.Id}"))
            verkoopdocument.Opmerking2 = contract.Installatie

            ' Without times, the appointment defaults to 8:00–9:00.
            verkoopdocument.AfspraakVan = If(van, New TimeSpan(8, 0, 0))
            verkoopdocument.AfspraakTot = If(tot, New TimeSpan(9, 0, 0))

            ' Zero ids are dropped and duplicates removed, so [3, 0, 3, 5] becomes [3, 5].
            verkoopdocument.Werknemers = techniekers.Where(Function(t) t <> 0).Distinct.ToList

            ' A component is due when its Nazicht is on or before datum, and it also needs a
            ' nonzero Aantal, unless it is a type 1 component without a child article.
            Dim components As List(Of OnderhoudComponent) =
                     contract.Componenten.Where(Function(cmp) cmp.Nazicht <= datum AndAlso
                                          (cmp.Aantal <> 0 OrElse (cmp.Type = 1 AndAlso cmp.ChildId = 0))).ToList

            ' hier alles ineens afloggen: er worden verschillende statements uitgevoerd:
            ' zodra 1 statement faalt is de boel corrupt.

            For Each component In components

                ' A component without ChildId gets ArtikelType 0, a zero Aantal becomes quantity
                ' 1, and all three price fields take the component's sales price.
                verkoopdocument.Lijnen.Add(New DocumentLijn With {
                        .ArtikelId = component.ChildId,
                        .ArtikelType = If(component.ChildId = 0, 0, component.Type),
                        .Artikelcode = component.Code,
                        .Omschrijving = component.Omschrijving,
                        .Aantal = If(component.Aantal <> 0, component.Aantal, 1),
                        .Eenheid = "st",
                        .Eenheidsprijs = component.Verkoopprijs,
                        .Standaardprijs = component.Verkoopprijs,
                        .Catalogusprijs = component.Verkoopprijs,
                        .Kostprijs = component.Kostprijs,
                        .BtwCode = component.BtwCode
                    })

            Next

            ' The document is stored here, before the transaction below starts, so a rollback
            ' there leaves it saved without the contract link.
            Dim resultaat As DocumentResultaat = Await werkbonnen.BewaarAsync(verkoopdocument)

            If resultaat.Fout <> "" Then
                Return ("", resultaat.Fout, 0)
            End If

            Using verbinding As SqlConnection = Await _db.OpenAsync()

                ' Disposing the transaction without Commit rolls it back, so if any update below
                ' throws, none of the three kinds of update remain.
                Using transactie As SqlTransaction = verbinding.BeginTransaction

                    ' werkbon alvast toeschrijven.
                    Await verbinding.ExecuteAsync("
UPDATE TALTENIX.workdoc SET maintenance_id = @Id, dossier_id = @DossierId, project_id = @ProjectId,
       project_name = ISNULL((SELECT TOP 1 descr FROM TALTENIX.project WHERE id = @ProjectId), N'')
WHERE id = @Nummer",
                                New With {.Id = contract.Id,
                                          .DossierId = contract.DossierId,
                                          .ProjectId = contract.ProjectId,
                                          .Nummer = resultaat.Nummer}, transactie)

                    ' Only a service that has no work order yet is updated; if it was linked in
                    ' the meantime, zero rows change and no error is raised.
                    If beurt.HasValue Then
                        Await verbinding.ExecuteAsync("
UPDATE TALTENIX.maintenance_services SET workdoc_id = @Nummer, date_execution = @Vandaag, ts_modif = GETDATE(), user_modif = @Wie
WHERE contract_id = @Id AND [date] = @Beurt AND ISNULL(workdoc_id, N'') = N''",
                            New With {.Nummer = resultaat.Nummer,
                                      .Vandaag = Date.Today,
                                      .Wie = Wie,
                                      .Id = contract.Id,
                                      .Beurt = beurt.Value.Date}, transactie)
                    End If

                    ' de uitgevoerde componenten kunnen wel alvast opgehoogd worden :-).

                    Dim uitgevoerd = components.Where(Function(cmp) cmp.Frequentie <> 0).ToList

                    ' hoophernieuwing (frequentie = 0) sluiten we uit.

                    For Each cmp In uitgevoerd
                        ' The new replacement date is datum plus Frequentie months: Frequentie 12
                        ' moves it a year on, and a datum on the 31st with Frequentie 1 lands on
                        ' the last day of the next month. The row is matched on the Oud* key
                        ' values the component was loaded with.
                        Await verbinding.ExecuteAsync("
UPDATE TALTENIX.maintenance_content SET replace_date = @Nieuw, ts_modif = GETDATE(), user_modif = @Wie
WHERE contract_id = @Id AND seqnr = @Volgnr AND element_id = @OudElementId AND child_id = @OudChildId AND type = @OudType",
                            New With {
                                    .Nieuw = datum.Date.AddMonths(CInt(cmp.Frequentie)),
                                    .Wie = Wie,
                                    .Id = contract.Id,
                                    .Volgnr = cmp.Volgnr,
                                    .OudElementId = cmp.OudElementId,
                                    .OudChildId = cmp.OudChildId,
                                    .OudType = cmp.OudType},
                            transactie)
                    Next

                    transactie.Commit()

                End Using
            End Using

            ' The count covers every line put on the document, including components with
            ' Frequentie 0 that got no new date.
            Return (resultaat.Nummer, "", components.Count)

        End Function


        ''' <summary>
        ''' Clears the link without a condition and outside a transaction; the work order itself and
        ''' any replacement dates already moved stay as they are. The empty string it writes passes
        ''' the ISNULL check in WerkbonMakenAsync, so the service can be linked again.
        ''' </summary>
        Public Async Function BeurtLosmakenAsync(contractId As String, beurt As Date) As Task Implements IOnderhoud.BeurtLosmakenAsync

            Using verbinding As SqlConnection = Await _db.OpenAsync

                Await verbinding.ExecuteAsync("UPDATE TALTENIX.maintenance_services SET workdoc_id = N'', date_execution = NULL, ts_modif = GETDATE(), user_modif = @Wie WHERE contract_id = @contractId AND [date] = @Beurt",
                                              New With {.Wie = Wie, .contractId = contractId, .Beurt = beurt.Date})
            End Using

        End Function

    End Class

End Namespace
