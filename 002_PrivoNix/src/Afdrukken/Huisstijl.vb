Namespace Afdrukken
Public Class Huisstijl

    ' --- Vormgeving: logo, lettertype, kleur -------------------------------------
    Public Property Gebruiken As Boolean

    ' Logo in de huisstijl zelf.
    Public Property Logo As Byte()
    Public Property LogoPositie As String = "links"
    Public Property LogoHoogte As Integer = 22

    Public Property Kleur As String = "#1F4E79"
    Public Property Lettertype As String = "Segoe UI"
    Public Property Lettergrootte As Double = 9.5

    ' --- Welke kolommen verschijnen op factuur / offerte / order ----------------
    Public Property KolomArtikel As Boolean = True
    Public Property KolomEenheid As Boolean = True
    Public Property KolomEenheidsprijs As Boolean = True
    Public Property KolomKorting As Boolean = False
    Public Property KolomBtw As Boolean = True

    ' Of de betaalinstructie / QR verschijnt
    Public Property Betaalcode As Boolean = True

    ' Bedrijfsgegevens: naam, adres, contactgegevens van het bedrijf in de
    ' briefkop. Uitschakelen als op briefpapier wordt afgedrukt dat die al bevat.
    Public Property Bedrijfsgegevens As Boolean = True

    ' --- Vaste teksten -----------------------------------------------------------
    ' Drie stuks: aanhef, slottekst en voettekst, in het Nederlands (taal 1).
    Public Property Aanhef As String = ""
    Public Property Slottekst As String = ""
    Public Property Voettekst As String = ""

    ' Vertalingen in de vreemde talen (taal 2–4).
    '
    ' Sleutel is "naam.taal", bijvoorbeeld "aanhef.fr" of "voettekst.de". Taal 1
    ' (NL) leeft in de eigenschappen hierboven, zodat Nederlands onveranderd blijft.
    Public Property Vertalingen As Dictionary(Of String, String)

    ''' <summary>
    ''' These are the text names that Tekst, ZetTekst and TekstVoorDocument recognise.
    ''' </summary>
    Public Shared ReadOnly Property Teksten As IReadOnlyList(Of String) =
        {"aanhef", "slottekst", "voettekst"}

    Private Shared Function Sleutel(naam As String, taal As Integer) As String
        ' The language is clamped to 1 to 4, then used as a zero-based index. For example,
        ' ("Aanhef", 3) gives "aanhef.en" and language 9 gives ".de". The lower-casing keeps keys
        ' matching whatever case the caller passes.
        Return naam.ToLowerInvariant() & "." &
               New String() {"nl", "fr", "en", "de"}(Math.Max(1, Math.Min(4, taal)) - 1)
    End Function

    ' Leest een vaste tekst in de opgegeven taal. Taal 1 leest de eigenschap, de
    ' vreemde talen maken een dictionaryopzoeking. Een vreemde taal die nog
    ' niets vertaald heeft, geeft de lege tekst terug: het valt aan de aanroeper
    ' om dan terug te vallen op de Nederlandse (zie TekstVoorDocument).
    Public Function Tekst(naam As String, taal As Integer) As String
        ' Any language outside 2 to 4, including 0, negatives and 5 or more, reads the Dutch
        ' properties. Tekst, ZetTekst and TitelIn all follow this rule.
        If taal < 2 OrElse taal > 4 Then
            Select Case naam.ToLowerInvariant()
                Case "aanhef" : Return If(Aanhef, "")
                Case "slottekst" : Return If(Slottekst, "")
                ' Any name other than aanhef or slottekst, unknown names included, maps to
                ' Voettekst. Reading and writing must keep this same mapping.
                Case Else : Return If(Voettekst, "")
            End Select
        End If
        Dim antwoord As String = Nothing
        ' Vertalingen stays Nothing until the first translation is written, so a missing
        ' dictionary reads as untranslated.
        If Vertalingen IsNot Nothing AndAlso Vertalingen.TryGetValue(Sleutel(naam, taal), antwoord) Then
            Return If(antwoord, "")
        End If
        Return ""
    End Function

    ' Schrijft een vaste tekst in de opgegeven taal. Een lege tekst wist de
    ' sleutel uit de dictionary, in plaats van een lege waarde op te slaan.
    Public Sub ZetTekst(naam As String, taal As Integer, waarde As String)
        ' Nothing is stored as the empty string, so Tekst never has to guard a null on the Dutch
        ' side.
        Dim w As String = If(waarde, "")
        If taal < 2 OrElse taal > 4 Then
            Select Case naam.ToLowerInvariant()
                Case "aanhef" : Aanhef = w
                Case "slottekst" : Slottekst = w
                Case Else : Voettekst = w
            End Select
            Return
        End If
        If Vertalingen Is Nothing Then Vertalingen = New Dictionary(Of String, String)()
        ' Whitespace-only input also removes the key, so a blank translation is never stored. The
        ' Dutch side, by contrast, stores the value as given.
        If w.Trim() = "" Then
            Vertalingen.Remove(Sleutel(naam, taal))
        Else
            Vertalingen(Sleutel(naam, taal)) = w
        End If
    End Sub

    ' De tekst zoals hij op een document in de opgegeven taal gedrukt wordt:
    ' een vertaling die ontbreekt of nog leeg is, valt terug op de Nederlandse
    ' tekst.
    Public Function TekstVoorDocument(naam As String, taal As Integer) As String
        Dim vertaling As String = Tekst(naam, taal)
        ' A whitespace-only translation counts as missing too, and falls back to the Dutch
        ' property.
        If vertaling.Trim() = "" Then Return Tekst(naam, 1)
        Return vertaling
    End Function

    ' --- Sjabloon ----------------------------------------------------------------
    Public Property Sjabloon As String = ""

    ' Ontwerp: de sleutel van de uitstraling van het document (zie Ontwerpen).
    Public Property Ontwerp As String = "modern"

    ' Briefpapier als achtergrondafbeelding, met een instelbare vrije ruimte
    ' langs boven- en onderkant.
    Public Property Briefpapier As Byte()
    Public Property BriefpapierBoven As Integer = 40
    Public Property BriefpapierOnder As Integer = 25

    ' Welke velden op de kop van factuur en offerte verschijnen.
    Public Property Kopvelden As List(Of String)

    ' De kolommen van de inhoudstabel, met breedte en titels in de vier talen.
    Public Property Kolommen As List(Of LayoutKolom)

    ' Welke onderdelen het document zichtbaar maken. Leeg (Nothing) betekent
    ' niet ingesteld.
    Public Property Totalen As Boolean?
    Public Property BtwTabel As Boolean?
    Public Property Handtekening As Boolean?
    Public Property Uren As Boolean?

    ' Marge op de PDF, per zijde.
    Public Property MargeBoven As Integer
    Public Property MargeRechts As Integer
    Public Property MargeOnder As Integer
    Public Property MargeLinks As Integer

    ' Per-bedrijf afwijkingen van deze hoofdlayout.
    Public Property PerBedrijf As List(Of LayoutBedrijf)

    ''' <summary>
    ''' Ontwerp holds one of these keys; the default "modern" is the first.
    ''' </summary>
    Public Shared ReadOnly Property Ontwerpen As IReadOnlyList(Of (Sleutel As String, Naam As String, Uitleg As String)) =
        {
            ("modern", "Modern", "Gekleurde kolomkoppen en totaal, veel witruimte."),
            ("klassiek", "Klassiek", "Gecentreerde hoofding, tabel met lijnen, ingekaderde totalen."),
            ("compact", "Compact", "Kleiner en dichter op elkaar: veel lijnen op één pagina."),
            ("briefpapier", "Op briefpapier",
             "Je eigen briefpapier (een afbeelding van een A4) als achtergrond; de hoofding komt van het briefpapier.")
        }

    ' Maakt een diepe kopie, voor een conceptbewerking die (nog) niet is
    ' opgeslagen.
    Public Function Kopie() As Huisstijl
        ' MemberwiseClone shares every reference field with the original. Arrays, lists and the
        ' dictionary are replaced below so that editing the draft cannot change the saved layout.
        ' Shared strings are immutable and need no copy.
        Dim k = DirectCast(MemberwiseClone(), Huisstijl)
        If Logo IsNot Nothing Then k.Logo = DirectCast(Logo.Clone(), Byte())
        If Briefpapier IsNot Nothing Then k.Briefpapier = DirectCast(Briefpapier.Clone(), Byte())
        If Kopvelden IsNot Nothing Then k.Kopvelden = New List(Of String)(Kopvelden)
        ' Each column is copied, not just the list. Otherwise editing a title in the draft would
        ' also change the original column.
        If Kolommen IsNot Nothing Then k.Kolommen = Kolommen.Select(Function(x) x.Kopie()).ToList()
        If PerBedrijf IsNot Nothing Then k.PerBedrijf = PerBedrijf.Select(Function(x) x.Kopie()).ToList()
        ' This copies the entries into a new dictionary. Adding or removing a translation in the
        ' draft leaves the original untouched.
        If Vertalingen IsNot Nothing Then k.Vertalingen = New Dictionary(Of String, String)(Vertalingen)
        Return k
    End Function

