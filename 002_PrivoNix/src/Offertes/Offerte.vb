Namespace Offertes

    Public Class Offerte

        ''' <summary>
        ''' Text properties start as empty strings, not Nothing, so a new quote can be read and
        ''' concatenated without null checks.
        ''' </summary>
        Public Property Id As String = ""
        Public Property KlantId As Integer
        Public Property Klant As String = ""
        Public Property KlantNummer As String = ""
        Public Property Adres As String = ""
        Public Property Omschrijving As String = ""
        Public Property ReferentieKlant As String = ""
        Public Property OnzeReferentie As String = ""
        Public Property ProjectId As String = ""

        ''' <summary>
        ''' Nothing means no date is set, which keeps an unset date distinct from any real date.
        ''' </summary>
        Public Property Datum As Date?

        Public Property GeldigTot As Date?
        Public Property Opvolgen As Date?

        ''' <summary>
        ''' StatusCode and the flags below default to 0 and False on a new quote.
        ''' </summary>
        Public Property StatusCode As Integer
        Public Property Goedgekeurd As Boolean
        Public Property Verstuurd As Boolean
        Public Property Vergrendeld As Boolean

        ''' <summary>
        ''' Korting op alle te berekenen verkoopprijzen
        ''' </summary>
        ''' <returns></returns>
        Public Property Klantkorting As Double

        ''' <summary>
        ''' De taal van de offerte:
        ''' 1 = Nederlands
        ''' 2 = Frans
        ''' 3 = Engels
        ''' </summary>
        ''' <returns></returns>
        Public Property Taal As Integer

        Public Property AangemaaktDoor As String = ""
        Public Property GewijzigdDoor As String = ""
        Public Property GewijzigdOp As Date?

        'Indien leeg: wijziging opslaan mogelijk, indien ingevuld: niet toegelaten
        Public Property InGebruikDoor As String = ""

        ''' <summary>
        ''' Bijgehouden totaal verkoopwaarde van de offerte
        ''' </summary>
        ''' <returns></returns>
        Public Property TotaalBewaard As Double
        ''' <summary>
        ''' Bijgehouden totale kost van de offerte
        ''' </summary>
        ''' <returns></returns>
        Public Property KostBewaard As Double

        ''' <summary>
        ''' Both lists are created with the instance and start empty, so lines can be added without
        ''' prior initialisation.
        ''' </summary>
        Public Property Lijnen As New List(Of OfferteLijn)
        Public Property Middelen As New List(Of ElementMiddel)

        ''' <summary>
        ''' Lijst van de te bewaren elementen
        ''' </summary>
        ''' <returns></returns>
        Property GewijzigdeElementen As New HashSet(Of Integer)

        Public Property StatusMemo As String = ""

        Public Property BeginTekst As String = ""
        Public Property EindTekst As String = ""

        Public Property BeginTekstBewaard As String = ""
        Public Property EindTekstBewaard As String = ""

        Public Property WordBegin As String = ""
        Public Property WordEind As String = ""

        Public Property VerkoopprijsToepassen As Boolean

        Public Property StandaardVerkoopprijs As Integer

        Public Property PrijstypeKlant As Boolean

        ''' <summary>
        ''' True: alle prijswijzigingen zijn vergrendeld.
        ''' False: prijswijzigingen van elementen die te maken
        ''' hebben met middelen of leveringen zijn toegelaten.
        ''' </summary>
        ''' <returns></returns>
        Public Property PrijsBlokkeren As Boolean

        Public Property FotosAfdrukken As Boolean

        ''' <summary>
        ''' Keys are compared ordinally and ignore case, so "Totaal" and "totaal" address the same
        ''' entry. Values are typed Object and must be cast when read.
        ''' </summary>
        Public Property Calculatie As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' False: geen berekeningen opnieuw uitvoeren.
        ''' </summary>
        ''' <returns></returns>
        Public Property CalculatieGewijzigd As Boolean

        Public Property Prijzen As String = ""

    End Class

End Namespace
