' Saves an invoice after guarding checks: a customer must be chosen, an existing number must not
' be booked to accounting or sent through Peppol, and the due date must not precede the invoice
' date. The save runs inside a fresh transaction that is rolled back when the result carries an
' error and committed otherwise. VolgendNummerAsync derives the next number and must run inside
' the caller's transaction so its range lock holds until commit.
Imports Taltenix.DocumentFormaat
Imports PrivoNix
Imports PrivoNix.Communicatie
Imports PrivoNix.Contact
Imports PrivoNix.Documenten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten
    Partial Public Class SqlFacturen
        Implements IFacturen, Global.PrivoNix.Lijsten.IWeergavebron

#Region "Documenten"

        Public Async Function BewaarAsync(f As Factuur) As Task(Of DocumentResultaat) Implements IFacturen.BewaarAsync
            If f.RelatieId = 0 Then
                Return Fout(f, "Kies eerst een klant.")
            End If

            ' A non-empty number is checked against the stored row; if no row matches, the default
            ' tuple (False, False) lets the save continue.
            If f.Nummer <> "" Then
                Using conn = Await _db.OpenAsync()
                    Dim status = Await conn.QuerySingleOrDefaultAsync(Of (Boolean, Boolean))(
                        "SELECT CAST(ISNULL(fl_booked_in_cubic, 0) AS bit), CAST(CASE WHEN ISNULL(fl_sent_to_peppol, 0) <> 0 OR ISNULL(peppol_status, N'') <> N'' THEN 1 ELSE 0 END AS bit)" & vbLf &
                        "                         FROM TALTENIX.invoice WHERE id = @Nummer AND type = @Soort",
                        New With {.nummer = f.Nummer, .soort = CInt(f.Soort)})
                    If status.Item1 Then
                        Return Fout(f, "Deze factuur is doorgeboekt naar de boekhouding en kan niet meer gewijzigd worden.")
                    End If
                    If status.Item2 Then
                        Return Fout(f, "Deze factuur is via Peppol verstuurd en kan niet meer gewijzigd worden.")
                    End If
                End Using
            End If

            If f.Vervaldag.Date < f.Datum.Date Then
                Return Fout(f, "De vervaldag ligt voor de factuurdatum.")
            End If

            ' Each attempt opens its own connection and transaction; attempts one to four swallow
            ' exceptions matched by Nummering.IsSleutelconflict, and on the fifth the filter fails
            ' so the exception propagates.
            For poging As Integer = 1 To 5
                Using conn = Await _db.OpenAsync()
                    Using tx = conn.BeginTransaction()
                        Try
                            Dim resultaat = Await BewaarInTransactieAsync(conn, tx, f)
                            If resultaat.Fout <> "" Then
                                tx.Rollback()
                            Else
                                tx.Commit()
                            End If
                            Return resultaat
                        Catch ex As Exception When Nummering.IsSleutelconflict(ex) AndAlso poging < 5
                            tx.Rollback()
                        End Try
                    End Using
                End Using
            Next

            Return Fout(f, "Geen vrij nummer gevonden; probeer opnieuw.")
        End Function

        Friend Shared Async Function VolgendNummerAsync(conn As SqlConnection, tx As SqlTransaction, soort As Integer, bedrijf As Integer) As Task(Of String)
            ' UPDLOCK with HOLDLOCK keeps the read range locked until the transaction ends,
            ' serialising concurrent number allocation; a company of 0 searches all companies.
            Dim laatste = Await conn.ExecuteScalarAsync(Of String)(
                "SELECT MAX(id) FROM TALTENIX.invoice WITH (UPDLOCK, HOLDLOCK) WHERE type = @soort AND (@bedrijf = 0 OR invoice_company = @bedrijf)",
                New With {.soort = soort, .bedrijf = bedrijf},
                tx)
            If String.IsNullOrWhiteSpace(laatste) AndAlso bedrijf <> 0 Then
                ' First number for a company: company 3 in a year ending in 25 gives "3250001".
                Return bedrijf.ToString() & Date.Today.ToString("yy") & "0001"
            End If
            Return DocumentNummer.Volgende(laatste, Date.MinValue)
        End Function

#End Region

    End Class
End Namespace
