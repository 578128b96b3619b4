Option Strict Off

Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Afdrukken
Imports PrivoNix.Contract
Imports PrivoNix.Offertes
Imports AvaloniaEdit
Imports System.Threading
Imports Velopack
Imports ExcelDataReader
Imports PrivoNix.Data

Partial Public Class OfferteView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar


    ''' <summary>
    ''' Voert de prijsplan-bulkupdate uit. Loopt de rijen die in aanmerking
    ''' komen (zie <see cref="OfferteRij.MagBewerken"/>) af, kloont elke lijn,
    ''' neemt de aangevinkte categorieën over en berekent de lijn opnieuw.
    ''' </summary>
    ''' <param name="rijen">De voorstel-rijen.</param>
    ''' <param name="aan">De categorieën in te halen (subset van <c>1..5</c>).</param>
    ''' <param name="metNorm">Mag de norm (en uurkost) mee inhalen?</param>
    ''' <param name="extraBehouden">Extra kost behouden?</param>
    ''' <param name="voortgang">Optionele voortgangsmelder: (verwerkt, totaal).</param>
    ''' <param name="annuleer">Token om de plan-pass vroegtijdig te stoppen.</param>
    ''' <returns>
    ''' (<i>voorstellen</i>, <i>overslaanCodes</i>): de te overschrijven
    ''' rijen met hun berekende lijn (en de nieuwe element-middelen voor een element
    ''' uit een samenstelling, anders <c>Nothing</c>), en de codes waarvoor geen
    ''' nieuwe post gevonden is en die bijgevolg werden overgeslagen.
    ''' </returns>
    Private Async Function PrijsplanAsync(rijen As IEnumerable(Of OfferteRij), aan As HashSet(Of Integer),
                                          metNorm As Boolean, extraBehouden As Boolean, Optional voortgang As Action(Of Integer, Integer) = Nothing,
                                          Optional annuleer As Global.System.Threading.CancellationToken = Nothing) _
                                   As Task(Of (voorstellen As List(Of (Rij As OfferteRij, Lijn As OfferteLijn, Middelen As List(Of ElementMiddel))), overslaanCodes As List(Of String)))
        Dim voorstellen As New List(Of (Rij As OfferteRij, Lijn As OfferteLijn, Middelen As List(Of ElementMiddel)))
        Dim overslaanCodes As New List(Of String)
        ' Caches: id->lijn voor arbeid, (type, id)->nieuwe post.
        Dim arbeidsCache As New Dictionary(Of Integer, OfferteLijn)
        Dim postCache As New Dictionary(Of (Integer, Integer), NieuwePost)

        Dim haalPost = Async Function(artType As Integer, artId As Integer) As Task(Of NieuwePost)
                           Dim gevondenPost As NieuwePost = Nothing
                           ' A Nothing result is cached too, so each missing post is looked up
                           ' only once.
                           If Not postCache.TryGetValue((artType, artId), gevondenPost) Then
                               gevondenPost = Await _diensten.Offertes.NieuwePostAsync(_id, artType, artId, _offerte.Taal) : postCache((artType, artId)) = gevondenPost
                           End If
                           Return gevondenPost
                       End Function

        Dim haalArbeid = Async Function(arbeidId As Integer) As Task(Of OfferteLijn)
                             Dim gevondenLijn As OfferteLijn = Nothing
                             ' A Nothing result is cached here as well.
                             If Not arbeidsCache.TryGetValue(arbeidId, gevondenLijn) Then
                                 gevondenLijn = (Await haalPost(2, arbeidId))?.Lijn : arbeidsCache(arbeidId) = gevondenLijn
                             End If
                             Return gevondenLijn
                         End Function

        ' The list is materialized once so the total is known for progress.
        Dim lijst As List(Of OfferteRij) = rijen.ToList()
        Dim i As Integer = 0
        For Each rij In lijst
            ' Cancelling throws and drops all proposals gathered so far.
            annuleer.ThrowIfCancellationRequested()
            i += 1
            ' Progress counts every row, including skipped ones, so it always ends at the total.
            voortgang?.Invoke(i, lijst.Count)

            Dim lijn As OfferteLijn = rij.Lijn
            If lijn.Vergrendeld OrElse Not rij.MagBewerken Then Continue For

            ' The clone takes all changes so the original line stays intact for the comparison at
            ' the end.
            Dim nieuw As OfferteLijn = Kloon(lijn)
            Dim nieuweMiddelen As List(Of ElementMiddel) = Nothing

            ' Extra cost is cleared only when at least one of the four cost components is nonzero.
            ' A line whose costs are all zero keeps its extra cost.
            If Not extraBehouden AndAlso (lijn.KostMateriaal <> 0 OrElse lijn.KostArbeid <> 0 OrElse
                                          lijn.KostMaterieel <> 0 OrElse lijn.KostOnderaanneming <> 0) Then
                nieuw.ExtraKost = 0
            End If

            ' Categorie waaronder de lijn aangevinkt moet zijn: een element valt onder 5.
            Dim categorie As Integer = If(lijn.ArtType = 5 OrElse lijn.IsElement, 5, lijn.ArtType)

            ' The check uses category 5 for elements, but the branch below follows ArtType. Lines
            ' with ArtType outside 1..5 or no ArtId never fetch a post.
            If lijn.ArtType >= 1 AndAlso lijn.ArtType <= 5 AndAlso lijn.ArtId > 0 AndAlso aan.Contains(categorie) Then
                Dim post As NieuwePost = Await haalPost(lijn.ArtType, lijn.ArtId)
                ' A missing post skips the whole line, so no proposal is made even if the extra
                ' cost was reset above. The line is reported by its code, or by its position when
                ' the code is empty.
                If post Is Nothing Then overslaanCodes.Add(If(lijn.Code <> "", lijn.Code, lijn.Positie)) : Continue For

                Dim bron As OfferteLijn = post.Lijn
                ' For types 1 to 4, factors are copied only for lines with a nonzero price type.
                ' Type 5 always copies them.
                Dim metFactoren As Boolean = lijn.Prijstype <> 0

                Select Case lijn.ArtType
                    Case 1 ' Grondstoffen: materiaal (+ uurkost indien aangevinkt).
                        nieuw.KostMateriaal = bron.KostMateriaal
                        If metFactoren Then nieuw.FactorMateriaal = bron.FactorMateriaal
                        ' With the norm option on, norm and hourly cost both come from the post.
                        ' Otherwise the hourly cost comes from the linked labour line, and only
                        ' when Labour is ticked.
                        If metNorm Then
                            nieuw.Norm = bron.Norm : nieuw.Uurkost = bron.Uurkost
                        ElseIf aan.Contains(2) AndAlso lijn.ArbeidId <> 0 Then
                            ' Uurkost enkel mee indien Arbeid ook aangevinkt is.
                            Dim arbeid As OfferteLijn = Await haalArbeid(lijn.ArbeidId)
                            If arbeid IsNot Nothing Then nieuw.Uurkost = arbeid.Uurkost
                        End If
                    Case 2 ' Arbeid: uurkost (+ norm indien aangevinkt).
                        nieuw.Uurkost = bron.Uurkost
                        If metNorm Then nieuw.Norm = bron.Norm
                        If metFactoren Then nieuw.FactorArbeid = bron.FactorArbeid
                    Case 3 ' Materieel.
                        nieuw.KostMaterieel = bron.KostMaterieel
                        If metFactoren Then nieuw.FactorMaterieel = bron.FactorMaterieel
                    Case 4 ' Onderaanneming.
                        nieuw.KostOnderaanneming = bron.KostOnderaanneming
                        If metFactoren Then nieuw.FactorOnderaanneming = bron.FactorOnderaanneming
                    Case 5 ' Samenstelling: norm, uurkost en factoren, daarna kosten of middelen.
                        nieuw.Norm = bron.Norm : nieuw.Uurkost = bron.Uurkost
                        nieuw.FactorMateriaal = bron.FactorMateriaal
                        nieuw.FactorArbeid = bron.FactorArbeid
                        nieuw.FactorMaterieel = bron.FactorMaterieel
                        nieuw.FactorOnderaanneming = bron.FactorOnderaanneming
                        If lijn.IsElement Then
                            ' Een element krijgt kopieën van de middelen van de post, als nieuwe middelen.
                            nieuweMiddelen = post.Middelen.Select(Function(m) m.Kopie()).ToList()
                            For Each m As ElementMiddel In nieuweMiddelen
                                m.CompositionId = lijn.CompositionId : m.IsNieuw = True
                            Next
                        Else
                            nieuw.KostMateriaal = bron.KostMateriaal
                            nieuw.KostMaterieel = bron.KostMaterieel : nieuw.KostOnderaanneming = bron.KostOnderaanneming
                        End If
                End Select
            ElseIf lijn.ArtType = 0 AndAlso lijn.ArbeidId <> 0 AndAlso aan.Contains(2) Then
                ' Lijn zonder artikeltype: enkel de uurkost uit de gekoppelde arbeid.
                Dim arbeid As OfferteLijn = Await haalArbeid(lijn.ArbeidId)
                If arbeid IsNot Nothing Then nieuw.Uurkost = arbeid.Uurkost
            End If

            ' Berekening + eventueel element-rekenfunctie.
            If nieuweMiddelen IsNot Nothing Then
                Offerteberekening.HerrekenElement(nieuw, nieuweMiddelen)
            ElseIf Not nieuw.IsElement Then
                Offerteberekening.BerekenPost(nieuw)
            Else
                ' An element without new resources is recalculated with the resources it already
                ' has for its composition.
                Offerteberekening.HerrekenElement(nieuw, _middelen(nieuw.CompositionId))
            End If

            ' Enkel echte wijzigingen registreren.
            If Math.Abs(nieuw.Eenheidsprijs - lijn.Eenheidsprijs) > 0.00005 OrElse Math.Abs(nieuw.Norm - lijn.Norm) > 0.000001 OrElse nieuweMiddelen IsNot Nothing Then
                voorstellen.Add((rij, nieuw, nieuweMiddelen))
            End If
        Next

        Return (voorstellen, overslaanCodes)
    End Function

End Class
