' Contract for subcontracting inside a project, where most calls are keyed by project id plus
' relation id. It covers dossiers, linked purchase orders and numbered claims (vorderingen). Write
' calls return a String result. NieuweVorderingAsync returns an Integer together with that String,
' and VorderingAsync fetches a claim by project, relation and number.
Namespace Projecten

''' <summary>Onderaanneming binnen een project: dossiers, bestelbonnen en vorderingen.</summary>
Public Interface IOnderaanneming

    Function DossiersAsync(projectId As String) As Task(Of List(Of OnderaannemingDossier))

    ''' <summary>
    ''' Returns unnamed (Integer, String) pairs, so callers reach the values as Item1 and Item2.
    ''' </summary>
    Function KandidatenAsync(projectId As String) As Task(Of List(Of (Integer, String)))

    Function NieuwDossierAsync(projectId As String, relatieId As Integer) As Task(Of String)

    Function BewaarDossierAsync(d As OnderaannemingDossier) As Task(Of String)

    Function BestelbonnenAsync(projectId As String, relatieId As Integer) As Task(Of List(Of OnderaannemingBestelbon))

    Function KoppelBestelbonAsync(projectId As String, relatieId As Integer, bestelbon As String, soort As Integer) As Task(Of String)

    Function OntkoppelBestelbonAsync(projectId As String, relatieId As Integer, bestelbon As String) As Task(Of String)

    Function VorderingAsync(projectId As String, relatieId As Integer, nr As Integer) As Task(Of OnderaannemingVordering)

    Function NieuweVorderingAsync(projectId As String, relatieId As Integer) As Task(Of (Integer, String))

    Function BewaarVorderingAsync(v As OnderaannemingVordering) As Task(Of String)

    Function VerwijderLaatsteAsync(projectId As String, relatieId As Integer) As Task(Of String)

    Function StatussenAsync() As Task(Of List(Of Relaties.Keuze))

End Interface

End Namespace
