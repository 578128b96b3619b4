Namespace Aanmelding
''' <summary>
''' The outcome comes back as an AanmeldResultaat, not as a message string.
''' </summary>
Public Interface IAanmelding

    ' Aanmelden

    ''' <summary>
    ''' Meldt aan en geeft het resultaat van de aanmelding terug.
    ''' </summary>
    Function AanmeldenAsync(login As String, wachtwoord As String) As Task(Of AanmeldResultaat)

End Interface
End Namespace
