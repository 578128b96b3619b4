Namespace Relaties
''' <summary>Groep waarbinnen een relatie zich bevindt.</summary>
Public Class RelatieGroep

    ''' <summary>Id van de relatiegroep.</summary>
    Property Id As Integer

    ''' <summary>Code van de relatiegroep.</summary>
    Property Code As String = ""

    ''' <summary>Naam van de relatiegroep.</summary>
    Property Naam As String = ""

    ''' <summary>Aantal relaties binnen deze relatiegroep.</summary>
    Property Aantal As Integer

    ''' <summary>De naam van deze groep.</summary>
    Public Overrides Function ToString() As String
        ' Shows only the name, without code or count, wherever the group is turned into text.
        Return Naam
    End Function
End Class
End Namespace
