Namespace Projecten
    ''' <summary>
    ''' KlantId and ProjectleiderId stay 0 until set, since Integer defaults to 0.
    ''' </summary>
    Public Class NieuwProject

#Region "Properties"

        ''' <summary>
        ''' Relatienummer van de klant
        ''' </summary>
        Public Property KlantId As Integer

        ''' <summary>
        ''' pRef1. Vrije zoektekst
        ''' </summary>
        Public Property Omschrijving As String = ""

        ''' <summary>
        ''' pAdres; adres, postcode/plaats, landcode
        ''' </summary>
        Public Property Werfadres As String = ""

        ''' <summary>
        ''' pRefTit. Vrije tekst
        ''' </summary>
        Public Property ReferentieKlant As String = ""

        ''' <summary>
        ''' pRefTaltenix. De uiteindelijke referentie, hoe het project genoteerd wordt in systemen. 
        ''' pRef
        ''' </summary>
        Public Property OnzeReferentie As String = ""

        ''' <summary>
        ''' Foreign key
        ''' </summary>
        Public Property ProjectleiderId As Integer

        ''' <summary>
        ''' Starts as a new ProjectBudget, so a fresh instance never has Nothing here and its Totaal
        ''' is 0.
        ''' </summary>
        Public Property Budget As New ProjectBudget()

#End Region

    End Class
End Namespace
