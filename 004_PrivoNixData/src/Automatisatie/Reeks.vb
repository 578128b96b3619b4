Imports PrivoNix
Imports PrivoNix.Contract
Imports PrivoNix.Onderhoud
Imports System.Threading.Tasks


Namespace Automatisatie


    ''' <summary>
    ''' Rapportage van de uitvoering van een 
    ''' geautomatiseerde transactie
    ''' </summary>
    Public Class AutoRonde

        ''' <summary>
        ''' Counters start at zero, and nothing here keeps them non-negative or consistent with one
        ''' another.
        ''' </summary>
        Public Property Wijzigingen As Integer
        Public Property Gedaan As Integer
        Public Property Proef As Integer
        Public Property Fouten As Integer
        ''' <summary>
        ''' Starts as an empty string rather than Nothing, so a run without a message needs no null
        ''' check; assigning Nothing still overrides it.
        ''' </summary>
        Public Property Melding As String = ""

    End Class


    ''' <summary>
    ''' Reeks van services van robot
    ''' </summary>
    Public Class AutoDiensten

        ''' <summary>
        ''' Deel orderbevestigingen
        ''' </summary>
        Public Property Orderbevestigingen As Global.PrivoNix.Documenten.IOrderbevestigingen

        ''' <summary>
        ''' Werkvoorbereidingen
        ''' </summary>
        Public Property Werkvoorbereidingen As Global.PrivoNix.Documenten.IOrderbevestigingen

        ''' <summary>
        ''' Onderhoud
        ''' </summary>
        Public Property Onderhoud As IOnderhoud

        ''' <summary>
        ''' Kanaalverwijzing meldingen
        ''' </summary>
        Public Property Slack As Func(Of String, String, Task(Of String))

    End Class


End Namespace
