Namespace Relaties
''' <summary>Verbinding van een relatie met een groep.</summary>
Public Class RelatieLid
    Property RelatieId As Integer
    ''' <summary>
    ''' Strings start empty rather than Nothing on a new instance.
    ''' </summary>
    Property Nummer As String = ""
    Property Naam As String = ""
    Property Gemeente As String = ""
    Property Email As String = ""
    Property Soort As String = ""
End Class
End Namespace
