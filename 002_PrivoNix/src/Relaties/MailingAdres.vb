Imports System.Diagnostics.CodeAnalysis
Namespace Relaties
''' <summary>Naam en adres van een relatie of contact.</summary>
Public Class MailingAdres

    ''' <summary>E-mailadres.</summary>
    Public Property Email As String = ""

    ''' <summary>Naam van de relatie of het contact.</summary>
    Public Property Naam As String = ""

    ''' <summary>Naam van de (hoofd)relatie.</summary>
    Public Property Relatie As String = ""

    ''' <summary>Id van de (hoofd)relatie.</summary>
    Public Property RelatieId As Integer

    ''' <summary>Geeft aan of dit adres manueel werd toegevoegd of automatisch.</summary>
    Public Property Herkomst As String = ""

End Class
End Namespace
