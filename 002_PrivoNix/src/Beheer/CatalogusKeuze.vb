' Holds a catalogue option with its name and a supplier id.
Namespace Beheer

    Public Class CatalogusKeuze
        Public Property Id As Integer
        Public Property Naam As String = ""
        Public Property LeverancierId As Integer
        ''' <summary>
        ''' Text output shows only Naam, not Id or LeverancierId.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Naam
        End Function
    End Class

End Namespace
