Namespace Peppol
''' <summary>Of de ontvanger bereikbaar is op Peppol en via welke referentie (schema:nummer).</summary>
Public Class PeppolOntvanger
    ''' <summary>
    ''' Every field starts as False or empty, so an unchecked recipient counts as unreachable.
    ''' </summary>
    Property Bereikbaar As Boolean
    Property Referentie As String = ""
    Property Fout As String = ""
End Class
End Namespace
