Namespace Documenten

    ''' <summary>Een openstaande factuur of kredietnota.</summary>
    Public Class OpenFactuur

        ''' <summary>Factuurnummer.</summary>
        Public Property Nummer As String = ""

        ''' <summary>Soort factuur.</summary>
        Public Property Soort As FactuurSoort = FactuurSoort.Factuur

        Public Property RelatieId As Integer

        Public Property Klant As String = ""

        Public Property Datum As Date

        Public Property Ogm As String = ""

        ''' <summary>
        ''' The open amount is a Double, like CodaBeweging.Bedrag, so comparing the two needs a
        ''' tolerance.
        ''' </summary>
        Public Property Open As Double

        ''' <summary>Rekeningnummers (IBAN) ter identificatie van de betaling.</summary>
        Public Property Ibans As New List(Of String)

    End Class

    ''' <summary>Een voorstel om een CODA-beweging te koppelen aan facturen.</summary>
    Public Class CodaVoorstel

        ''' <summary>
        ''' This property has no default, so it stays Nothing until a movement is assigned.
        ''' </summary>
        Public Property Beweging As CodaBeweging

        ''' <summary>
        ''' It starts at Geen, so a new proposal claims no certainty.
        ''' </summary>
        Public Property Zekerheid As CodaZekerheid = CodaZekerheid.Geen

        Public Property Uitleg As String = ""

        ''' <summary>Relatie voor wie deze facturen bestemd zijn.</summary>
        Public Property RelatieId As Integer

        Public Property Klant As String = ""

        ''' <summary>Facturen te vereffenen met de gekoppelde banktransactie.</summary>
        Public Property Facturen As New List(Of (Nummer As String, Soort As FactuurSoort, Bedrag As Double))

    End Class


End Namespace
