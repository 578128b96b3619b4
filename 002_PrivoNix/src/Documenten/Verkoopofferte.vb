Imports PrivoNix.Documenten

Namespace Documenten

    Public Class Verkoopofferte
        Inherits Verkoopdocument
        ''' <summary>
        ''' Geldigheidsdatum: tot dan kan de offerte aanvaard worden.
        ''' </summary>
        Public Property GeldigTot As Date?

        ''' <summary>
        ''' 'Afgewerkt' zet, naast de status in Breyta, ook het lokale
        ''' verkoopvoorstel-veld. Zo geldt hij als `true` (en wordt hij niet
        ''' opnieuw overgenomen) ook als de vlag in Breyta alsnog wegvalt.
        ''' </summary>
        Public Property IsAfgewerkt As Boolean

        Public Property IsOmgezet As Boolean

        ''' <summary>
        ''' Volledig omgezet in (een) verkoop: de offerte is niet meer te wijzigen.
        ''' </summary>
        Public Property IsVolledigOmgezet As Boolean

        ''' <summary>
        ''' An empty string means the quote is not locked. Only a full conversion locks it;
        ''' IsOmgezet on its own does not.
        ''' </summary>
        Public Overrides ReadOnly Property Vergrendeld As String
            Get
                If Not IsVolledigOmgezet Then Return ""
                Return "volledig omgezet: niet meer te wijzigen"
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A compact list row. Toestand is derived from the flags and GeldigTot, never from the Status
    ''' text.
    ''' </summary>
    Public Class VerkoopofferteKort
        Public Property Nummer As String = ""
        Public Property Datum As Date?
        Public Property GeldigTot As Date?
        Public Property Klant As String = ""
        Public Property Referentie As String = ""
        Public Property Status As String = ""
        Public Property TotaalIncl As Double
        Public Property IsAfgewerkt As Boolean
        Public Property IsOmgezet As Boolean

        ''' <summary>
        ''' De status van de offerte.
        ''' </summary>
        Public ReadOnly Property Toestand As String
            Get
                ' The order of checks sets precedence. A converted quote shows "Omgezet" even when
                ' it is also finished or past its date. A finished quote never shows "Vervallen".
                If IsOmgezet Then Return "Omgezet"
                If IsAfgewerkt Then Return "Afgewerkt"
                ' Only the dates are compared, so a quote valid until today stays "Open" all day.
                ' It becomes "Vervallen" the next day. Without a GeldigTot it never expires.
                If GeldigTot.HasValue AndAlso GeldigTot.Value.Date < Date.Today Then Return "Vervallen"
                Return "Open"
            End Get
        End Property
    End Class


    ''' <summary>
    ''' Overzicht van het offertebeheer.
    ''' </summary>
    Public Class OfferteOverzicht
        ''' <summary>
        ''' Aantal en waarde van actuele (nog geldige) offertes.
        ''' </summary>
        Public Property OpenAantal As Integer
        Public Property OpenWaarde As Double

        ''' <summary>
        ''' Aantal en waarde van actuele offertes ingegeven/gewijzigd in de lopende maand.
        ''' </summary>
        Public Property DezeMaandAantal As Integer
        Public Property DezeMaandWaarde As Double

        ''' <summary>
        ''' Procentueel aandeel van offerte waarde vs. verkoopwaarde.
        ''' </summary>
        Public Property OmgezetPct As Double

        ' (maand, waarde, omgezet) laatste 12 maanden
        Public Property Maanden As New List(Of (Date, Double, Double))
        ' (klant, aantal, waarde)
        Public Property Klanten As New List(Of (String, Integer, Double))
    End Class

End Namespace
