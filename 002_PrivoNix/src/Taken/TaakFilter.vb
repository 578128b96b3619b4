Namespace Taken

''' <summary>
''' Selectiecriteria voor het taken-overzicht. Invoer voor <see cref="DienstTaken"/>.
''' </summary>
Public Class TaakFilter
    ''' <summary>
    ''' Wiens taken getoond worden: die van de huidige gebruiker, geen enkele, of alle.
    ''' </summary>
    Public Property Wie As TaakWie = TaakWie.Mijn
    ''' <summary>
    ''' Welke subset van de taken getoond wordt: open, afgewerkt, actief of de prullenbak.
    ''' </summary>
    Public Property Staat As TaakStaat = TaakStaat.Open
    ''' <summary>
    ''' Vrije zoektekst. Leeg betekent: geen tekstfilter.
    ''' </summary>
    Public Property Tekst As String = ""
    ''' <summary>
    ''' Toont enkel taken van dit project. Leeg betekent: alle projecten.
    ''' </summary>
    Public Property ProjectId As String = ""
End Class

End Namespace
