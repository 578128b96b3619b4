Imports System.Globalization
Imports PrivoNix.Peppol
Imports PrivoNix.Relaties

Namespace Documenten
''' <summary>
''' Overzicht van alle openstaande (nog niet gefactureerde) bestelbons.
''' </summary>
Public Class LeveringsbonOverzicht

    Public Property OpenAantal As Integer
    Public Property OpenWaarde As Double
    Public Property OudAantal As Integer
    Public Property OudWaarde As Double
    Public Property OudsteOpen As Date?

    ''' <summary>
    ''' Open bestelbons met een onbetrouwbare datum, gescheiden van de rest.
    ''' </summary>
    Public Property VreemdeDatumAantal As Integer
    ''' <summary>
    ''' Aantal bons in de huidige maand.
    ''' </summary>
    Public Property DezeMaandAantal As Integer
    Public Property DezeMaandWaarde As Double
    Public Property VorigeMaandWaarde As Double
    Public Property Weken As New List(Of BonWeek)
    Public Property Klanten As New List(Of OpenKlant)
    Public Property Oudste As New List(Of LeveringsbonKort)

End Class

''' <summary>
''' Opbrengsten van leveringsbonnen, gegroepeerd per week.
''' </summary>
Public Class BonWeek

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Datum van de eerste dag van de week
    ''' </summary>
    Public Property Maandag As Date
    ''' <summary>
    ''' Opbrengsten van bonnen die geheel of gedeeltelijk gefactureerd zijn
    ''' </summary>
    Public Property Gefactureerd As Double

    ''' <summary>
    ''' Opbrengsten van open bonnen
    ''' </summary>
    Public Property Open As Double

    Public Property Aantal As Integer

End Class

''' <summary>
''' Overzicht van alle klanten met openstaande leveringsbonnen.
''' </summary>
Public Class OpenKlant

    Public Sub New()
        Klant = ""
    End Sub

    Public Property RelatieId As Integer

    Public Property Klant As String
    Public Property Aantal As Integer
    Public Property Waarde As Double
    Public Property Oudste As Date?

End Class

''' <summary>
''' Een map of submap in een document storage provider.
''' </summary>
Public Class Recordmap

    ''' <summary>
    ''' The strings start as "" so they are not Nothing after construction.
    ''' </summary>
    Public Sub New()
        Id = ""
        Hoofdmap = ""
        Pad = ""
        Waarom = ""
    End Sub

    Public Property Soort As Mapsoort
    Public Property Id As String
    Public Property Hoofdmap As String
    Public Property Pad As String
    Public Property Waarom As String
    Public Property Standaardmappen As New List(Of String)

End Class

