' Models a delivery note as a Verkoopdocument with its own status flags, plus a separate class
' holding the option lists of statuses, VAT codes and carriers.
Namespace Documenten

    Public Class Leveringsbon
        Inherits Verkoopdocument

        Public Property IsAfgewerkt As Boolean
        Public Property IsGeannuleerd As Boolean
        Public Property IsDoorgeboekt As Boolean
        Public Property IsTerugname As Boolean
        Public Property TerugnameKosten As Integer
        Public Property TransporteurId As Integer
        Public Property HeeftBoekingen As Boolean

        ''' <summary>Reden waarom de leveringsbon niet meer gewijzigd mag worden, leeg indien wijzigbaar</summary>
        Public Overrides ReadOnly Property Vergrendeld As String
            Get
                ' Only IsDoorgeboekt locks the note. Completed, cancelled or return notes still
                ' report an empty string and so count as modifiable.
                If Not IsDoorgeboekt Then Return ""
                Return "gefactureerd: niet meer te wijzigen"
            End Get
        End Property

    End Class

    Public Class LeveringsbonKeuzelijsten
        Public Property Statussen As New List(Of PrivoNix.Relaties.Keuze)
        Public Property BtwCodes As New List(Of BtwCode)
        Public Property Transporteurs As New List(Of PrivoNix.Relaties.Keuze)
    End Class

End Namespace
