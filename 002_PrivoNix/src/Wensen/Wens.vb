Namespace Wensen

Public Class Wens
    Public Property Id As Integer
    Public Property Titel As String = ""
    Public Property Omschrijving As String = ""
    ''' <summary>Welk stuk van het product dit raakt (bv. Inkopen, Voorraad).</summary>
    Public Property Onderdeel As String = ""
    ''' <summary>Het onderliggende probleem — de “waarom”. Hier weegt men
    ''' oplossingen af; <see cref="Omschrijving"/> is het voorstel dat volgt.</summary>
    Public Property Waarom As String = ""
    ''' <summary>Door wie de wens is opgevoerd (naam collega).</summary>
    Public Property Door As String = ""
    ''' <summary>Naam/contactpersoon van de klant die deze wens aanvroeg
    ''' (informatief — bepaalt de eigendom niet).</summary>
    Public Property Aanvrager As String = ""
    ''' <summary>True wanneer de klant deze wens zelf indiende.</summary>
    Public Property Eigen As Boolean
    Public Property Status As WensStatus
    ''' <summary>True wanneer de wens met klanten gedeeld werd en de publieke
    ''' status de echte status toont; anders is het altijd “Nieuw”,
    ''' zodat een stille interne verplaatsing niet lekt.</summary>
    Public Property Gepubliceerd As Boolean
    ''' <summary>Begeleidende tekst bij de statuswijziging (waarom, wat te
    ''' verwachten). Optioneel. Verschijnt tezamen met de statuswijziging
    ''' in de verhaaltijdlijn.</summary>
    Public Property Reden As String = ""
    ''' <summary>De app-versie waarin deze wens klaar kwam (gevuld bij
    ''' Status = <see cref="WensStatus.Klaar"/>). Toont de klant waar de wens
    ''' in komt/kwam.</summary>
    Public Property Versie As String = ""
    ''' <summary>Interne aantekening — niet voor de klant zichtbaar; alleen
    ''' tot collega-beheerders.</summary>
    Public Property Notitie As String = ""
    ''' <summary>Id van de wens waarin deze werd samengevoegd (0 = niet
    ''' samengevoegd).</summary>
    Public Property SamengevoegdMet As Integer
    Public Property Stemmen As Integer
    ''' <summary>True wanneer de ingelogde bedrijfssleutel al stemde.</summary>
    Public Property Gestemd As Boolean
    Public Property Reacties As Integer
    Public Property Aangemaakt As Date
    Public Property Gewijzigd As Date
    ''' <summary>True wanneer deze wens een demovoorbeeld is — getoond op de
    ''' productpagina maar niet getoond in de klantenportaal.</summary>
    Public Property Voorbeeld As Boolean

    ''' <summary>Of er gestemd mag worden: de wens is met de klant gedeeld
    ''' (gepubliceerd) en hangt nog open — in overweging, gepland of in ontwikkeling.</summary>
    Public ReadOnly Property KanStemmen As Boolean
        Get
            ' Unpublished wishes can never be voted on, whatever their status. Nieuw, Klaar,
            ' NietAanvaard and Samengevoegd block voting even when published.
            Return Gepubliceerd AndAlso
                (Status = WensStatus.InOverweging OrElse
                 Status = WensStatus.Gepland OrElse
                 Status = WensStatus.InOntwikkeling)
        End Get
    End Property

    Public ReadOnly Property StatusTekst As String
        Get
            ' This delegates to WensStatussen.Tekst so every screen shows the same label for a
            ' status.
            Return WensStatussen.Tekst(Status)
        End Get
    End Property
End Class

''' <summary>Een reactie: vrije klanttekst of een wijziging in status door
''' de beheerder. Beide hangen aan de wens en verschijnen chronologisch in
''' de verhaaltijdlijn. Deze klasse wordt zowel gebruikt bij het opslaan
''' (gevuld met een soort-onderscheid) als bij het terugkrijgen.</summary>
Public Class WensReactie
    Public Property Id As Integer
    ''' <summary>
    ''' This is a plain Integer rather than the enum, so values outside WensReactieSoort can arrive
    ''' here.
    ''' </summary>
    Public Property Soort As Integer
    ''' <summary>Statuswaarde, gevuld voor <see cref="WensReactieSoort.Statuswijziging"/>;
    ''' anders null.</summary>
    Public Property Status As WensStatus?
    ''' <summary>App-versie, optioneel en enkel zinvol bij
    ''' <see cref="WensReactieSoort.Statuswijziging"/> met
    ''' Status = <see cref="WensStatus.Klaar"/>. Verschijnt als het
    ''' vlaggetje onder de kleurstip.</summary>
    Public Property Versie As String = ""
    ' Klantreactie = vrije tekst; bij een beheerder-statuswijziging is dit de
    ' bijgevoegde begeleidende tekst ("Reden"). Beide verschijnen chronologisch
    ' in de verhaaltijdlijn; bij een statuswijziging onder het kleurvlaggetje.
    Public Property Tekst As String = ""
    Public Property Aangemaakt As Date
    ''' <summary>Naam van de collega/beheerder die reageerde.</summary>
    Public Property Van As String = ""
    ''' <summary>Door wie de reactie werd opgevoerd (naam collega).</summary>
    Public Property Door As String = ""
    Public Property Bedrijf As String = ""
End Class

''' <summary>
''' Bedrijf here is whatever the provider returned for the voter. It is not normalised by this
''' class.
''' </summary>
Public Class WensStemmer
    Public Property Bedrijf As String = ""
    Public Property Gestemd As Date
End Class

Public Class WensDetail
    ''' <summary>
    ''' These three members are initialised so a freshly constructed detail never exposes Nothing
    ''' for the wish or its lists.
    ''' </summary>
    Public Property Wens As New Wens
    Public Property Reacties As New List(Of WensReactie)
    Public Property Stemmers As New List(Of WensStemmer)
End Class

Public Class WensenAanmelding
    Public Property Bedrijf As String = ""
    Public Property Beheerder As Boolean
End Class

''' <summary>Het verzoek om een wens in te dienen: van een ingelogde klant, met
''' de eigendom via de klantenportaal toegekend.</summary>
Public Class NieuweWens
    Public Property Titel As String = ""
    Public Property Omschrijving As String = ""
    ''' <summary>Welk stuk van het product dit raakt.</summary>
    Public Property Onderdeel As String = ""
    ''' <summary>Het onderliggende probleem — de “waarom”. Geeft de beheerder
    ''' het juiste kader bij het wegen van mogelijke oplossingen.</summary>
    Public Property Waarom As String = ""
    ''' <summary>Door wie de wens is opgevoerd (naam collega).</summary>
    Public Property Door As String = ""
End Class

''' <summary>Een beoordeling door de beheerder: de nieuwe status samen met
''' welke velden eventueel werden gewijzigd. Alleen ingevulde velden worden
''' aangepast; de omschrijving laat men typisch ongeraakt. Zo blijft — staat
''' de omschrijving de klant aan bij een plaatsing op het planbord — de formulering
''' intact.</summary>
Public Class WensBeoordeling
    Public Property Status As WensStatus
    ''' <summary>Of de wens gedeeld wordt met klanten — de publieke status
    ''' toont daarna de echte status.</summary>
    Public Property Gepubliceerd As Boolean
    ''' <summary>Begeleidende tekst bij de statuswijziging — verschijnt
    ''' indien ingevuld in de verhaaltijdlijn. Optioneel.</summary>
    Public Property Reden As String = ""
    ''' <summary>App-versie van de wens; enkel zinvol bij
    ''' Status = <see cref="WensStatus.Klaar"/>. Verschijnt als vlaggetje
    ''' onder de kleurstip in de verhaaltijdlijn.</summary>
    Public Property Versie As String = ""
    ''' <summary>Interne aantekening — niet voor de klant zichtbaar.</summary>
    Public Property Notitie As String = ""
    ''' <summary>
    ''' Unlike the other strings in this class, Titel, Omschrijving and Onderdeel have no ""
    ''' default. An unset field stays Nothing and can be told apart from one deliberately emptied.
    ''' </summary>
    Public Property Titel As String
    ''' <summary>De formulering van de wens — wat je doet met een plaatsing
    ''' op het planbord, om de verwoording te zeggen; samen met de titel.</summary>
    Public Property Omschrijving As String
    ''' <summary>Welk deel van het product de wens raakt; geeft het klant
    ''' context bij het tonen op het planbord.</summary>
    Public Property Onderdeel As String
    ''' <summary>Id van de wens waarin deze moet samengevoegd worden
    ''' (gevuld enkel bij Status = <see cref="WensStatus.Samengevoegd"/>).</summary>
    Public Property SamenvoegenMet As Integer
    ''' <summary>Door wie de beoordeling gebeurde (naam van de collega).</summary>
    Public Property Door As String = ""
End Class

Public Class WensKlant
    Public Property Id As Integer
    Public Property Bedrijf As String = ""
    Public Property Contact As String = ""
    Public Property Opmerking As String = ""
    Public Property SleutelEinde As String = ""
    Public Property Beheerder As Boolean
    Public Property Actief As Boolean
    Public Property Aangemaakt As Date
    Public Property SleutelSinds As Date
    ''' <summary>
    ''' This is the only nullable date on the customer, so readers must handle Nothing here.
    ''' </summary>
    Public Property LaatstGebruikt As Date?
    ''' <summary>True wanneer deze klant een demovoorbeeld is — getoond in
    ''' Inzichten maar niet getoond in de klantenportaal.</summary>
    Public Property Voorbeeld As Boolean
    Public Property AantalWensen As Integer
    Public Property AantalStemmen As Integer

    ''' <summary>De discrete markering van de sleutel — de sleutel zelf
    ''' wordt enkel bij aanmaak eenmalig getoond.</summary>
    Public ReadOnly Property SleutelTekst As String
        Get
            ' The result is always prefixed, so an empty SleutelEinde still gives "…-" rather than
            ' an empty string.
            Return "…-" & SleutelEinde
        End Get
    End Property
