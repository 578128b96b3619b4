Imports PrivoNix.Relaties

Namespace Taken

''' <summary>
''' Keuzelijsten van een taak.
''' </summary>
Public Class TaakKeuzes
    ''' <summary>
    ''' All lists start empty rather than Nothing, so callers can add or loop without a null check.
    ''' </summary>
    Public Property Statussen As List(Of Keuze) = New List(Of Keuze)()
    Public Property Prioriteiten As List(Of Keuze) = New List(Of Keuze)()
    Public Property Categorieen As List(Of Keuze) = New List(Of Keuze)()
    ''' <summary>
    ''' De gebruikers van TaakBeheer (met hun medewerker-ID) aan wie een taak
    ''' kan toegewezen worden.
    ''' </summary>
    Public Property Gebruikers As List(Of TaakGebruiker) = New List(Of TaakGebruiker)()
End Class

End Namespace
