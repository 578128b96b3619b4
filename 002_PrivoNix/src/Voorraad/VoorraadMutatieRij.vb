Namespace Voorraad
    ''' <summary>
    ''' Een voorraadbeweging van een artikel, aangevuld met het artikel, zijn
    ''' type, code en omschrijving.
    ''' </summary>
    Public Class VoorraadMutatieRij
        Inherits VoorraadBeweging
        ''' <summary>Het artikel van de regel.</summary>
        Public Property ArtId As Integer
        ''' <summary>Het type van het artikel.</summary>
        Public Property ArtType As Integer
        ''' <summary>De code van het artikel.</summary>
        Public Property Code As String = ""
        ''' <summary>De omschrijving van het artikel.</summary>
        Public Property Omschrijving As String = ""

        ''' <summary>De totale waarde van de beweging: het aantal maal de
        ''' aankoopprijs. Wordt berekend, niet opgeslagen.</summary>
        Public ReadOnly Property Waarde As Double
            Get
                ' Computed on every read from the inherited Aantal and Aankoopprijs, so it follows
                ' changes to either. For example, 4 × 2.50 = 10. A negative quantity gives a
                ' negative value.
                Return Aantal * Aankoopprijs
            End Get
        End Property

    End Class

End Namespace
