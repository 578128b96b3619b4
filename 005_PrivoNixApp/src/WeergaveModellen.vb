''' <summary>
''' Holds view state as plain data with no logic: a screen keeps a list of view settings and an
''' Actief string, each setting holds column choices with widths, sorting, filters, grouping and
''' totals, and a table row carries values alongside texts.
''' </summary>
Public Class WeergaveKolomKeuze
  Public Property Sleutel As String = ""
  Public Property Breedte As Double
End Class

Public Class WeergaveInstelling
  Public Property Naam As String = ""
  Public Property Kolommen As List(Of WeergaveKolomKeuze) = New List(Of WeergaveKolomKeuze)
  Public Property Sorteer As String = ""
  Public Property Aflopend As Boolean
  Public Property Filters As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))
  Public Property Periode As String = "12m"
  Public Property Groeperen As String = ""
  Public Property Totalen As List(Of String) = New List(Of String)
  Public Property GroepenDicht As Boolean
End Class

Public Class WeergaveScherm
  Public Property Actief As String = ""
  Public Property Weergaven As List(Of WeergaveInstelling) = New List(Of WeergaveInstelling)
End Class

Public Class WeergaveTabelRij

  ''' <summary>
  ''' De Sleutel in deze rij.
  ''' </summary>
  Public Property Sleutel As String = ""

  ''' <summary>
  ''' Waarden and Teksten have no initializer, so they stay Nothing until set, unlike the string and
  ''' list properties here, which start empty.
  ''' </summary>
  Public Property Waarden As Object()

  Public Property Teksten As String()

  Public Property Soort As Integer

  Public Property Groep As String = ""

End Class