End Class

' Een voorbeeld van een lay-out: afbeelding, PDF-pad en eventuele foutmelding.
Public Class LayoutVoorbeeld
    Public Property Png As String = ""
    Public Property Pdf As String = ""
    Public Property Fout As String = ""
End Class

' Een document om een voorbeeld van te maken; Tekst is wat de keuzelijst toont.
Public Class LayoutDocumentKeuze
    Public Property Nummer As String = ""
    Public Property Tekst As String = ""

    Public Overrides Function ToString() As String
        Return Tekst
    End Function
End Class

Public Class LayoutVeld
    Public Property Groep As String = ""
    Public Property Code As String = ""
    Public Property Uitleg As String = ""
    Public Property Voorbeeld As String = ""

    Public Sub New()
    End Sub

    ''' <summary>Een veld van het model met zijn waarde als voorbeeld; waar/onwaar als "waar"/"niet waar".</summary>
    Public Sub New(groep As String, code As String, voorbeeld As Object)
        Me.Groep = groep
        Me.Code = code
        Me.Voorbeeld = If(TypeOf voorbeeld Is Boolean, If(CBool(voorbeeld), "waar", "niet waar"), Convert.ToString(voorbeeld, Globalization.CultureInfo.InvariantCulture))
    End Sub
End Class

Public Class LayoutVersie
    Public Property Id As Integer
    Public Property Op As DateTime
    Public Property Door As String = ""
    Public Property Samenvatting As String = ""
End Class

' Een kolom van de inhoudstabel van factuur, offerte en order. Sleutel is de
' sleutel van de kolom; de titels staan in de vier talen.
Public Class LayoutKolom
    Public Property Sleutel As String = ""
    Public Property Breedte As Double
    Public Property Titel As String = ""
    Public Property TitelFr As String = ""
    Public Property TitelEn As String = ""
    Public Property TitelDe As String = ""

    ' Kiest de titel in de opgegeven taal; een onvertaalde titel geeft de lege
    ' tekst terug.
    Public Function TitelIn(taal As Integer) As String
        ' Unlike TekstVoorDocument, there is no fallback here. An empty French, English or German
        ' title comes back empty.
        Select Case taal
            Case 2 : Return If(TitelFr, "")
            Case 3 : Return If(TitelEn, "")
            Case 4 : Return If(TitelDe, "")
            Case Else : Return If(Titel, "")
        End Select
    End Function

    ' Schrijft de titel in de opgegeven taal.
    Public Sub ZetTitel(taal As Integer, waarde As String)
        Select Case taal
            Case 2 : TitelFr = If(waarde, "")
            Case 3 : TitelEn = If(waarde, "")
            Case 4 : TitelDe = If(waarde, "")
            Case Else : Titel = If(waarde, "")
        End Select
    End Sub

    ' Maakt een kopie voor een conceptbewerking die (nog) niet is opgeslagen.
    Public Function Kopie() As LayoutKolom
        ' A shallow copy is enough because the class holds only strings and a Double.
        Return DirectCast(MemberwiseClone(), LayoutKolom)
    End Function
End Class

' Een uitzondering op de hoofdlayout, per bedrijf (zie Huisstijl.PerBedrijf).
Public Class LayoutBedrijf
    Public Property BedrijfId As Integer
    Public Property Motor As String = ""
    Public Property Logo As Byte()

    Public Function Kopie() As LayoutBedrijf
        ' Only Logo is mutable shared state, so only Logo needs its own copy.
        Dim k = DirectCast(MemberwiseClone(), LayoutBedrijf)
        If Logo IsNot Nothing Then k.Logo = DirectCast(Logo.Clone(), Byte())
        Return k
    End Function
End Class

' Een onderdeel van een documentpagina. Rechts geeft aan of het in de
' rechterkolom staat, Vast of het een vast element is.
Public Class LayoutOnderdeel
    Public Property Sleutel As String = ""
    Public Property Naam As String = ""
    Public Property Rechts As Boolean
    Public Property Vast As Boolean

    Public Overrides Function ToString() As String
        Return Naam
    End Function
End Class
End Namespace
