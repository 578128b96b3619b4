' Builds and saves customer order confirmations against the TALTENIX tables. NieuwAsync fills a
' new header from a relation record. AanvullingAsync attaches a one-line supplier and stock
' summary to document lines. NieuwNummerAsync picks the next free order id inside a caller's
' transaction. BewaarAsync opens a fresh connection and transaction for each attempt, hands the
' work to BewaarInTransactieAsync, and commits or rolls back based on the returned error text.
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Artikelen
Imports PrivoNix.Data.Artikelen
Imports PrivoNix.Data.Relaties
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten

Namespace Documenten

    Partial Public Class SqlOrderbevestigingen
        Implements IOrderbevestigingen, IWeergavebron

        ''' <summary>
        ''' Vult voor een order de regels aan met leverancier, vrije voorraad en
        ''' gereserveerde, bestelde en geleverde hoeveelheden.
        ''' </summary>
        Private Async Function AanvullingAsync(
            nummer As String,
            lijnen As List(Of DocumentLijn)) As Task
            ' Only lines with a nonzero ArtikelId count; when there are none, no query runs and no
            ' line is touched.
            Dim artikelIds = lijnen.
                                Where(Function(l) l.ArtikelId <> 0).
                                Select(Function(l) l.ArtikelId).
                                ToArray()
            If artikelIds.Length = 0 Then Return

            Using conn = Await _db.OpenAsync()
                ' The supplier comes from the line's own supplier rows (fl_ToOrder first, then
                ' supplier_seq_nr), falling back to the article's default supplier for art_type 1.
                ' Free stock is total stock minus reservations, excluding reservations held by
                ' this same document, so the order's own reservation does not lower its free
                ' stock. With transfer_type 7 and no qty_ordered_on_call, the ordered amount falls
                ' back to quantity. The reserved amount counts only when the reservation flag is
                ' set.
                Dim sql = "
SELECT l.seq_nr,
       ISNULL((SELECT TOP (1) r.name FROM TALTENIX.order_line_customer_supplier AS s JOIN TALTENIX.relation AS r ON r.id = s.supplier_id
               WHERE s.invoice_id = l.invoice_id AND s.seq_nr = l.seq_nr ORDER BY s.fl_ToOrder DESC, s.supplier_seq_nr),
              (SELECT r.name FROM TALTENIX.material AS m JOIN TALTENIX.relation AS r ON r.id = m.supplier_id WHERE m.id = l.art_id AND l.art_type = 1)),
       CAST(CASE WHEN l.art_type = 1 AND EXISTS (SELECT 1 FROM TALTENIX.stock_location AS s WHERE s.art_id = l.art_id AND s.art_type = 1) THEN 1 ELSE 0 END AS bit),
       ISNULL((SELECT SUM(ISNULL(s.qty_on_stock, 0)) FROM TALTENIX.stock_location AS s WHERE s.art_id = l.art_id AND s.art_type = 1), 0)
         - ISNULL((SELECT SUM(ISNULL(r.qty_reserved, 0)) FROM TALTENIX.stock_reservation AS r WHERE r.art_id = l.art_id AND r.art_type = 1 AND NOT (r.doc_type = @doc AND r.doc_id = l.invoice_id)), 0),
       CASE WHEN ISNULL(l.transfer_type, 0) = 7 AND ISNULL(l.qty_ordered_on_call, 0) = 0 THEN ISNULL(l.quantity, 0) ELSE ISNULL(l.qty_ordered_on_call, 0) END, ISNULL(l.qty_delivered, 0), CASE WHEN ISNULL(l.reservation, 0) <> 0 THEN ISNULL(l.qty_reserved, 0) ELSE 0 END
FROM TALTENIX.order_line_customer AS l
WHERE l.invoice_id = @nummer AND ISNULL(l.art_id, 0) <> 0 AND ISNULL(l.art_type, 0) <> 2"

                ' Columns map to the tuple by position, so the SELECT order must match the tuple
                ' fields. ToDictionary throws if a seq_nr appears twice.
                Dim info = (Await conn.QueryAsync(Of (Integer, String, Boolean, Double, Double, Double, Double))(
                            sql, New With {.nummer = nummer, .doc = DocType})).
                    ToDictionary(Function(x) x.Item1)
                ' nl-BE writes a comma as the decimal separator; with "0.##", 2.5 becomes "2,5"
                ' and 3 becomes "3".
                Dim nl = System.Globalization.CultureInfo.GetCultureInfo("nl-BE")
                For Each lijn In lijnen.ToList()
                    Dim i As (Volgnr As Integer, Leverancier As String, Voorraad As Boolean, Vrij As Double, OpBestelling As Double, Geleverd As Double, Gereserveerd As Double) = Nothing
                    ' Lines with no row here, such as art_type 2 lines, keep their existing
                    ' Aanvulling.
                    If Not info.TryGetValue(lijn.Volgnr, i) Then Continue For
                    Dim onderdelen As New List(Of String) From {If(String.IsNullOrWhiteSpace(i.Leverancier), "geen leverancier", i.Leverancier.Trim())}
                    ' Free stock is shown only when a stock location exists, and a negative value
                    ' shows as 0: stock 4 with 6 reserved elsewhere gives "vrij 0".
                    If i.Voorraad Then onderdelen.Add($"vrij {Math.Max(0, i.Vrij).ToString("0.##", nl)}")
                    If i.Gereserveerd > 0 Then onderdelen.Add($"gereserveerd {i.Gereserveerd.ToString("0.##", nl)}")
                    If i.OpBestelling > 0 Then onderdelen.Add($"besteld {i.OpBestelling.ToString("0.##", nl)}")
                    If i.Geleverd > 0 Then onderdelen.Add($"geleverd {i.Geleverd.ToString("0.##", nl)}")
                    ' Example: no supplier, stock present, free 3, ordered 2 gives "geen
                    ' leverancier · vrij 3 · besteld 2".
                    lijn.Aanvulling = String.Join(" · ", onderdelen)
                Next
            End Using
        End Function

        Public Async Function NieuwAsync(relatieId As Integer) As Task(Of Orderbevestiging) Implements IOrderbevestigingen.NieuwAsync
            Dim sql = $"
SELECT r.id AS RelatieId, ISNULL(r.ref, N'') AS Klantnummer, ISNULL(r.name, N'') AS Naam, ISNULL(r.street, N'') AS Straat,
       ISNULL(r.zipcode, N'') AS Postcode, ISNULL(r.city, N'') AS Gemeente, ISNULL(r.vat, N'') AS Btw, ISNULL(r.email, N'') AS Email,
       ISNULL(lc.descr_l1, N'') AS Landcode, ISNULL(NULLIF(r.language, 0), 1) AS Taal, ISNULL(NULLIF(r.vat_type, 0), 1) AS BtwType,
       ISNULL((SELECT TOP (1) seq_nr FROM TALTENIX.relation_delivery WHERE relation_id = r.id AND ISNULL(fl_active, 0) <> 0 AND ISNULL(fl_default, 0) <> 0 ORDER BY seq_nr), 0) AS LeveringsadresVolgnr
FROM TALTENIX.relation AS r
LEFT JOIN {_db.Sys}code AS lc ON lc.code = 9 AND lc.value = ISNULL(NULLIF(r.country, 0), 1)
WHERE r.id = @relatieId"

            Using conn = Await _db.OpenAsync()
                Dim rij = Await conn.QuerySingleOrDefaultAsync(Of KopRij)(sql, New With {.relatieId = relatieId})
                ' An unknown relation id yields Nothing, so callers must check for it.
                If rij Is Nothing Then Return Nothing
                rij.Postcode = RelatieHulp.PostcodeZonderLand(rij.Postcode, rij.Landcode)
                rij.Datum = DateTime.Today
                rij.Prijsbepaling = Await SqlArtikelen.StandaardPrijsbepalingAsync(conn, Nothing, relatieId, "")
                Return rij
            End Using
        End Function

        Friend Shared Async Function NieuwNummerAsync(conn As SqlConnection, tx As SqlTransaction) As Task(Of String)
            ' UPDLOCK and HOLDLOCK keep the lock until the transaction ends, so concurrent savers
            ' wait here; an empty table yields "".
            Dim basis = If(Await conn.ExecuteScalarAsync(Of String)("SELECT MAX(id) FROM TALTENIX.order_customer WITH (UPDLOCK, HOLDLOCK)", transaction:=tx), "").Trim()
            ' A single letter after a digit is dropped before incrementing, e.g. "A100B" continues
            ' from "A100".
            If basis.Length > 1 AndAlso Char.IsLetter(basis(basis.Length - 1)) AndAlso Char.IsDigit(basis(basis.Length - 2)) Then
                basis = basis.Substring(0, basis.Length - 1)
            End If
            Dim nummer = DocumentNummer.Volgende(basis)
            ' Each candidate that is already taken is advanced again until an unused id is found.
            Do While Await conn.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.order_customer WHERE id = @id", New With {.id = nummer}, transaction:=tx) > 0
                nummer = DocumentNummer.Volgende(nummer)
            Loop
            Return nummer
        End Function

        Public Async Function BewaarAsync(order As Orderbevestiging) As Task(Of DocumentResultaat) Implements IOrderbevestigingen.BewaarAsync
            ' Checked before any connection is opened.
            If order.RelatieId = 0 Then
                Return New DocumentResultaat With {.Nummer = order.Nummer, .Fout = "Kies eerst een klant."}
            End If

            Dim aantalPogingen = 1
            Do
                Using conn = Await _db.OpenAsync()
                    Using tx = conn.BeginTransaction()
                        Try
                            Dim resultaat = Await BewaarInTransactieAsync(conn, tx, order)
                            ' In VB, a Nothing Fout also equals "", so it commits.
                            If resultaat.Fout <> "" Then
                                tx.Rollback()
                            Else
                                tx.Commit()
                            End If
                            Return resultaat
                        Catch ex As Exception When Nummering.IsSleutelconflict(ex) AndAlso aantalPogingen < 5
                            tx.Rollback()
                        End Try
                    End Using
                End Using
                aantalPogingen += 1
            Loop While aantalPogingen <= 5
            Return New DocumentResultaat With {.Nummer = order.Nummer, .Fout = "Geen vrij nummer gevonden; probeer opnieuw."}
        End Function

    End Class

End Namespace
