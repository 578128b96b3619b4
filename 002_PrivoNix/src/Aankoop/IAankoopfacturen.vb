' The purchase-invoice service contract covers list search, filter choices and an overview,
' fetching one invoice, copying lines to a project, UBL import and linking bestelbonnen. It adds
' these to the approval and entry operations it inherits.
Imports PrivoNix.Lijsten
Imports PrivoNix.Relaties

Namespace Aankoop
''' <summary>
''' An implementation must also provide every IGoedkeuring and IAankoopIngave member, so callers
''' reach approval and entry through this one type.
''' </summary>
Public Interface IAankoopfacturen
    Inherits IGoedkeuring
    Inherits IAankoopIngave

    ' Lijst
    Function ZoekAsync(zoek As String, filter As AankoopfactuurFilter, max As Integer, Optional annuleer As Threading.CancellationToken = Nothing, Optional goedkeurder As String = "", Optional extra As Lijstfilter = Nothing) As Task(Of List(Of AankoopfactuurKort))
    ''' <summary>
    ''' Takes ZoekAsync's zoek, filter, goedkeurder and extra arguments, without max, and puts the
    ''' token last.
    ''' </summary>
    Function FilterKeuzesAsync(zoek As String, filter As AankoopfactuurFilter, extra As Lijstfilter, Optional goedkeurder As String = "", Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of FilterKeuze))
    Function OverzichtAsync() As Task(Of AankoopOverzicht)

    ' Fiche
    Function HaalAsync(id As Integer) As Task(Of Aankoopfactuur)
    ''' <summary>
    ''' Lines are given as named Rekening plus SeqNr pairs, and the result pairs an Integer with a
    ''' String.
    ''' </summary>
    Function NaarProjectAsync(id As Integer, lijnen As IEnumerable(Of (Rekening As String, SeqNr As Integer))) As Task(Of (Integer, String))

    ' UBL
    Function UblLijstAsync(map As String, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of UblAankoop))
    ''' <summary>
    ''' Takes a single pad, while UblLijstAsync lists a whole map.
    ''' </summary>
    Function UblImporterenAsync(pad As String, opties As UblImportOpties) As Task(Of UblImportResultaat)

    ' Bestelbonnen
    Function BestelbonnenVoorAsync(id As Integer) As Task(Of List(Of BestelbonMatch))
    Function KoppelBestelbonAsync(id As Integer, bestelbon As String, aantallenInvullen As Boolean) As Task(Of String)
End Interface
End Namespace
