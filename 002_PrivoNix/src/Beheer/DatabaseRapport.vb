Namespace Beheer
''' <summary>
''' Controle uit het gezondheidsrapport van de database.
''' </summary>
Public Class DbControle
    Public Property Code As String = ""
    Public Property Titel As String = ""
    Public Property Database As String = ""
    Public Property Ernst As ControleErnst
    Public Property Waarde As String = ""
    Public Property Uitleg As String = ""
    Public Property Oplossing As String = ""
End Class

''' <summary>
''' Voorstel voor een nieuwe index.
''' <c>GelijkKolommen</c> zijn de kolommen die met = worden opgezocht,
''' <c>OngelijkKolommen</c> de kolommen die met een ongelijkheid worden opgezocht;
''' <c>ExtraKolommen</c> worden als INCLUDE toegevoegd.
''' </summary>
Public Class IndexVoorstel
    Public Property Database As String = ""
    Public Property Tabel As String = ""
    ''' <summary>
    ''' Each column list is a single string, empty when the proposal has no columns of that kind.
    ''' </summary>
    Public Property GelijkKolommen As String = ""
    Public Property OngelijkKolommen As String = ""
    Public Property ExtraKolommen As String = ""
    Public Property Gebruik As Long
    Public Property WinstPct As Double
    Public Property Belang As Double
    Public Property Opdracht As String = ""
End Class

''' <summary>
''' Gezondheidsrapport van de database: controles en indexvoorstellen.
''' </summary>
Public Class DatabaseRapport
    Public Property Server As String = ""
    Public Property Versie As String = ""
    ''' <summary>
    ''' Both lists start empty rather than Nothing, so a report with no checks or proposals can be
    ''' iterated directly.
    ''' </summary>
    Public Property Controles As List(Of DbControle) = New List(Of DbControle)
    Public Property Indexen As List(Of IndexVoorstel) = New List(Of IndexVoorstel)
    ''' <summary>
    ''' Nothing when no server start time is known.
    ''' </summary>
    Public Property ServerGestart As DateTime?
End Class

End Namespace