''' <summary>
''' Mapinstellingen per tabel, die afwijken van het standaard formaat van de dossiermap.
''' </summary>
Public Class Mapinstellingen

    Public Sub New()
        Dossiers = ""
        Relaties = ""
        Projecten = ""
        Werkbonnen = ""
        Werknemers = ""
        Onderhoud = ""
        Materieel = ""
        Aankoopfacturen = ""
        DossierFormaat = ""
        RelatieFormaat = ""
        ProjectFormaat = ""
        WerknemerFormaat = ""
    End Sub

    Public Property Dossiers As String
    Public Property Relaties As String
    Public Property Projecten As String
    Public Property Werkbonnen As String
    Public Property Werknemers As String
    Public Property Onderhoud As String
    Public Property Materieel As String
    Public Property Aankoopfacturen As String
    Public Property DossierFormaat As String
    Public Property RelatieFormaat As String
    Public Property ProjectFormaat As String
    Public Property WerknemerFormaat As String
    Public Property DossierNaam As Dossiernaam
    Public Property OnderhoudNaamNummer As Boolean

End Class

''' <summary>
''' Bewaarbeleid voor een specifieke documentsoort.
''' </summary>
Public Class Bewaarregel

    Public Sub New()
        Sleutel = ""
        Titel = ""
        Submap = ""
    End Sub

    ''' <summary>
    ''' Unieke sleutel van de regel.
    ''' </summary>
    Public Property Sleutel As String

    ''' <summary>
    ''' Naam van het type in de gebruikersinterface.
    ''' </summary>
    Public Property Titel As String

    Public Property Plaats As Bewaarplaats

    ''' <summary>
    ''' Naam van de submap van de hoofdmap.
    ''' </summary>
    Public Property Submap As String

    Public Property Mogelijk As New List(Of Bewaarplaats)

End Class

''' <summary>
''' Talen waarin documenten worden afgedrukt en opgeslagen.
''' Values 1-4 komen overeen met de kolommen descr_l1/2/3/4.
''' </summary>
Public NotInheritable Class Documenttaal

    ''' <summary>
    ''' These constants must stay 1 to 4 without gaps. IsGeldig, Talen and every array lookup
    ''' through taal - 1 depend on that.
    ''' </summary>
    Public Const Nederlands As Integer = 1
    Public Const Frans As Integer = 2
    Public Const Engels As Integer = 3
    Public Const Duits As Integer = 4

    Private Shared ReadOnly Namen() As String = {"Nederlands", "Frans", "Engels", "Duits"}
    ''' <summary>
    ''' Namen, Kortingen and the arrays in Code and Cultuur are indexed by taal - 1, so their order
    ''' must follow the constants: NL, FR, EN, DE.
    ''' </summary>
    Private Shared ReadOnly Kortingen() As String = {"NL", "FR", "EN", "DE"}

    ''' <summary>
    ''' Private constructor to prevent instantiation.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Lijst van ondersteunde talen.
    ''' </summary>
    Public Shared Function Talen() As List(Of Keuze)
        ' Range takes a start and a count, so this yields 1 to 4 only because Nederlands is 1 and
        ' Duits is 4. If the constants were renumbered, the count would no longer match and
        ' Namen(i - 1) could go out of range.
        Return Enumerable.Range(Nederlands, Duits).Select(Function(i) New Keuze With {.Waarde = i, .Tekst = Namen(i - 1)}).ToList()
    End Function


    Public Shared Function IsGeldig(taal As Integer) As Boolean
        Return taal >= Nederlands AndAlso taal <= Duits
    End Function

    Public Shared Function OfNederlands(taal As Integer) As Integer
        If Not IsGeldig(taal) Then Return Nederlands
        Return taal
    End Function

    Public Shared Function Naam(taal As Integer) As String
        ' OfNederlands maps every invalid value to 1, which keeps the index within 0 to 3.
        Return Namen(OfNederlands(taal) - 1)
    End Function

    ''' <summary>
    ''' Twee-lettercode, bijvoorbeeld "NL".
    ''' </summary>
    Public Shared Function Afkorting(taal As Integer) As String
        Return Kortingen(OfNederlands(taal) - 1)
    End Function

    ''' <summary>
    ''' Kies documenttaal, valt terug op klanttaal bij ongeldige waarde.
    ''' </summary>
    Public Shared Function Kies(documentTaal As Integer, klantTaal As Integer) As Integer
        ' A valid document language wins. Otherwise the customer language is used, and if that is
        ' also invalid, Nederlands. For example, Kies(0, 2) gives 2 and Kies(0, 9) gives 1.
        Return If(IsGeldig(documentTaal), documentTaal, OfNederlands(klantTaal))
    End Function

    ''' <summary>
    ''' Naam van de DocumentenTekst-kolom, bijvoorbeeld "descr_l1".
    ''' </summary>
    Public Shared Function Kolom(taal As Integer) As String
        ' Invariant formatting keeps the digit ASCII, so the name is always descr_l1 to descr_l4.
        ' Invalid values give descr_l1.
        Return "descr_l" & OfNederlands(taal).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Taalcode, bijvoorbeeld: "nl", "fr", "en", "de".
    ''' </summary>
    Public Shared Function Code(taal As Integer) As String
        Return New String() {"nl", "fr", "en", "de"}(OfNederlands(taal) - 1)
    End Function

    Public Shared Function Cultuur(taal As Integer) As CultureInfo
        Return CultureInfo.GetCultureInfo(New String() {"nl-BE", "fr-BE", "en-GB", "de-BE"}(OfNederlands(taal) - 1))
    End Function

    ''' <summary>
    ''' Datum-string om af te drukken op documenten. Formaat dd/MM/yyyy, bij Duits punten als scheidingsteken: dd.MM.yyyy.
    ''' </summary>
    Public Shared Function Datum(d As Date, taal As Integer) As String
        ' With the invariant culture, "/" stays a literal slash instead of the current culture's
        ' date separator. Day 5 of month 3 prints as 05/03 or 05.03, followed by the four-digit
        ' year.
        Return d.ToString(If(OfNederlands(taal) = Duits, "dd.MM.yyyy", "dd/MM/yyyy"), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Vertaal een eenheid van taal <paramref name="vanTaal"/> naar <paramref name="naarTaal"/>.
    ''' Geeft de brontekst terug als er niets gevonden werd.
    ''' </summary>
    ''' <param name="eenheid">Eenheid in de brontaal</param>
    ''' <param name="vanTaal">Documenttaal (1-4) van de brontekst.</param>
    ''' <param name="naarTaal">Documenttaal (1-4) van het resultaat.</param>
    ''' <param name="tabel">Tabel met vertalingen van eenheden.</param>
    ''' <returns>Eenheid in documenttaal</returns>
    Public Shared Function VertaalEenheid(eenheid As String, vanTaal As Integer, naarTaal As Integer, tabel As IEnumerable(Of Eenheidvertaling)) As String
        Dim e As String = If(eenheid, "")
        Dim vertaalVan As Integer = OfNederlands(vanTaal)
        Dim vertaalNaar As Integer = OfNederlands(naarTaal)
        ' Blank input, identical source and target language, or a missing table all return the
        ' input unchanged and untrimmed.
        If e.Trim() = "" OrElse vertaalVan = vertaalNaar OrElse tabel Is Nothing Then Return e

        ' Sorting by Waarde means that when several rows share the same source text, the row with
        ' the lowest Waarde decides the translation.
        For Each v In tabel.OrderBy(Function(x) x.Waarde)
            ' The comparison trims both sides and ignores case, so " M2" matches "m2".
            If String.Equals(v.Tekst(vertaalVan).Trim(), e.Trim(), StringComparison.OrdinalIgnoreCase) Then
                Dim vertaling As String = v.Tekst(vertaalNaar).Trim()
                ' An empty target translation falls back to the original unit, so a partly filled
                ' row never blanks out a unit.
                Return If(vertaling = "", e, vertaling)
            End If

        Next v

        Return e
    End Function
