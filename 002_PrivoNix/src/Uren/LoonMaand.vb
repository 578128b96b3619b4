Namespace Uren

  Public Class LoonControle

    ''' <summary>
    ''' A new check counts as a warning unless this is set to False.
    ''' </summary>
    Public Property Waarschuwing As Boolean = True
    Public Property Tekst As String = ""
    Public Property MedewerkerId As Integer

  End Class

  Public Class LoonMaandStand

    ''' <summary>True als de maand vergrendeld is — geen wijzigingen meer toegestaan.</summary>
    Public Property Vergrendeld As Boolean

    ''' <summary>Tijdstip van de laatste export. Null als er nog niet geëxporteerd is.</summary>
    Public Property ExportOp As DateTime?

    Public Property ExportDoor As String = ""

    ''' <summary>Bestandsnaam van de laatste export.</summary>
    Public Property Bestand As String = ""

    Public Property Uren As Double

    Public Property Lijnen As Integer

    ''' <summary>
    ''' Tijdstip van de laatste ontgrendeling.
    ''' </summary>
    Public Property OntgrendeldOp As DateTime?

    Public Property OntgrendeldDoor As String = ""
    Public Property Reden As String = ""

  End Class

  Public Class LoonMaand

    Public Property Jaar As Integer
    Public Property Maand As Integer
    Public Property Regels As New List(Of LoonRegel)
    Public Property Controles As New List(Of LoonControle)
    Public Property Stand As New LoonMaandStand

    ''' <summary>
    ''' Hoe vaak deze maand is gewijzigd nadat de vorige export is gedaan.
    ''' </summary>
    Public Property GewijzigdNaExport As Integer

    ''' <summary>Beschikbare looncodes voor de links.</summary>
    Public Property Looncodes As New List(Of Looncode)

    ''' <summary>Naam van de looncode op id, met fallback voor onbekende of 0-waarde.</summary>
    Public Function LooncodeNaam(id As Integer) As String
      ' Id 0 means no pay code and is answered before the lookup, even if the list holds an entry
      ' with id 0.
      If id = 0 Then Return "Zonder looncode"
      ' With duplicate ids, the first match in the list wins.
      Dim lc = Looncodes.FirstOrDefault(Function(x) x.Id = id)
      ' An unknown id still yields a name, e.g. id 7 gives "Looncode 7".
      Return If(lc Is Nothing, $"Looncode {id}", lc.Naam)
    End Function

  End Class

End Namespace
