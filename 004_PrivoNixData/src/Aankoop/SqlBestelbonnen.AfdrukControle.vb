' Decides whether an order may be printed: an empty string means it may, any other result is a
' Dutch message giving the reason it may not. The order row is read first, then the approval
' threshold from RechtenAsync, then the supplier's contract flag for the order's project.
Imports PrivoNix

Imports PrivoNix.Aankoop
Imports Dapper

Namespace Aankoop
    Partial Public Class SqlBestelbonnen
        Implements IBestelbonnen, IPrijsaanvragen, PrivoNix.Lijsten.IWeergavebron

        Public Async Function AfdrukControleAsync(nummer As String) As Task(Of String) Implements IBestelbonnen.AfdrukControleAsync
            Using db = Await _db.OpenAsync
                ' The constant 1 in the last column tells a found row apart from no row, since a
                ' missing row yields the default tuple with Exists 0.
                Dim bestelbon = (Await db.QueryFirstOrDefaultAsync(Of (Totaal As Double, Goedgekeurd As Boolean, Project As String, Leverancier As Integer, Exists As Integer))(
                                    "
SELECT ISNULL(total_price, 0), CAST(ISNULL(fl_approved, 0) AS bit), ISNULL(project_id, N''), ISNULL(relation_id, 0), 1 FROM TALTENIX.[order] WHERE id = @nummer", New With {nummer}))

                If bestelbon.Exists = 0 Then Return $"de bestelbon bestaat niet (meer)"

                Dim rechten = Await RechtenAsync(db, Nothing)

                ' The comparison uses >=, so with a threshold of 500 an unapproved order of
                ' exactly 500 is blocked.
                If rechten.GoedkeuringVanaf IsNot Nothing AndAlso bestelbon.Totaal >= rechten.GoedkeuringVanaf.Value AndAlso Not bestelbon.Goedgekeurd Then
                    Return $"goedkeuring vereist: vanaf {rechten.GoedkeuringVanaf.Value:N2} € moet de bestelbon eerst goedgekeurd zijn"
                End If

                If bestelbon.Project <> "" AndAlso bestelbon.Leverancier <> 0 Then
                    Dim contract = Await db.QueryFirstOrDefaultAsync(
                        Of Boolean?) _
                    ("SELECT TOP (1) CAST(ISNULL(fl_contract, 0) AS bit) FROM TALTENIX.project_suppliers WHERE project_id = @p AND relation_id = @r",
                     New With {.p = bestelbon.Project, .r = bestelbon.Leverancier})

                    ' When the project has no supplier row, contract is Nothing and printing goes
                    ' on; only an explicit false blocks it.
                    If contract IsNot Nothing AndAlso contract = False Then
                        Return $"deze leverancier is nog niet in orde voor project {bestelbon.Project} (contract bij de leveranciers van het project)"
                    End If

                End If

            End Using

            Return ""
        End Function

    End Class

End Namespace