End Class

''' <summary>Een verse sleutel — <see cref="Sleutel"/> wordt in platte tekst
''' enkel éénmaal opgeleverd bij het aanmaken/roteren, verderop enkel het eind.</summary>
Public Class WensSleutel
    Public Property KlantId As Integer
    Public Property Sleutel As String = ""
End Class

''' <summary>Fout van de wensprovider. <see cref="Probleem"/> laat de client
''' de toestand tonen (o.a. “Wensen is niet geactiveerd voor jouw bedrijf”).</summary>
Public Class WensenFout
    Inherits Exception

    ''' <summary>
    ''' Both properties are read-only and set only in the constructor, so they cannot change after
    ''' the exception is created.
    ''' </summary>
    Public ReadOnly Property Probleem As WensenProbleem
    Public ReadOnly Property HttpStatus As Integer

    ''' <summary>
    ''' When the caller passes neither optional value, Probleem is WensenProbleem.Geen and
    ''' HttpStatus is 0.
    ''' </summary>
    Public Sub New(tekst As String, Optional probleem As WensenProbleem = WensenProbleem.Geen, Optional httpStatus As Integer = 0)
        MyBase.New(tekst)
        Me.Probleem = probleem
        Me.HttpStatus = httpStatus
    End Sub
End Class

Public NotInheritable Class WensStatussen

    ''' <summary>
    ''' The private constructor prevents instances, because the class only holds shared helpers.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function Tekst(s As WensStatus) As String
        Select Case s
            Case WensStatus.Nieuw : Return "Nieuw"
            Case WensStatus.InOverweging : Return "In overweging"
            Case WensStatus.Gepland : Return "Gepland"
            Case WensStatus.InOntwikkeling : Return "In ontwikkeling"
            Case WensStatus.Klaar : Return "Klaar"
            Case WensStatus.NietAanvaard : Return "Niet aanvaard"
            Case WensStatus.Samengevoegd : Return "Samengevoegd"
            ' A status without a label here falls back to the enum's ToString, so the member name
            ' or number is shown until a Case is added.
            Case Else : Return s.ToString()
        End Select
    End Function

    ''' <summary>De normale vorm van een bedrijfssleutel (32 hexa), leeg
    ''' wanneer ongeldig — stabiel over input met of zonder koppelteken.</summary>
    Public Shared Function NormaleSleutel(sleutel As String) As String
        ' Null becomes empty, then hyphens and spaces are removed anywhere and other outer
        ' whitespace is trimmed. A 36-character key with four hyphens therefore shrinks to 32
        ' characters. The invariant upper-casing accepts lower-case hex regardless of the current
        ' culture.
        Dim n = (If(sleutel, "")).Replace("-", "").Replace(" ", "").Trim().ToUpperInvariant()
        ' The length test runs first, so the character scan runs only on 32-character input. Any
        ' other length or any non-hex character yields the empty string, which callers must treat
        ' as "no valid key".
        If n.Length = 32 AndAlso n.All(Function(c)
                                           Return (c >= "0"c AndAlso c <= "9"c) OrElse (c >= "A"c AndAlso c <= "F"c)
                                       End Function) Then
            Return n
        End If
        Return ""
    End Function
End Class

End Namespace
