Namespace Peppol
''' <summary>Resultaat van een Peppol-handeling voor de aanroeper. Fout is "" wanneer alles lukt.</summary>
Public Class PeppolResultaat
    ''' <summary>
    ''' With these defaults Fout is "", which the summary above defines as success.
    ''' </summary>
    Property Fout As String = ""
    Property Status As PeppolStatus = New PeppolStatus
    Property Antwoord As String = ""
    Property GeenOntvanger As Boolean   ' xml niet uploadbaar want geen geldig peppolId gevonden
End Class
End Namespace
