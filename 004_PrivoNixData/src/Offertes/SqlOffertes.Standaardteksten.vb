' Stores and deletes standard texts in one of two tables chosen by the eind flag, and gathers
' sales prices for the articles of a quote. Each call opens its own connection. The price lookup
' reuses that one connection for every article. It reads the price column selected by nr and
' returns the prices keyed by article kind and id.
Imports PrivoNix.Offertes
Imports Microsoft.Data.SqlClient
Imports Dapper

Namespace Offertes
Partial Public Class SqlOffertes
    Implements IOffertes, Global.PrivoNix.Lijsten.IWeergavebron

#Region "Standaardtekst"

    Public Async Function BewaarStandaardtekstAsync(eind As Boolean, t As Standaardtekst) As Task(Of Integer) Implements IOffertes.BewaarStandaardtekstAsync
        ' The description is trimmed and shortened to 20 characters. If it is then empty, the call
        ' fails before any database work.
        Dim omschr = Kort(If(t.Omschrijving, "").Trim, 20)
        If omschr = "" Then Throw New InvalidOperationException("Geef een korte omschrijving.")
        ' The user falls back to _db.Gebruiker when GebruikerNaam is empty.
        Dim user = Kort(If(GebruikerNaam = "", _db.Gebruiker, GebruikerNaam), 30)

        Using d = Await _db.OpenAsync()
            ' A positive Id updates the existing row and returns that Id unchanged, even if no row
            ' matched.
            If t.Id > 0 Then
                Await d.ExecuteAsync(
                    $"UPDATE {TekstTabel(eind)} SET descr = @descr, text = @tekst, ts_modif = GETDATE(), user_modif = @wie WHERE id = @Id",
                    New With {.descr = omschr, .tekst = If(t.Tekst, ""), .wie = user, t.Id})
                Return t.Id
            Else
                ' The new id is MAX(id)+1, taken under UPDLOCK/HOLDLOCK inside the transaction, so
                ' concurrent inserts cannot get the same id. An empty table starts at 100 because
                ' ISNULL gives 99. XACT_ABORT rolls the whole batch back on any error.
                Return Await d.ExecuteScalarAsync(Of Integer)(
                    $"{vbLf}SET XACT_ABORT ON;{vbLf}BEGIN TRAN;{vbLf}DECLARE @id int = (SELECT ISNULL(MAX(id), 99) + 1 FROM {TekstTabel(eind)} WITH (UPDLOCK, HOLDLOCK));{vbLf}INSERT INTO {TekstTabel(eind)} (id, descr, text, ts_crea, user_crea) VALUES (@id, @descr, @tekst, GETDATE(), @wie);{vbLf}COMMIT;{vbLf}" &
                    "SELECT @id;",
                    New With {.descr = omschr, .tekst = If(t.Tekst, ""), .wie = user})
            End If
        End Using
    End Function

    Public Async Function VerwijderStandaardtekstAsync(eind As Boolean, id As Integer) As Task Implements IOffertes.VerwijderStandaardtekstAsync
        Using d = Await _db.OpenAsync()
            Await d.ExecuteAsync($"DELETE FROM {TekstTabel(eind)} WHERE id = @id", New With {id})
        End Using
    End Function

#End Region

#Region "Verkoopprijs per artikel"

    ''' <summary> Verkoopprijzen uit TALTENIX schema per vd gangbare producten in de offerte </summary>
    Public Async Function VerkoopprijzenAsync(artikels As IEnumerable(Of (Soort As Integer, Id As Integer, ArbeidId As Integer)), nr As Integer) As Task(Of Dictionary(Of String, ArtikelVerkoopprijs)) Implements IOffertes.VerkoopprijzenAsync
        Dim d As New Dictionary(Of String, ArtikelVerkoopprijs)
        ' Only 1 to 3 are accepted, so the interpolated column name is always sales_price_1,
        ' sales_price_2 or sales_price_3. Any other value returns an empty dictionary.
        If nr < 1 OrElse nr > 3 Then Return d
        Dim col = $"sales_price_{nr}"
        Using db = Await _db.OpenAsync()
            ' Distinct removes only identical tuples. The same kind and id with a different
            ' ArbeidId still maps to one key, and the last one wins.
            For Each p In artikels.Distinct
                Dim a As New ArtikelVerkoopprijs
                Select Case p.Soort
                    Case Erp.Beheer.BeheerSoort.Materiaal
                        ' A missing material row gives the default tuple (0, 0).
                        Dim g = Await db.QueryFirstOrDefaultAsync(Of (Double, Integer))(
                            $"SELECT ISNULL({col}, 0), ISNULL(labor_id, 0) FROM TALTENIX.material WHERE id = @Id",
                            New With {.Id = p.Id})
                        a.Materiaal = g.Item1
                        ' A nonzero ArbeidId overrides the material's own labor_id. If both are 0,
                        ' PerUur stays unset.
                        Dim arbeid = If(p.ArbeidId <> 0, p.ArbeidId, g.Item2)
                        If arbeid <> 0 Then
                            a.PerUur = Await db.ExecuteScalarAsync(Of Double)(
                                $"SELECT ISNULL({col}, 0) FROM TALTENIX.labor WHERE id = @arbeid", New With {.arbeid = arbeid})
                        End If
                    Case Erp.Beheer.BeheerSoort.Arbeid
                        a.PerUur = Await db.ExecuteScalarAsync(Of Double)(
                            $"SELECT ISNULL({col}, 0) FROM TALTENIX.labor WHERE id = @Id",
                            New With {.Id = p.Id})
                    Case Erp.Beheer.BeheerSoort.Materieel
                        a.Materieel = Await db.ExecuteScalarAsync(Of Double)(
                            $"SELECT ISNULL({col}, 0) FROM TALTENIX.equipment WHERE id = @Id",
                            New With {.Id = p.Id})
                    Case Erp.Beheer.BeheerSoort.Onderaanneming
                        a.Onderaanneming = Await db.ExecuteScalarAsync(Of Double)(
                            $"SELECT ISNULL({col}, 0) FROM TALTENIX.subcontract WHERE id = @Id",
                            New With {.Id = p.Id})
                    ' Unknown kinds get no entry in the result.
                    Case Else
                        Continue For
                End Select
                ' For example, kind 3 with id 42 is stored under the key "3:42".
                d($"{p.Soort}:{p.Id}") = a
            Next
        End Using
        Return d
    End Function

#End Region

End Class
End Namespace
