Namespace Relaties
''' <summary>Een keuze in een lijst, met ook een code voor btw-percentage.</summary>
Public Class BtwCodeKeuze
    Inherits Keuze

    ''' <summary>Id van het land waarin dit btw-tarief geldt.</summary>
    Property Land As Integer

    ''' <summary>Het te gebruiken btw-percentage.</summary>
    Property Percentage As Double

End Class
End Namespace
