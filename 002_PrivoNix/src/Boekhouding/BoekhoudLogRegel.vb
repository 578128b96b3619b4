Namespace Boekhouding
    ''' <summary>
    ''' Eén regel uit de log van boekhoudbewerkingen: het resultaat met
    ''' het bedrijf, het pakket, wie, en wanneer.
    ''' </summary>
    Public Class BoekhoudLogRegel
        Public Property Id As Long
        Public Property Tijd As Date
        Public Property Wie As String = ""
        Public Property Bedrijf As Integer
        Public Property Pakket As String = ""
        Public Property Soort As String = ""
        Public Property Sleutel As String = ""
        ''' <summary>
        ''' Soort and Status are kept as text here, while BoekhoudResultaat keeps Soort as a number
        ''' and derives Status.
        ''' </summary>
        Public Property Status As String = ""
        Public Property ExternId As String = ""
        Public Property Melding As String = ""
        ''' <summary>
        ''' This only records whether content exists, and the content itself is not part of the row.
        ''' </summary>
        Public Property HeeftInhoud As Boolean
    End Class
End Namespace
