Option Strict On
Option Explicit On
Option Infer Off

Namespace Uren
''' <summary>
'''     Het resultaat van het ophalen: het aantal nieuwe registraties, de Id's van de
'''     opgehaalde registraties en de opgehaalde rijen per bron.
''' </summary>
Public Class OphaalResultaat
    ' Het aantal tijdsregistraties en/of jobregistraties dat nieuw opgehaald is
    Public Property Nieuw As Integer
    ' Het aantal registraties dat al in de wachtlijst stond
    Public Property AlInWachtlijst As Integer
    ' Een fout bij het ophalen
    Public Property Fout As String = ""
    ' De Id's van de opgehaalde tijdsregistraties en jobregistraties
    Public Property TijdsregistratieIds As New List(Of Integer)
    ''' <summary>
    ''' Both lists start empty. TerugzetSql reads Count on them directly and removes duplicates
    ''' itself.
    ''' </summary>
    Public Property JobregistratieIds As New List(Of Integer)
    ' Wanneer er opgehaald werd
    Public Property Opgehaald As Date
    ' Per bron: de naam, het aantal opgehaalde rijen en een vergelijking
    Public Property PerTabel As New List(Of (Naam As String, Aantal As Integer, Vergelijking As String))
    ' De map met de antwoorden
    Public Property AntwoordMap As String = ""
End Class
End Namespace
