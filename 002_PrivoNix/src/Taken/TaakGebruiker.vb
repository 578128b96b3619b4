Namespace Taken

''' <summary>
''' Een gebruiker van TaakBeheer, met de velden die nodig zijn om een taak aan een
''' medewerker toe te wijzen.
''' </summary>
Public Class TaakGebruiker
    Public Property Id As Integer
    Public Property Naam As String = ""
    Public Property Login As String = ""
    Public Property Email As String = ""
    ''' <summary>
    ''' Stays 0 unless set; this is the employee ID used for assignment.
    ''' </summary>
    Public Property WerknemerId As Integer
End Class

End Namespace
