Namespace Relaties

#Region "Resultaat"

    ''' <summary>
    ''' Resultaat van een uitvoerende gebruikeraktie (die waarschijnlijk toch dat er ook nog andere
    ''' gebruikers-aktie aktie volgt, vandaar de naam).
    ''' </summary>
    Public Class DetailResultaat

        ''' <summary>
        ''' Nummer van het overeenkomstige uitgevoerde detail
        ''' </summary>
        Public Property Volgnr As Integer

        ''' <summary>
        ''' Omschrijving van de fout die zich voorgedaan heeft (lege tekst als alles goed is)
        ''' </summary>
        Public Property Fout As String = ""

        ''' <summary>
        ''' Indien True, dan moet de user interface eerst nog om info (documenten) verzoeken alvorens
        ''' in te vallen op de gebruikers-aktie
        ''' </summary>
        Public Property VraagDocumenten As Boolean

        ''' <summary>
        ''' Aantal documenten die beschikbaar zijn om een bepaalde actie uit te voeren
        ''' </summary>
        Public Property AantalDocumenten As Integer

        ''' <summary>
        ''' Een foutmelding aan de gebruiker - die kan gebruikt worden als title voor een tooltip
        ''' </summary>
        Public Property Melding As String = ""

    End Class

#End Region

#Region "Leveringsadres"

    ''' <summary>
    ''' Every string starts as "" and Land and Taal as 1, so a new address has no Nothing text
    ''' fields.
    ''' </summary>
    Public Class Leveringsadres
        Public Property RelatieId As Integer
        Public Property Volgnr As Integer
        Public Property Naam As String = ""
        Public Property Titel As String = ""
        Public Property Straat As String = ""
        Public Property Extra As String = ""
        Public Property Postcode As String = ""
        Public Property Gemeente As String = ""
        Public Property Land As Integer = 1
        ''' <summary>
        ''' Nullable, so an unknown distance stays Nothing and is not confused with 0.
        ''' </summary>
        Public Property Afstand As Double?
        Public Property Telefoon As String = ""
        Public Property Email As String = ""
        Public Property Taal As Integer = 1
        Public Property Opmerking As String = ""
        Public Property IsStandaard As Boolean
        ''' <summary>
        ''' A new address starts active; IsStandaard and Geblokkeerd start False.
        ''' </summary>
        Public Property IsActief As Boolean = True
        Public Property Geblokkeerd As Boolean
        Public Property GewijzigdOp As DateTime?

        ''' <summary>
        ''' Aantal documenten waarop het leveringsadres gebruikt is
        ''' </summary>
        Public Property AantalDocumenten As Integer

        ''' <summary>
        ''' Retourneer de adresregel
        ''' </summary>
        Public ReadOnly Property Adresregel As String
            Get
                ' Postcode and Gemeente are joined by a space and trimmed, then empty parts are
                ' dropped. Example: Straat "Kerkstraat 1", Postcode "", Gemeente "Gent" gives
                ' "Kerkstraat 1, Gent"; all three empty gives "".
                Return String.Join(", ", {Straat, (Postcode & " " & Gemeente).Trim}.Where(Function(s) s <> ""))
            End Get
        End Property

    End Class

#End Region

#Region "Documenten"

    ''' <summary>
    ''' Eenvoudig object om documenten voor een relatie of leveranciers te bewaren
    ''' </summary>
    Public Class Relatiedocument

        ''' <summary>
        ''' Soort kan Factuur, Credit, Betaling zijn
        ''' </summary>
        Public Property Soort As String = ""

        ''' <summary>
        ''' Rol kan Klant of Leverancier zijn
        ''' </summary>
        Public Property Rol As String = ""

        ''' <summary>
        ''' Nummer zoals bvb. verkoopfactuur, creditfactuur
        ''' </summary>
        Public Property Nummer As String = ""

        ''' <summary>
        ''' Primary key van het document in de database
        ''' </summary>
        Public Property Sleutel As String = ""

        ''' <summary>
        ''' Nullable: a document without a date keeps Nothing rather than a default Date.
        ''' </summary>
        Public Property Datum As Date?

        Public Property Omschrijving As String = ""

        ''' <summary>
        ''' Project waarvoor het document uitgeschreven werd (al dan niet leeg)
        ''' </summary>
        Public Property ProjectId As String = ""

        Public Property Bedrag As Double

        ''' <summary>
        ''' Openstaand gedeelte van het bedrag
        ''' </summary>
        Public Property Open As Double

        ''' <summary>
        ''' Status van het document
        ''' </summary>
        Public Property Status As String = ""

        Public Property Toestand As String = ""

        ''' <summary>
        ''' SoortTekst and RolTekst are computed on every read, so they follow later changes to
        ''' Soort and Rol. Soort is a plain string, not a RelatieDocumentSoort value.
        ''' </summary>
        Public ReadOnly Property SoortTekst As String
            Get
                Return VertaalFuncties.Vt(Soort, "soort")
            End Get
        End Property

        Public ReadOnly Property RolTekst As String
            Get
                Return VertaalFuncties.Vt(Rol)
            End Get
        End Property

    End Class

#End Region

#Region "Keuzes"

    Public Class Keuze
        Public Property Waarde As Integer
        Public Property Tekst As String = ""
        Public Property Code As String = ""

        ''' <summary>
        ''' Returning Tekst makes list controls that show Keuze objects directly display the text;
        ''' Waarde and Code stay hidden.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Tekst
        End Function
    End Class

#End Region

    ''' <summary>
    ''' Sales and purchase figures share this one object; amounts start at 0 and DagenTotBetaling at
    ''' Nothing.
    ''' </summary>
    Public Class Relatieoverzicht

        ''' <summary>
        ''' Omzet (activiteit) in dit jaar
        ''' </summary>
        Public Property OmzetJaar As Double

        ''' <summary>
        ''' Omzet (activiteit) in vorig jaar
        ''' </summary>
        Public Property OmzetVorigJaar As Double

        ''' <summary>
        ''' Openstaand bedrag
        ''' </summary>
        Public Property Openstaand As Double

        ''' <summary>
        ''' Vervallen bedrag
        ''' </summary>
        Public Property Vervallen As Double

        ''' <summary>
        ''' Lopende offertes voor deze klant, geschat bedrag ervan
        ''' </summary>
        Public Property LopendeOffertes As Double

        ''' <summary>
        ''' Count that goes with the LopendeOffertes amount; the amount alone does not show how many
        ''' there are.
        ''' </summary>
        Public Property LopendeOffertesAantal As Integer

        ''' <summary>
        ''' Nog te factureren bedrag (via goedgekeurde
        ''' verkoopprojectvoorstellen)
        ''' </summary>
        Public Property NogTeFactureren As Double

        ''' <summary>
        ''' Aankoopactiviteit in dit jaar
        ''' </summary>
        Public Property AankoopJaar As Double

        ''' <summary>
        ''' Nog te ontvangen leveringen van leverancier (via
        ''' goedgekeurde bestellingen)
        ''' </summary>
        Public Property NogTeOntvangen As Double

        ''' <summary>
        ''' Nog te betalen bedrag (aankoopfacturen)
        ''' </summary>
        Public Property TeBetalen As Double

        ''' <summary>
        ''' Indien True: we houden bij hoeveel tijd nodig is om aankoopfacturen te betalen
        ''' </summary>
        Public Property BetalingLeveranciersBijgehouden As Boolean

        ''' <summary>
        ''' Indien True: we houden bij hoeveel tijd de klant nodig heeft om verkoopfacturen te betalen
        ''' </summary>
        Public Property BetalingKlantenBijgehouden As Boolean

        ''' <summary>
        ''' Samengetrokken gemiddelde aantal werkdagen tussen factuurdatum en betaling
        ''' </summary>
        Public Property DagenTotBetaling As Double?

        ''' <summary>
        ''' Aantal facturen betaald sinds de laatste berekening
        ''' </summary>
        Public Property BetaaldeFacturen As Integer

        ''' <summary>
        ''' Starts as an empty list, so it is never Nothing on a new instance. In is bracketed
        ''' because it is a Visual Basic keyword; each entry pairs a Maand date with In and Uit
        ''' amounts.
        ''' </summary>
        Public Property Maanden As New List(Of (Maand As Date, [In] As Double, Uit As Double))

    End Class

    ''' <summary>
    ''' The role flags are independent booleans, so one relation can be customer, supplier and
    ''' transporter at once; none of them excludes another.
    ''' </summary>
    Public Class RelatieFiche
        Public Property Id As Integer
        Public Property Naam As String = ""
        Public Property Titel As String = ""

        ''' <summary>
        ''' Indien True: is een klant
        ''' </summary>
        Public Property IsKlant As Boolean

        ''' <summary>
        ''' Indien True: is een leverancier
        ''' </summary>
        Public Property IsLeverancier As Boolean

        ''' <summary>
        ''' Indien True: is een onderaannemer
        ''' </summary>
        Public Property IsOnderaannemer As Boolean

        ''' <summary>
        ''' Indien True: is een andere relatie dan een klant of leverancier of transporteur
        ''' </summary>
        Public Property IsAndere As Boolean

        ''' <summary>
        ''' Indien True: is een transporteur
        ''' </summary>
        Public Property IsTransporteur As Boolean

        ''' <summary>
        ''' Both numbers are strings, so leading zeros and letters are kept as entered.
        ''' </summary>
        Public Property Klantnummer As String = ""
        Public Property Leveranciersnummer As String = ""
        Public Property Straat As String = ""
        Public Property Postcode As String = ""
        Public Property Gemeente As String = ""
        ''' <summary>
        ''' Land and Taal default to 1, the same as in Leveringsadres.
        ''' </summary>
        Public Property Land As Integer = 1
        Public Property Afstand As Double?
        Public Property Telefoon1 As String = ""
        Public Property Telefoon2 As String = ""
        Public Property Gsm As String = ""
        Public Property Email As String = ""
        Public Property Website As String = ""
        Public Property BtwType As Integer
        Public Property Btw As String = ""
        Public Property BtwCode As Integer
        Public Property Taal As Integer = 1
        Public Property BetalingstermijnKlant As Integer
        Public Property BetalingstermijnLeverancier As Integer

        ''' <summary>
        ''' Indien True, dan aan de kant gezet als niet meer geïnteresseerd
        ''' </summary>
        Public Property Gearchiveerd As Boolean

        ''' <summary>
        ''' Indien True, dan ingevoerd, maar nog NIET naar eigen onderneming gefactureerd mogen worden
        ''' </summary>
        Public Property Geblokkeerd As Boolean

        ''' <summary>
        ''' These audit fields stay Nothing or "" until they are filled in.
        ''' </summary>
        Public Property GewijzigdOp As DateTime?

        Public Property GewijzigdDoor As String = ""

        Public Property AangemaaktOp As DateTime?

        Public Property AangemaaktDoor As String = ""

    End Class

End Namespace
