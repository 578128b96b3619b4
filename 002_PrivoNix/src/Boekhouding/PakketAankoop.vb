Namespace Boekhouding
    ''' <summary>
    ''' Een aankoopfactuur uit het boekhoudpakket, met zijn kerngegevens plus
    ''' toestand.
    ''' </summary>
    Public Class PakketAankoop
        Public Property ExternId As String = ""
        Public Property Leverancier As String = ""
        Public Property LeverancierBtw As String = ""
        Public Property LeverancierCode As String = ""
        Public Property LeverancierId As Integer
        Public Property Factuurnummer As String = ""
        Public Property Datum As Date?
        Public Property Vervaldatum As Date?
        Public Property Excl As Double
        Public Property Btw As Double
        Public Property Incl As Double
        Public Property IsCreditnota As Boolean
        Public Property Ogm As String = ""
        Public Property Omschrijving As String = ""
        Public Property Dagboek As String = ""
        Public Property Journaal As String = ""
        Public Property HeeftPdf As Boolean
        Public Property Bestelbon As String = ""
        ''' <summary>
        ''' Each instance gets its own empty dictionary, so entries added to one invoice never
        ''' appear on another.
        ''' </summary>
        Public Property Extra As New Dictionary(Of String, String)

        ''' <summary>
        ''' Journaal alone decides Toestand. An empty value, or Nothing, gives "Nieuw", and any
        ''' other text gives "In TALTENIX".
        ''' </summary>
        Public ReadOnly Property Toestand As String
            Get
                Return If(Journaal = "", "Nieuw", "In TALTENIX")
            End Get
        End Property
    End Class
End Namespace
