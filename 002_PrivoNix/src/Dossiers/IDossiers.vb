Namespace Dossiers

''' <summary>Het dossierregister.</summary>
Public Interface IDossiers

    ''' <summary>
    ''' Nothing as the token default gives a token that never cancels.
    ''' </summary>
    Function ZoekAsync(tekst As String, enkelActief As Boolean, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of DossierKort))
    Function KeuzesAsync() As Task(Of DossierKeuzes)
    ''' <summary>
    ''' Dossier ids are strings, the same type as the new id in the result of BewaarAsync.
    ''' </summary>
    Function HaalAsync(id As String) As Task(Of DossierFiche)

    ''' <summary>Retourneert (alarm-melding, nieuw dossier-id).</summary>
    Function BewaarAsync(d As Dossier) As Task(Of (String, String))

    ''' <summary>
    ''' Koppelt een offerte aan een dossier. aanvragerVolgnr wijst naar de contactpersoon
    ''' die de aanvraag deed.
    ''' </summary>
    Function KoppelOfferteAsync(offerteId As String, dossierId As String, aanvragerVolgnr As Integer) As Task

End Interface

End Namespace
