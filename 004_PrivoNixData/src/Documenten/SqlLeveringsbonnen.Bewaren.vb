Imports PrivoNix.Data.Relaties
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten
Partial Public Class SqlLeveringsbonnen

    Implements ILeveringsbonnen, IWeergavebron


#Region "ILeveringsbonnen"

    ''' <summary>
    ''' Fills a new header from the relation row, using today's date and default pricing; a missing
    ''' relation gives Nothing, as with HaalAsync for an unknown number.
    ''' </summary>
    Public Async Function NieuwAsync(relatieId As Integer) As Task(Of Leveringsbon) Implements ILeveringsbonnen.NieuwAsync

        ' E-mail prefers the first non-empty contact linked for document 2, then the relation's
        ' own; a NULL or 0 language, VAT type or country becomes 1, and 0 means no active default
        ' delivery address.
        Dim sql As String = $"
SELECT r.id AS RelatieId, ISNULL(r.ref, N'') AS Klantnummer, ISNULL(r.name, N'') AS Naam, ISNULL(r.street, N'') AS Straat,
       ISNULL(r.zipcode, N'') AS Postcode, ISNULL(r.city, N'') AS Gemeente, ISNULL(r.vat, N'') AS Btw,
       COALESCE((SELECT TOP (1) NULLIF(c.email, N'') FROM TALTENIX.contact_link AS k INNER JOIN TALTENIX.relation_contact AS c ON c.relation_id = k.relation_id AND c.seq_nr = k.seq_nr
                 WHERE k.relation_id = r.id AND k.document_id = 2), NULLIF(r.email, N''), N'') AS Email,
       ISNULL(lc.descr_l1, N'') AS Landcode, ISNULL(NULLIF(r.language, 0), 1) AS Taal, ISNULL(NULLIF(r.vat_type, 0), 1) AS BtwType,
       ISNULL((SELECT TOP (1) seq_nr FROM TALTENIX.relation_delivery WHERE relation_id = r.id AND ISNULL(fl_active, 0) <> 0 AND ISNULL(fl_default, 0) <> 0 ORDER BY seq_nr), 0) AS LeveringsadresVolgnr
FROM TALTENIX.relation AS r
LEFT JOIN {_db.Sys}code AS lc ON lc.code = 9 AND lc.value = ISNULL(NULLIF(r.country, 0), 1)
WHERE r.id = @relatieId"

        Dim b As Leveringsbon
        Using bc = Await _db.OpenAsync
            ' Dapper's QuerySingleOrDefault yields Nothing for zero rows and throws if the id
            ' matches more than one row.
            Dim kopRij = Await bc.QuerySingleOrDefaultAsync(Of DeliveryNoteHeaderRow)(sql, New With {.relatieId = relatieId})
            ' An unknown relation yields Nothing.
            If kopRij Is Nothing Then Return Nothing

            ' Runs after the query because it needs the looked-up Landcode.
            kopRij.Postcode = RelatieHulp.PostcodeZonderLand(kopRij.Postcode, kopRij.Landcode)
            ' Date.Today takes the date from the application machine's clock, while the SQL in the
            ' other methods stamps rows with the server's GETDATE().
            kopRij.Datum = Date.Today

            ' The pricing lookup reuses the open connection, passes Nothing as the transaction,
            ' and passes an empty string as its last argument.
            kopRij.Prijsbepaling = Await SqlArtikelen.StandaardPrijsbepalingAsync(bc, Nothing, relatieId, "")
            b = kopRij
        End Using

        Return b

    End Function

    Public Async Function BewaarAsync(bon As Leveringsbon) As Task(Of DocumentResultaat) Implements ILeveringsbonnen.BewaarAsync

        ' Both checks run before any connection is opened.
        If bon.RelatieId = 0 Then Return New DocumentResultaat With {.Nummer = bon.Nummer, .Fout = "Kies eerst een klant."}
        ' The flag comes from the object passed in, which HaalAsync fills from fl_transfered; the
        ' database is not read again here.
        If bon.IsDoorgeboekt Then Return New DocumentResultaat With {.Nummer = bon.Nummer, .Fout = "Deze bon is al gefactureerd en kan niet meer gewijzigd worden."}

        ' pogingen counts attempts from 1. Because the catch filter needs pogingen below 5, at
        ' most four key conflicts are retried, and a conflict on the fifth attempt reaches the
        ' caller.
        Dim pogingen As Integer = 1
        Do
            ' Each attempt opens a fresh connection and transaction, so a retry carries nothing
            ' over from the failed one.
            Using bc = Await _db.OpenAsync
                Using tc = bc.BeginTransaction
                    Try
                        Dim resultaat = Await BewaarInTransactieAsync(bc, tc, bon)
                        ' A save that reports an error is rolled back, so nothing from it
                        ' persists.
                        If resultaat.Fout <> "" Then tc.Rollback() Else tc.Commit()
                        ' The commit or rollback has already run when this returns, and the Using
                        ' blocks then dispose the transaction and connection.
                        Return resultaat
                    Catch ex As Exception When Nummering.IsSleutelconflict(ex) AndAlso pogingen < 5
                        ' The conflict is swallowed after the rollback, and the loop tries again.
                        tc.Rollback()
                    End Try
                End Using
            End Using
            pogingen += 1
        Loop While pogingen <= 5

        Return New DocumentResultaat With {.Nummer = bon.Nummer, .Fout = "Geen vrij nummer gevonden; probeer opnieuw."}

    End Function

#End Region


End Class
End Namespace
