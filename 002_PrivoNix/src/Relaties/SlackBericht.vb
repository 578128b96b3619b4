Namespace Relaties
    ''' <summary>Een Slack-bericht dat wordt opgehaald via <c>conversations.history</c> (Feature 9).
    '''  We kiezen alleen de velden die gebruiker sturend zijn.</summary>
    Public Class SlackBericht
        Public Property Tijd As DateTime
        Public Property Wie As String = ""
        Public Property Tekst As String = ""
        Public Property Antwoorden As Integer
    End Class

    Public Class SlackBerichten
        ''' <summary>
        ''' The list starts empty rather than Nothing, so callers can enumerate it without a check.
        ''' </summary>
        Public Property Berichten As New List(Of SlackBericht)
        Public Property Melding As String = ""
    End Class

    ''' <summary>Slack-gebeurtenissen waarvoor een bedrijf een waarschuwing
    '''  kan aanzetten (Feature 9). De string-tags landen in
    '''  <c>Bedrijf.SlackGebeurtenissen</c> als kommalijst.</summary>
    Public NotInheritable Class SlackGebeurtenis
        ''' <summary>
        ''' These tag values are stored as text in a comma-separated list. They must not contain
        ''' commas, and changing one leaves existing selections that no longer match any tag.
        ''' </summary>
        Public Const WerkbonNieuw As String = "WerkbonNieuw"
        Public Const WerkbonOnderhoud As String = "WerkbonOnderhoud"
        Public Const OnderhoudGefactureerd As String = "OnderhoudGefactureerd"
        Public Const FactuurVerstuurd As String = "FactuurVerstuurd"

        ''' <summary>Gebeurtenis-tag met weergave-omschrijving (volgorde is de
        '''  volgorde waarin ze op de instellingen-pagina verschijnen).</summary>
        Public Shared ReadOnly Property Alle As IReadOnlyList(Of (Tag As String, Omschrijving As String)) = {
            (WerkbonNieuw, "Nieuwe werkbon"),
            (WerkbonOnderhoud, "Werkbon gemaakt uit een onderhoudsbeurt"),
            (OnderhoudGefactureerd, "Onderhoudsfacturen gemaakt"),
            (FactuurVerstuurd, "Factuur verstuurd (e-mail of Peppol)")
        }

        ''' <summary>
        ''' The private constructor prevents instances; the class only carries constants and the
        ''' Alle list.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class

    ''' <summary>
    '''  Bestemming voor een Slack-waarschuwing (Feature 9-B).
    ''' </summary>
    Public NotInheritable Class SlackBestemming
        ''' <summary>We versturen de tekst over HTTPS naar de
        ''' <c>SlackWebhookUrl</c> van het bedrijf. Geen bot, geen
        ''' <c>chat:write</c>-scope, geen ledenselector: de webhook wordt
        ''' in Slack zelf gekoppeld aan één kanaal en de beheerder kiest in
        ''' de Taltenix-instellingen welke gebeurtenis er welke tekst krijgt.</summary>
        Public Const Webhook As String = "webhook"

        ''' <summary>
        ''' The private constructor prevents instances; the class only carries constants.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class

End Namespace
