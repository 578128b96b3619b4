' Saves a new order confirmation in the caller's transaction: it checks the customer exists, saves
' the header alone to get its number, saves the lines under that number with customer or system
' VAT settings, then recalculates totals.
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Contract.Beheer.Relaties
Imports PrivoNix.Contract.Lijsten
Imports PrivoNix.Contract.Technisch.Kengetallen
Imports PrivoNix.Documenten
Imports PrivoNix.Documenten.Leveringsbonnen
Imports PrivoNix.Lijsten
Imports Dapper

Namespace Documenten
    Partial Public Class SqlOrderbevestigingen
        Implements IOrderbevestigingen, IWeergavebron


        Private Async Function BewaarNieuwAsync(ByVal conn As SqlConnection, ByVal tx As SqlTransaction, o As Orderbevestiging, posities As Dictionary(Of DocumentLijn, String)) As Task(Of DocumentResultaat)
            Dim relatierij = Await SqlLeveringsbonnen.LeesRelatieAsync(conn, tx, o.RelatieId)
            If relatierij Is Nothing Then Return New DocumentResultaat() With {.Fout = "Deze klant bestaat niet meer."}
            Dim lijnen = o.Lijnen
            ' Lines are set aside so the header is saved without them, and they are put back only
            ' after BewaarLijnenAsync succeeds.
            o.Lijnen = New List(Of DocumentLijn)

            Dim r = Await BewaarInTransactieAsync(conn, tx, o)
            If r.Fout <> "" Then Return r

            ' A system vat_code of 0 or NULL yields 1.
            Dim standaardvat = Await conn.QuerySingleAsync(Of Integer)($"SELECT ISNULL(NULLIF(vat_code, 0), 1) FROM {_db.Sys}[system]", transaction:=tx)
            Dim vat_type = If(relatierij.vat_type <> 0, relatierij.vat_type, 1)
            ' A customer value of 0 falls back to 1 for the type and to the system default for the
            ' code.
            Dim vat_code = If(relatierij.vat_code <> 0, relatierij.vat_code, standaardvat)
            Dim fout = Await BewaarLijnenAsync(conn, tx, r.Nummer, lijnen, vat_type, vat_code, o.Leverdatum, posities)
            If fout <> "" Then Return New DocumentResultaat() With {.Fout = fout}
            o.Lijnen = lijnen
            ' Totals run last, once the lines exist.
            Await TotaalAsync(conn, tx, r.Nummer)
            Return r
        End Function

    End Class
End Namespace
