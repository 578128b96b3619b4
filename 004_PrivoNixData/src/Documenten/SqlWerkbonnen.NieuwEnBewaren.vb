' Builds new work orders from customer data and saves them to SQL Server through Dapper.
' NieuwAsync reads one customer with its default active delivery address and returns a header row
' filled with customer fields, today's date and that customer's standard pricing. BewaarAsync
' checks a work order and then hands it to BewaarInTransactieAsync inside a transaction. It
' commits only when no error text comes back, and retries on key conflicts.
Imports PrivoNix.Documenten
Imports PrivoNix.Data.Relaties
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten
    Partial Public Class SqlWerkbonnen
        Implements IWerkbonnen

#Region "Nieuw"

        ''' <summary>
        ''' Een nieuwe koprij met standaardwaarden op basis van de klant, met de standaard
        ''' prijsbepaling van die klant.
        ''' </summary>
        Public Async Function NieuwAsync(ByVal relatieId As Integer) As Task(Of Werkbon) Implements IWerkbonnen.NieuwAsync
            ' Taal and BtwType fall back to 1 when null or 0. LeveringsadresVolgnr is the lowest
            ' seq_nr among active default delivery addresses, or 0 if there are none. For example,
            ' a delivery distance of 0 and a customer distance of 12 give Afstand 12.
            Dim sql_lees_document As String = $"
SELECT r.id AS RelatieId, ISNULL(r.ref, N'') AS Klantnummer, ISNULL(r.name, N'') AS Naam, ISNULL(r.street, N'') AS Straat,
       ISNULL(r.zipcode, N'') AS Postcode, ISNULL(r.city, N'') AS Gemeente, ISNULL(r.vat, N'') AS Btw,
       ISNULL(r.email, N'') AS Email, ISNULL(lc.descr_l1, N'') AS Landcode, ISNULL(NULLIF(r.language, 0), 1) AS Taal, ISNULL(NULLIF(r.vat_type, 0), 1) AS BtwType,
       ISNULL((SELECT TOP (1) seq_nr FROM TALTENIX.relation_delivery WHERE relation_id = r.id AND ISNULL(fl_active, 0) <> 0 AND ISNULL(fl_default, 0) <> 0 ORDER BY seq_nr), 0) AS LeveringsadresVolgnr,
       -- Km en forfait: van het standaard leveringsadres, anders de km van de klant (FWorkDoc).
       COALESCE(NULLIF(d.distance, 0), r.distance, 0) AS Afstand, ISNULL(d.fix_transport, 0) AS Forfait
FROM TALTENIX.relation AS r
OUTER APPLY (SELECT TOP (1) distance, fix_transport FROM TALTENIX.relation_delivery WHERE relation_id = r.id AND ISNULL(fl_active, 0) <> 0 AND ISNULL(fl_default, 0) <> 0 ORDER BY seq_nr) AS d
LEFT JOIN {_db.Sys}code AS lc ON lc.code = 9 AND lc.value = ISNULL(NULLIF(r.country, 0), 1)
WHERE r.id = @relatieId"
            Using conn = Await _db.OpenAsync()
                Dim document_rij As KopRij = Await conn.QuerySingleOrDefaultAsync(Of KopRij)(sql_lees_document, New With {.relatieId = relatieId})
                ' An unknown relation id yields Nothing rather than an empty default row.
                If document_rij Is Nothing Then Return Nothing
                ' Runs after the query because it needs the Landcode the query just read.
                document_rij.Postcode = RelatieHulp.PostcodeZonderLand(document_rij.Postcode, document_rij.Landcode)
                document_rij.Datum = Date.Today
                ' Reads on the already open connection without a transaction.
                document_rij.Prijsbepaling = Await SqlArtikelen.StandaardPrijsbepalingAsync(conn, Nothing, relatieId, "")
                Return document_rij
            End Using
        End Function

#End Region

#Region "Aanpassen"

        ''' <summary>
        ''' Returns a DocumentResultaat whose Fout text is empty on success. Validation failures
        ''' come back the same way and touch no data.
        ''' </summary>
        Public Async Function BewaarAsync(ByVal werkbon As Werkbon) As Task(Of DocumentResultaat) Implements IWerkbonnen.BewaarAsync

            ' These checks run before any connection is opened.
            If werkbon.RelatieId = 0 Then Return New DocumentResultaat With {.Nummer = werkbon.Nummer, .Fout = "Kies eerst een klant."}
            If werkbon.Vergrendeld <> "" Then Return New DocumentResultaat With {.Nummer = werkbon.Nummer, .Fout = $"Deze werkbon is {werkbon.Vergrendeld}."}
            If werkbon.Lijnen.Any(Function(l) l.IsUren AndAlso l.WerknemerId = 0) Then Return New DocumentResultaat With {.Nummer = werkbon.Nummer, .Fout = "Elke urenlijn heeft een werknemer nodig."}

            ' Geeft het bewaren een sleutelconflict (bv. een gelijktijdig toegekend nummer), dan wordt de
            ' werkbon in een nieuwe transactie opnieuw bewaard, tot vijf pogingen in totaal. Bij een conflict
            ' in de laatste poging wordt de exceptie doorgegeven.
            For poging As Integer = 1 To 5
                ' Each attempt opens its own connection and transaction, so a rolled-back attempt
                ' leaves nothing behind for the next one.
                Using conn = Await _db.OpenAsync()
                    Using transactie = conn.BeginTransaction()
                        Try
                            Dim resultaat = Await BewaarInTransactieAsync(conn, transactie, werkbon)
                            ' A validation error from inside the transaction undoes any rows
                            ' already written before the result is returned.
                            If resultaat.Fout <> "" Then
                                transactie.Rollback()
                            Else
                                transactie.Commit()
                            End If
                            Return resultaat
                        Catch ex As Exception When Nummering.IsSleutelconflict(ex) AndAlso poging < 5
                            ' Draai de mislukte bewaring terug en probeer opnieuw.
                            transactie.Rollback()
                        End Try
                    End Using
                End Using
            Next
            Return New DocumentResultaat With {.Nummer = werkbon.Nummer, .Fout = "Geen vrij nummer gevonden; probeer opnieuw."}
        End Function

#End Region

    End Class

End Namespace
