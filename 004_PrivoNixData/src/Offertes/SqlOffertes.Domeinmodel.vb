' Implements the domain-model part of the SQL-backed estimates store, where every public method
' opens its own connection from _db and runs Dapper queries against the TALTENIX tables. It covers
' deleting a formula, resolving an article code to a type and id, and clearing the transfer marks
' of estimate lines. ElementPostMiddelenAsync builds a two-level list of new resources by calling
' NieuweMiddelenAsync for an element and again for each child element.
Imports PrivoNix.Contract
Imports PrivoNix.Offertes
Imports Dapper


Namespace Offertes


Partial Public Class SqlOffertes : Implements IOffertes, Global.PrivoNix.Lijsten.IWeergavebron

#Region "Domeinmodel"

    Public Async Function VerwijderFormuleAsync(ByVal id As Integer) As Task Implements IOffertes.VerwijderFormuleAsync
        Using db = Await _db.OpenAsync
            ' Finishes without error when no row has this ID.
            Await db.ExecuteAsync("DELETE FROM TALTENIX.estimate_formulas WHERE [ID] = @id", New With {.id = id})
        End Using
    End Function

    ''' <summary>
    ''' Turns the level-2 resources of an element into level-1 lines numbered 0, 1, 2… with parent
    ''' 0, and places the level-2 resources of each nested element right after their parent. For
    ''' example, children A (material) and B (element with X, Y) give A seq 0, B seq 1, then X seq 0
    ''' and Y seq 1, both with parent 1.
    ''' </summary>
    Private Async Function ElementPostMiddelenAsync(ByVal elementId As Integer, ByVal taal As Integer) As Task(Of List(Of ElementMiddel))
        Dim artikelMiddelen As New List(Of ElementMiddel)
        Dim elementMiddelen = (Await NieuweMiddelenAsync(Erp.Beheer.BeheerSoort.Element, elementId, taal)).Where(Function(x) x.Niveau = 2).ToList
        Dim seqNr As Integer = 0
        For Each m In elementMiddelen
            m.Niveau = 1
            m.SeqNr = seqNr
            m.ParentSeqNr = 0
            m.IsNieuw = True
            artikelMiddelen.Add(m)
            If m.ArtType = Erp.Beheer.BeheerSoort.Element Then
                Dim kindSeqNr As Integer = 0
                ' Only one nesting level is expanded, and child numbering restarts at 0 under each
                ' parent.
                For Each n In (Await NieuweMiddelenAsync(Erp.Beheer.BeheerSoort.Element, m.ArtId, taal)).Where(Function(x) x.Niveau = 2)
                    n.Niveau = 2
                    n.SeqNr = kindSeqNr
                    n.ParentSeqNr = seqNr
                    n.IsNieuw = True
                    artikelMiddelen.Add(n)
                    kindSeqNr += 1
                Next
            End If
            seqNr += 1
        Next
        Return artikelMiddelen
    End Function

    Public Async Function ArtikelOpCodeAsync(ByVal code As String, ByVal catalogusId As Integer) As Task(Of (Integer, Integer)) Implements IOffertes.ArtikelOpCodeAsync
        Dim c As String = If(code, "").Trim
        ' Blank or null codes give (0, 0) without a database call.
        If c = "" Then Return (0, 0)
        Using db = Await _db.OpenAsync
            ' A nonzero catalogusId limits the material search to that catalog, and ORDER BY id
            ' makes the lowest id win among duplicates.
            Dim id As Integer? = Await db.ExecuteScalarAsync(Of Integer?)(If(catalogusId <> 0,
                                                                          "SELECT TOP (1) id FROM TALTENIX.material WHERE catalog_id = @catalogusId AND call_id = @c ORDER BY id",
                                                                          "SELECT TOP (1) id FROM TALTENIX.material WHERE call_id = @c ORDER BY id"),
                                                                          New With {.c = c, .catalogusId = catalogusId})
            ' When no row is found, id is Nothing, the comparison yields Nothing, and the If
            ' treats that as false, so the search goes on.
            If id <> 0 Then Return (1, CInt(id))
            ' Tables are tried in a fixed order after material (type 1): element 5, equipment 3,
            ' subcontract 4, and the first match wins.
            For Each soortTabel In {(5, "element"), (3, "equipment"), (4, "subcontract")}
                Dim artId As Integer? = Await db.ExecuteScalarAsync(Of Integer?)($"SELECT TOP (1) id FROM TALTENIX.{soortTabel.Item2} WHERE call_id = @c ORDER BY id", New With {.c = c})
                If artId <> 0 Then Return (soortTabel.Item1, CInt(artId))
            Next
            ' Nothing becomes the default tuple (0, 0), the same value as the blank-code case.
            Return Nothing
        End Using
    End Function

    Public Async Function DoorboekingVrijgevenAsync(ByVal offerteId As String, ByVal seqNrs As IEnumerable(Of Integer)) As Task(Of Integer) Implements IOffertes.DoorboekingVrijgevenAsync
        ' Negative sequence numbers are dropped and duplicates are removed, so an input like {2,
        ' 2, -1} becomes {2}.
        Dim ids() = seqNrs.Where(Function(s) s >= 0).Distinct.ToArray
        If ids.Length = 0 Then Return Nothing
        Using db = Await _db.OpenAsync
            ' Dapper expands @nrs into an IN list, and only lines that still carry a transfer_id
            ' are counted in the returned row total.
            Return Await db.ExecuteAsync("UPDATE TALTENIX.estimate_item SET transfer_id = N'', transfer_type = 0 WHERE estimate_id = @offerteId AND seq_nr IN @nrs AND ISNULL(transfer_id, N'') <> N''",
                                   New With {.offerteId = offerteId,
                                             .nrs = ids})
        End Using
    End Function

#End Region

#Region "Weergaves"

#End Region

End Class

End Namespace