End Class

''' <summary>
''' Vertaling van een eenheid in 4 talen.
''' </summary>
Public Class Eenheidvertaling

    Public Sub New()
        L1 = ""
        L2 = ""
        L3 = ""
        L4 = ""
    End Sub

    Public Property Waarde As Integer

    Public Property L1 As String

    Public Property L2 As String

    Public Property L3 As String

    Public Property L4 As String

    Public Function Tekst(taal As Integer) As String
        ' An invalid language reads L1. A property set to Nothing is returned as an empty string,
        ' so callers can call Trim directly.
        Select Case Documenttaal.OfNederlands(taal)
            Case Documenttaal.Frans
                Return If(L2, "")
            Case Documenttaal.Engels
                Return If(L3, "")
            Case Documenttaal.Duits
                Return If(L4, "")
            Case Else
                Return If(L1, "")
        End Select
    End Function

End Class

''' <summary>
''' Beknopte factuurgegevens voor weergave in een lijst.
''' </summary>
Public Class FactuurKort

    Public Sub New()
        Nummer = ""
        Soort = FactuurSoort.Factuur
        Klant = ""
        Referentie = ""
        PeppolId = ""
        PeppolStatus = ""
    End Sub

    Public Property Nummer As String
    Public Property Soort As FactuurSoort
    Public Property Datum As Date?
    Public Property Vervaldag As Date?
    Public Property Klant As String
    Public Property Referentie As String
    Public Property TotaalExcl As Double
    Public Property TotaalIncl As Double
    Public Property Betaald As Double
    ''' <summary>
    ''' Factuur is (volledig) betaald
    ''' </summary>
    Public Property IsBetaald As Boolean
    Public Property IsGeboekt As Boolean
    'peppol
    Public Property PeppolVerstuurd As Boolean
    Public Property PeppolId As String
    Public Property PeppolStatus As String
    Public ReadOnly Property Peppol As String
        Get
            ' Every state other than the three listed, including any added later, shows an empty
            ' string.
            Select Case PeppolRegels.Toestand(PeppolVerstuurd, PeppolId, PeppolStatus)
                Case PeppolToestand.Afgeleverd : Return "Afgeleverd"
                Case PeppolToestand.Onderweg : Return "Onderweg"
                Case PeppolToestand.Fout : Return "Peppol-fout"
                Case Else : Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Naam van de factuursoort
    ''' </summary>
    Public ReadOnly Property SoortNaam As String
        Get
            ' Every kind other than Creditnota is shown as Factuur.
            Return If(Soort = FactuurSoort.Creditnota, "Creditnota", "Factuur")
        End Get
    End Property
    Public ReadOnly Property Openstaand As Double
        Get
            ' A paid invoice always shows 0, even when Betaald differs from TotaalIncl. Otherwise
            ' the difference is returned, for example 121 incl minus 50 paid gives 71, and a credit
            ' note's with its sign (−71). An overpayment gives the opposite sign.
            Return If(IsBetaald, 0.0, If(Soort = FactuurSoort.Creditnota, -1, 1) * (TotaalIncl - Betaald))
        End Get
    End Property

    Public ReadOnly Property Toestand As String
        Get
            ' Paid takes precedence over overdue.
            If IsBetaald Then Return "Betaald"
            If Vervaldag.HasValue Then
                ' Only the date parts are compared, so an invoice due today is still Open. An
                ' invoice without a due date is never Vervallen.
                If Vervaldag.Value.Date < Date.Today Then Return "Vervallen"
            End If
            Return "Open"
        End Get
    End Property

End Class


End Namespace
