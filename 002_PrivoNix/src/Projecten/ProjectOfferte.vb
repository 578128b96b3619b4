Namespace Projecten
    ''' <summary>
    ''' Id is text, not a number. Datum and Soort are nullable.
    ''' </summary>
    Public Class ProjectOfferte

#Region "properties"

        Public Property Id As String = ""

        ''' <summary>
        ''' Onderwerp
        ''' </summary>
        Public Property Omschrijving As String = ""

        ''' <summary>
        ''' Offerte datum
        ''' </summary>
        Public Property Datum As Date?

        ''' <summary>
        ''' Totaal P&W
        ''' </summary>
        Public Property Bedrag As Double

        ''' <summary>
        ''' Vrijgegeven
        ''' </summary>
        Public Property Goedgekeurd As Boolean

        ''' <summary>
        ''' Arbeiderskosten, voorschotfacturen, etc
        ''' </summary>
        Public Property Soort As WerkSoort?

        ''' <summary>
        ''' Is deze offerte betrokken bij de vordering?
        ''' </summary>
        Public Property InVordering As Boolean

#End Region

    End Class

End Namespace
