' Lists a project's billable time-and-material rows and turns a chosen subset of them into lines
' on a project invoice. Both methods run the shared RegieSql query and map each raw row with
' NaarRegierij. The billing method re-reads the rows under UPDLOCK inside one transaction and
' keeps only the selected keys. It builds invoice lines and hands them to
' ProjectfactuurLijnenAsync, then stamps each source row with the invoice number and line id.
' After that it closes the invoice and commits, and every earlier return leaves the transaction
' uncommitted.
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten
Partial Public Class SqlFacturen
    Implements IFacturen, IWeergavebron


#Region "Regie"

    ''' <summary>
    ''' Runs without a transaction or lock, so the list can be stale by the time billing runs, which
    ''' is why RegieFacturerenAsync reads the rows again.
    ''' </summary>
    Public Async Function RegieTeFacturerenAsync(projectId As String) As Task(Of List(Of Regierij)) Implements IFacturen.RegieTeFacturerenAsync
        Using db As SqlConnection = Await _db.OpenAsync()
            ' The format slot gets an empty string here, while the billing path fills the same
            ' slot with a table hint.
            Dim alle As IEnumerable(Of RegieRuw) = Await db.QueryAsync(Of RegieRuw)(String.Format(RegieSql, ""), New With {.projectId = projectId})
            Return alle.Select(AddressOf NaarRegierij).ToList()
        End Using
    End Function


    ''' <inheritdoc />
    Public Async Function RegieFacturerenAsync(projectId As String, rijen As IEnumerable(Of Regierij), opties As RegieFactuurOpties) As Task(Of DocumentResultaat) Implements IFacturen.RegieFacturerenAsync
        ' Null rijen counts as empty, and duplicate keys collapse. Only Sleutel is used from the
        ' caller's rows; every other value is re-read from the database.
        Dim geselecteerdeSleutels As HashSet(Of String) = (If(rijen, Enumerable.Empty(Of Regierij))).Select(Function(x) x.Sleutel).ToHashSet()
        If geselecteerdeSleutels.Count = 0 Then Return New DocumentResultaat With {.Fout = "Kies eerst wat je wil factureren."}

        ' A null opties falls back to default options.
        opties = If(opties, New RegieFactuurOpties())

        Using db As SqlConnection = Await _db.OpenAsync()
            Dim tx As SqlTransaction = db.BeginTransaction()
            Try
                ' Haal alle facturable regielijnen op met update-lock en filter op selectie
                Dim alle As IEnumerable(Of RegieRuw) = Await db.QueryAsync(Of RegieRuw)(
                    String.Format(RegieSql, "WITH (UPDLOCK)"),
                    New With {
                        .projectId = projectId
                    }, tx
                )
                ' Selected keys that the locked re-read no longer returns are dropped without
                ' error; only an empty result is reported.
                Dim selectie As List(Of Regierij) = alle.Select(AddressOf NaarRegierij).Where(Function(r) geselecteerdeSleutels.Contains(r.Sleutel)).ToList()

                If selectie.Count = 0 Then Return New DocumentResultaat With {.Fout = "Wat je koos, is intussen al gefactureerd."}

                Dim opgehaald As (Projectfactuur, String) = Await ProjectfactuurAsync(db, tx, projectId)
                ' A non-empty Item2 is an error message, and returning here skips Commit.
                If opgehaald.Item2 <> "" Then Return New DocumentResultaat With {.Fout = opgehaald.Item2}
                Dim document As Projectfactuur = opgehaald.Item1

                ' We bewaren per factuurregel de regel index, zodat we die later kunnen matchen 
                ' met de factuurlijnen van de databank. 
                Dim regels As New List(Of Factuurregel) From {
                    Projectregel(projectId, document.Kop.ProjectNaam)
                }
                ' Maps each source row to its position in regels. For example, when summarising,
                ' regels holds [project line, first soort total, second soort total], and every
                ' row of the first soort gets index 1.
                Dim regelindex As New List(Of (Rij As Regierij, Index As Integer))

                ' Samenvatten?
                If opties.Samenvatten Then

                    ' Groepeer per soort
                    For Each t In selectie.GroupBy(Function(x) x.Soort).OrderBy(Function(x) x.Key)
                        ' Voeg een samenvattingsregel per soort toe
                        regels.Add(Sogregel(RegieSoortTekst(t.Key, document.Taal), Rond2(t.Sum(Function(x) x.Bedrag))))
                        ' Koppel alle rijen aan deze
                        For Each r In t
                            ' regels.Count - 1 is the position of the summary line just added,
                            ' shared by all rows of this soort.
                            regelindex.Add((r, regels.Count - 1))
                        Next
                    Next

                Else

                    ' Anders een regel per regie-lijn
                    For Each r In selectie
                        ' ArtikelId is kept only for Eigen articles; any other type becomes Extern
                        ' with id 0. An empty Rekening is stored as Nothing.
                        regels.Add(New Factuurregel With {
                            .Omschrijving = Left2(r.Omschrijving, 255),
                            .Aantal = r.Aantal,
                            .Eenheid = r.Eenheid,
                            .Prijs = r.Prijs,
                            .Kostprijs = r.Kostprijs,
                            .ArtikelId = If(r.ArtikelType = ArtikelType.Eigen, r.ArtikelId, 0),
                            .ArtikelType = If(r.ArtikelType = ArtikelType.Eigen, ArtikelType.Eigen, ArtikelType.Extern),
                            .Code = r.Code,
                            .Rekening = If(r.Rekening <> "", r.Rekening, Nothing),
                            .Fase = r.Fase,
                            .Validatie = r.Validatie,
                            .Prijstype = r.Prijstype
                        })
                        ' Each row gets its own index here, unlike the shared index in the summary
                        ' branch.
                        regelindex.Add((r, regels.Count - 1))
                    Next

                End If

                ' Stuur door naar projectfactuurlijnen
                Dim lijnnummers As List(Of Integer) = Await ProjectfactuurLijnenAsync(db, tx, document, projectId, regels)

                ' Laatste regies updaten met factuurreferentie
                For Each t In regelindex
                    ' Index is a position in regels, where position 0 is the project line, so
                    ' lijnnummers is read by that same position to get each row's invoice line id.
                    Dim lijnId As Integer = lijnnummers(t.Index)
                    ' Soort picks the table and column pair to stamp. Soorts not listed here are
                    ' left unstamped.
                    Select Case t.Rij.Soort
                        ' Cost rows are matched on id alone.
                        Case RegieSoort.Fatso
                            Await db.ExecuteAsync(
                                "UPDATE TALTENIX.followup_cost SET transfer_invoice_id = @Nummer, transfer_invoice_seq_nr = @seq, ts_modif = GETDATE(), user_modif = @wie WHERE id = @Volgnr",
                                New With {.Nummer = document.Nummer, .seq = lijnId, .Volgnr = t.Rij.Volgnr, .wie = _db.Gebruiker}, tx)
                        ' Labour rows are matched on date without its time part, employee, seqnr
                        ' and project.
                        Case RegieSoort.Staff
                            Await db.ExecuteAsync("
UPDATE TALTENIX.followup_labor_analytical SET transfer_invoice_id = @Nummer, transfer_invoice_seq_nr = @seq, ts_modif = GETDATE(), user_modif = @wie
WHERE CAST([date] AS date) = @Datum AND employee_id = @WerknemerId AND seqnr = @Volgnr AND project_id = @projectId", New With {
                                .Nummer = document.Nummer, .seq = lijnId, .Datum = t.Rij.Datum, .WerknemerId = t.Rij.WerknemerId, .Volgnr = t.Rij.Volgnr, .projectId = projectId, .wie = _db.Gebruiker}, tx)
                        ' Same table as Staff but a separate column pair, so a labour row's hours
                        ' and kilometres are invoiced independently.
                        Case RegieSoort.StaffKm
                            Await db.ExecuteAsync("
UPDATE TALTENIX.followup_labor_analytical SET transfer_km_invoice_id = @Nummer, transfer_km_invoice_seq_nr = @seq, ts_modif = GETDATE(), user_modif = @wie
WHERE CAST([date] AS date) = @Datum AND employee_id = @WerknemerId AND seqnr = @Volgnr AND project_id = @projectId", New With {
                                .Nummer = document.Nummer, .seq = lijnId, .Datum = t.Rij.Datum, .WerknemerId = t.Rij.WerknemerId, .Volgnr = t.Rij.Volgnr, .projectId = projectId, .wie = _db.Gebruiker}, tx)
                    End Select
                Next

                ' Runs after all stamps, in the same transaction.
                Await ProjectfactuurAfsluitenAsync(db, tx, document)

                ' The only commit; any exception or early return before this leaves the work
                ' uncommitted.
                tx.Commit()

                Return New DocumentResultaat With {.Nummer = document.Nummer}
            Finally
                ' Disposing an uncommitted SqlTransaction rolls it back.
                tx?.Dispose()
            End Try
        End Using
    End Function

#End Region

End Class
End Namespace
