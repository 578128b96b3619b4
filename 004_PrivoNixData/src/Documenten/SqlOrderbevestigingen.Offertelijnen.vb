Imports PrivoNix.Contract
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports System.Data
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.Content


Namespace Documenten
Partial Public Class SqlOrderbevestigingen : Implements IOrderbevestigingen, IWeergavebron


#Region "Offerte → Orderbevestiging"

    ''' <summary> 
    ''' Alle offerteposten van een offerte als documentlijnen (zie <see cref="LijnenUitOfferte"/>), met de reeds doorgeboekte posten 
    ''' gemarkeerd, en de volgnummers van de posten die naar de orderbevestiging gaan. 
    ''' </summary> 
    Public Async Function OfferteLijnenAsync(offerteId As String, perTitel As Boolean, artikelnr As Boolean) As Task(Of OfferteDocumentLijnen) _
            Implements IOrderbevestigingen.OfferteLijnenAsync
        Using conn = Await _db.OpenAsync
            Dim offerte = Await LeesOfferteAsync(conn, Nothing, offerteId)
            Dim resultaat As New OfferteDocumentLijnen
            If offerte.Item1 Is Nothing Then
                resultaat.Fout = "De offerte bestaat niet meer."
                Return resultaat
            End If
            Dim kop = offerte.Item1
            ' A RelatieId of 0 means the quote has no customer.
            If kop.RelatieId = 0 Then
                resultaat.Fout = "De offerte heeft geen klant (relatie): kies eerst een klant in de offerte."
                Return resultaat
            End If

            ' Already transferred posts are copied with 1 and all others with 0, so the lines
            ' still show every post and mark the transferred ones.
            Dim items = offerte.Item2.Select(
                            Function(i) If(IsPost(i) AndAlso i.Doorgeboekt <> 0, Kopie(i, 1), Kopie(i, 0))).ToList()
            'Posten die nog naar de orderbevestiging moeten (goedgekeurd en nog niet doorgeboekt).
            Dim mee = items.Where(AddressOf GaatMee).ToList()
            If mee.Count = 0 Then
                ' If some posts are transferred, the approved ones are all done; otherwise nothing
                ' was approved.
                resultaat.Fout = If(offerte.Item2.Any(Function(i) IsPost(i) AndAlso i.Doorgeboekt <> 0),
                                    "Alle goedgekeurde posten zijn al doorgeboekt.",
                                    "Er zijn geen goedgekeurde posten: keur de posten (of de offerte) eerst goed.")
                Return resultaat
            End If

            resultaat.RelatieId = kop.RelatieId
            resultaat.Omschrijving = kop.Omschrijving
            resultaat.ProjectId = kop.ProjectId
            resultaat.DossierId = kop.DossierId
            resultaat.ReferentieKlant = kop.ReferentieKlant
            resultaat.Contact = kop.Contact
            resultaat.ContactEmail = kop.ContactEmail
            resultaat.WerfadresVolgnr = kop.WerfadresVolgnr
            resultaat.Lijnen = LijnenUitOfferte(kop, items, perTitel, New Dictionary(Of DocumentLijn, String), artikelnr)
            ' These sequence numbers are what OfferteDoorgeboektAsync later marks.
            resultaat.Posten = mee.Select(Function(i) i.SeqNr).ToList()
            Return resultaat
        End Using
    End Function


    ''' <summary> 
    ''' Markeer de posten <paramref name="posten"/> van de offerte als doorgeboekt naar document <paramref name="nummer"/> van 
    ''' type <paramref name="doel"/>; enkel posten die nog niet doorgeboekt waren worden aangepast. 
    ''' </summary> 
    Public Async Function OfferteDoorgeboektAsync(offerteId As String, posten As IEnumerable(Of Integer),
                                                  doel As Integer, nummer As String) As Task Implements IOrderbevestigingen.OfferteDoorgeboektAsync
        ' The posts are enumerated once here, so the query receives a fixed list.
        Dim seqs = posten.ToList()
        Using conn = Await _db.OpenAsync, tx = conn.BeginTransaction
            ' Only posts whose transfer_type is still null or 0 are changed, so a post already
            ' transferred to another document keeps its target, and repeated or duplicate sequence
            ' numbers do no harm.
            Await conn.ExecuteAsync("UPDATE TALTENIX.estimate_item SET transfer_type = @doel, transfer_id = @nummer " &
                    "WHERE estimate_id = @offerteId AND seq_nr IN @seqs AND ISNULL(transfer_type, 0) = 0", New With {.doel = doel, .nummer = nummer, .offerteId = offerteId, .seqs = seqs}, transaction:=tx)
            ' An empty statement from ProjectEnDossierSql means this target type needs no second update.
            Dim sql = ProjectEnDossierSql(doel)
            If sql <> String.Empty Then Await conn.ExecuteAsync(sql, New With {.nummer = nummer, .offerteId = offerteId}, tx)
            ' Both updates commit together; if either fails, disposing the uncommitted transaction
            ' rolls them back.
            tx.Commit()
        End Using
    End Function

#End Region


#Region "Nieuwe orderbevestiging"

    ''' <summary> Een nieuwe, lege orderbevestiging voor relatie <paramref name="relatieId"/> (met standaardprijsbepaling). </summary> 
    Private Async Function NieuwKopUitRelatieAsync(conn As SqlConnection, tx As SqlTransaction, relatieId As Integer) As Task(Of Orderbevestiging)
        ' A country of null or 0 falls back to code 1, and the left join leaves Landcode empty
        ' when no code row matches.
        Dim resultaat = Await conn.QuerySingleOrDefaultAsync(Of KopRij)($"
SELECT r.id AS RelatieId, ISNULL(r.ref, N'') AS Klantnummer, ISNULL(r.name, N'') AS Naam, ISNULL(r.street, N'') AS Straat, ISNULL(r.zipcode, N'') AS Postcode,
       ISNULL(r.city, N'') AS Gemeente, ISNULL(r.vat, N'') AS Btw, ISNULL(r.email, N'') AS Email, ISNULL(lc.descr_l1, N'') AS Landcode
FROM TALTENIX.relation AS r LEFT JOIN {_db.Sys}code AS lc ON lc.code = 9 AND lc.value = ISNULL(NULLIF(r.country, 0), 1)
WHERE r.id = @relatieId", New With {.relatieId = relatieId}, tx)
        ' An unknown relation yields Nothing, so no date or pricing is looked up.
        If resultaat Is Nothing Then Return Nothing
        resultaat.Datum = Date.Today
        resultaat.Prijsbepaling = Await SqlArtikelen.StandaardPrijsbepalingAsync(conn, tx, relatieId, "")
        Return resultaat
    End Function

#End Region

End Class
End Namespace
