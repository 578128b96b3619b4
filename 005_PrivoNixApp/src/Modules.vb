Imports Avalonia.Controls

Imports PrivoNix
Imports PrivoNix.Offertes


' ------------------  OfferteBasis.vb  ------------------


'**
'
'---------------------------------------------------------------------------------
' Class: OfferteRij
' Overzicht
'---------------------------------------------------------------------------------
'
' Wrapper rond OfferteLijn voor het bewerkingsrooster: toon- en
' bewerkingseigenschappen, gestandaardiseerde opmaak, afgeleide waarden
' (totaal, marge, uren) en de wijzig-melding (Meld) zodat het scherm
' bij een wijziging kan herberekenen.
'---------------------------------------------------------------------------------
'**
Public Class OfferteRij
    Implements ComponentModel.INotifyPropertyChanged
    ' Rijklasse voor het bewerkingsrooster: wikkelt OfferteLijn met alle
    ' bijhorende cellen, waarden en meldingen.
    '
    ' - Toon- en bewerkingseigenschappen voor ieder onderdeel.
    ' - Formule-invoer wordt herkend en als waarde bewaard.
    ' - Gewijzigd wordt verwittigd bij elke tussentijdse bewerking.

    Public Sub New(lijn As OfferteLijn)
        _Lijn = lijn
    End Sub

    Public ReadOnly Property Lijn As OfferteLijn
    Public Property Titelfactor As Double = 1
    ''' <summary>
    ''' When false, every setter and ZetComponent silently ignore input.
    ''' </summary>
    Public Property MagBewerken As Boolean = True     ' de schermlaag kan bewerken uitschakelen

    ' INotifyPropertyChanged zorgt dat het rooster rij herschildert.

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler _
        Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    'Meld verwittigt via PropertyChanged het rooster,
    'zodat dit alle kolommen van de rij herevalueert (code, getallen, ...)
    Public Sub Meld(Optional naam As String = Nothing)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(naam))
    End Sub
    ' Wijzig wordt bij elke bewerkingswijziging uitgevoerd.
    Public Event Gewijzigd(rij As OfferteRij)
    ''' <summary>
    ''' Meld runs before Gewijzigd, so the grid re-reads the row before handlers run. A handler
    ''' that changes the line afterwards needs its own Meld.
    ''' </summary>
    Private Sub Wijzig()
        Meld()
        RaiseEvent Gewijzigd(Me)
    End Sub

    Public Shared Function LeesGetal(tekst As String, ByRef waarde As Double) As Boolean
        ' De invoer wordt genormaliseerd:
        ' "1 250,5" → 1250,5
        ' "€ 120"  → 120
        ' "1.250,56"(beide scheidingstekens) → 1250,56
        Dim ruw = If(tekst, "").Trim.Replace(" ", "").Replace("€", "")
        ' An empty cell counts as a valid 0, so clearing a numeric cell writes zero to the
        ' line.
        If ruw = "" Then waarde = 0 : Return True
        ' With both separators present, the last one is the decimal point and the other is
        ' thousands: "1.250,56" and "1,250.56" both give 1250.56. A lone comma is always read as
        ' a decimal point, so "1,250" gives 1.25.
        If ruw.Contains(",") AndAlso ruw.LastIndexOf(".") > ruw.LastIndexOf(",") Then
            ruw = ruw.Replace(",", "")
        ElseIf ruw.Contains(",") AndAlso ruw.Contains(".") Then
            ruw = ruw.Replace(".", "")
        End If
        ' Where the culture groups thousands with ".", text such as "1.250" is read as 1250.
        If Not ruw.Contains(",") AndAlso Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator = "." AndAlso
            Text.RegularExpressions.Regex.IsMatch(ruw, "^[+-]?[1-9]\d{0,2}(\.\d{3})+$") Then ruw = ruw.Replace(".", "")
        ' Invariant culture with Float style accepts a sign, an exponent and only "." as the
        ' decimal point, so the parse itself does not depend on the user's culture.
        Return Double.TryParse(ruw.Replace(",", "."),
        Globalization.NumberStyles.Float,
        Globalization.CultureInfo.InvariantCulture,
        waarde)
    End Function
    Public Shared Function LeesInvoer(tekst As String, ByRef waarde As Double, ByRef formule As String) As Boolean
        ' Achter het = -teken komt een formule: samenstelling van getallen, onderdelen (onderdeel)
        ' en variabelen (variabele).
        ' Bij succes wordt de formule in formule geplaatst en de waarde in waarde.

        ' Resultaat als getal, tenzij formule, dan eerst de evaluatie uitvoeren...
        formule = ""
        Dim ruw = If(tekst, "").Trim
        ' Text without a leading "=" is a plain number and leaves formule empty.
        If Not ruw.StartsWith("=") Then Return LeesGetal(ruw, waarde)

        Dim resultaat As Double
        ' The full text, including "=", is passed on. On failure waarde is left untouched and
        ' formule stays "".
        If Not Rekenformule.Reken(ruw, resultaat) Then Return False
        waarde = resultaat
        ' The stored formula drops the "=" and surrounding spaces, so "= 2*3" is noted as
        ' "2*3".
        formule = ruw.Substring(1).Trim
        Return True
    End Function
    Public Shared Sub NoteerFormule(l As OfferteLijn, formule As String)
        ' Voegt de ingevoerde formule als [=formule] toe aan de opmerking van de lijn.
        If String.IsNullOrEmpty(formule) Then Return
        ' Each formula is appended on its own line, so repeated formula edits accumulate.
        ' Example: Opmerking "x" with formula "2*3" becomes "x", newline, "[=2*3]".
        l.Opmerking = If(String.IsNullOrEmpty(l.Opmerking), "", l.Opmerking & vbCrLf) & "[=" & formule & "]"
    End Sub
    Private Shared Function Getal(v As Double, Optional formaat As String = "#,##0.###") As String
        Return v.ToString(formaat, Globalization.CultureInfo.CurrentCulture)
    End Function
    ' weergave
    Public ReadOnly Property Soort As String      ' het lijntype in leesbaar formaat.
        Get
            Select Case Lijn.Titel
                Case "T" : Return Vt("Titel")
                Case "S" : Return Vt("Subtitel")
                ' A "P" line is shown as either an element or a post.
                Case "P" : Return If(Lijn.IsElement, Vt("Element"), Vt("Post"))
                Case "X" : Return Vt("Tekst")
                Case Else : Return Vt("Leeg")
            End Select
        End Get
    End Property
    Public ReadOnly Property Positie As String
        Get
            Return Lijn.Positie
        End Get
    End Property
    ''' <summary>
    ''' This is shared by all rows and empty by default, so Aard stays blank until it is filled.
    ''' </summary>
    Public Shared Property MeettypeNamen As IDictionary(Of Integer, String) =
        New Dictionary(Of Integer, String) ' de mapping meettype → naam te gebruiken bij een code

    Public ReadOnly Property Aard As String     ' enkel voor posten onderdeel, meettype of algemeen
        Get
            Dim naam As String = Nothing
            ' Meettype 0 or an unmapped type shows a blank.
            If Lijn.Meettype = 0 OrElse Not MeettypeNamen.TryGetValue(Lijn.Meettype, naam) Then Return ""
            Return naam
        End Get
    End Property
    Public ReadOnly Property Code As String
        Get
            Return Lijn.Code
        End Get
    End Property
    Public ReadOnly Property Omschrijving As String
        Get
            Return Lijn.Omschrijving
        End Get
    End Property
    Public Property OmschrijvingBewerk As String
        Get
            Return Lijn.Omschrijving
        End Get
        Set(value As String)
            If MagBewerken Then Lijn.Omschrijving = If(value, "") : Wijzig()
        End Set
    End Property
    Public Property Aantal As String
        Get
            If Not Lijn.IsPost AndAlso Not Lijn.IsTitel Then Return ""
            ' A title with a zero quantity shows a blank instead of "0".
            If Lijn.IsTitel AndAlso Lijn.Aantal = 0 Then Return ""
            Return Getal(Lijn.Aantal)
        End Get
        Set(value As String)
            Dim w As Double, f As String = Nothing
            ' Only posts and titles take a quantity. Invalid text is ignored and the old value
            ' stays.
            If MagBewerken AndAlso (Lijn.IsPost OrElse Lijn.IsTitel) AndAlso LeesInvoer(value, w, f) Then Lijn.Aantal = w : NoteerFormule(Lijn, f) : Wijzig()
        End Set
    End Property
    Public Property Eenheid As String
        Get
            Return Lijn.Eenheid
        End Get
        Set(value As String)
            ' Only Meld is raised here, not Gewijzigd, so a unit change does not trigger a
            ' recalculation.
            If MagBewerken AndAlso Lijn.IsPost Then Lijn.Eenheid = If(value, "") : Meld()
        End Set
    End Property
    Public Property Eenheidsprijs As String
        Get
            If Not Lijn.IsPost Then Return ""
            Return Getal(Lijn.Eenheidsprijs, "#,##0.00##")
        End Get
        Set(value As String)
            Dim w As Double, f As String = Nothing
            ' Factors are percentages added on top of each cost. Locked lines and non-posts
            ' ignore the input, and so does text that cannot be parsed.
            If MagBewerken AndAlso Lijn.IsPost AndAlso Not Lijn.Vergrendeld AndAlso LeesInvoer(value, w, f) Then
                ' de opgegeven eenheidsprijs is een target: berekend de extra kost.
                Dim kost = Lijn.KostMateriaal * (1 + Lijn.FactorMateriaal / 100) +
                           Lijn.KostArbeid * (1 + Lijn.FactorArbeid / 100) +
                           Lijn.KostMaterieel * (1 + Lijn.FactorMaterieel / 100) +
                           Lijn.KostOnderaanneming * (1 + Lijn.FactorOnderaanneming / 100)
                ' The typed unit price is a target and is never stored as Eenheidsprijs.
                ' ExtraKost absorbs the gap between the target and the factored cost. Example:
                ' material 100 at factor 10 gives 110, labour 50 at factor 20 gives 60, so the
                ' cost is 170; typing 200 sets ExtraKost to 30.
                Lijn.ExtraKost = Offerteberekening.R(w - kost, 6)
                NoteerFormule(Lijn, f) : Wijzig()
            End If
        End Set
    End Property

    ' Afgeleide waarden
    Public ReadOnly Property Totaal As String
        Get
            ' The multiplier appears only for quantities other than 0 and 1. Example: a
            ' quantity of 3 shows "× 3" after the total.
            If Lijn.IsTitel Then Return Fmt.Euro(Lijn.Totaal) & If(Lijn.Aantal <> 0 AndAlso Lijn.Aantal <> 1, $"  × {Getal(Lijn.Aantal)}", "")
            If Not Lijn.IsPost Then Return ""
            Return Fmt.Prijs(Lijn.Totaal)
        End Get
    End Property
    Public ReadOnly Property KostEenheid As Double
        Get
            ' This sums the raw costs without the percentage factors, plus ExtraKost. It
            ' therefore differs from the factored cost used when a unit price is typed.
            Return Lijn.KostMateriaal + Lijn.KostArbeid + Lijn.KostMaterieel + Lijn.KostOnderaanneming + Lijn.ExtraKost
        End Get
    End Property
    Public ReadOnly Property Marge As String
        Get
            ' A zero unit price shows a blank instead of dividing by zero.
            If Not Lijn.IsPost OrElse Lijn.Eenheidsprijs = 0 Then Return ""
            ' Example: a unit price of 200 and a KostEenheid of 150 gives "25 %". The result
            ' is rounded to a whole percent and goes negative when cost exceeds price.
            Return ((Lijn.Eenheidsprijs - KostEenheid) / Lijn.Eenheidsprijs * 100).ToString("0", Globalization.CultureInfo.CurrentCulture) & " %"
        End Get
    End Property
    Public ReadOnly Property Uren As String
        Get
            If Not Lijn.IsPost OrElse Lijn.Norm = 0 Then Return ""
            ' Hours are quantity times norm. Example: 12 units at a norm of 0.5 gives 6.
            Return Getal(Lijn.Aantal * Lijn.Norm, "#,##0.##")
        End Get
    End Property
    Public Property Goedgekeurd As Boolean
        Get
            Return Lijn.Goedgekeurd
        End Get
        Set(value As Boolean)
            If MagBewerken Then Lijn.Goedgekeurd = value : Wijzig()
        End Set
    End Property
    Public Property IsVariant As Boolean
        Get
            Return Lijn.IsVariant
        End Get
        Set(value As Boolean)
            If MagBewerken Then Lijn.IsVariant = value : Wijzig()
        End Set
    End Property
    ' De lijn telt niet mee.
    Public ReadOnly Property TeltNiet As Boolean
        Get
            ' Only posts can be flagged as not counting; titles and text lines never are.
            Return Lijn.IsPost AndAlso Not Lijn.TeltMee
        End Get
    End Property

    ' standaardformaat voor onderdeel
    Private Function Onderdeel(waarde As Double, Optional formaat As String = "#,##0.00") As String
        If Not Lijn.IsPost Then Return ""
        ' Zero shows as blank, so an empty cell and a 0 look alike.
        Return If(waarde = 0, "", Getal(waarde, formaat))
    End Function
    Private Sub ZetOnderdeel(tekst As String, zet As Action(Of OfferteLijn, Double))
        ' Plaats de invoer op de lijn, enkel voor een post die geen element is en mag bewerkt worden...
        Dim w As Double, f As String = Nothing
        ' Elements and non-posts ignore component edits, and so does invalid text. The formula
        ' note is written after the value.
        If MagBewerken AndAlso Lijn.IsPost AndAlso Not Lijn.IsElement AndAlso LeesInvoer(tekst, w, f) Then zet(Lijn, w) : NoteerFormule(Lijn, f) : Wijzig()
    End Sub
    ' ------ Bewerking van alle lijnonderdelen (getallen) > plaatst formule in opmerking met waarde in lijn.

    Public Property KostMateriaalBewerk As String
        Get
            Return Onderdeel(Lijn.KostMateriaal)
        End Get
        Set(value As String)
            ZetOnderdeel(value, Sub(l, d) l.KostMateriaal = d)
        End Set
    End Property
    Public Property NormBewerk As String
        Get
            Return Onderdeel(Lijn.Norm, "#,##0.####")
        End Get
        Set(value As String)
            ZetOnderdeel(value, Sub(l, d) l.Norm = d)
        End Set
    End Property
    Public Property UurkostBewerk As String
        Get
            Return Onderdeel(Lijn.Uurkost)
        End Get
        Set(value As String)
            ZetOnderdeel(value, Sub(l, d) l.Uurkost = d)
        End Set
    End Property
    Public Property KostMaterieelBewerk As String
        Get
            Return Onderdeel(Lijn.KostMaterieel)
        End Get
        Set(value As String)
            ZetOnderdeel(value, Sub(l, d) l.KostMaterieel = d)
        End Set
    End Property
    Public Property KostOnderaannemingBewerk As String
        Get
            Return Onderdeel(Lijn.KostOnderaanneming)
        End Get
        Set(value As String)
            ZetOnderdeel(value, Sub(l, d) l.KostOnderaanneming = d)
        End Set
    End Property
    Public Property FactorMateriaalBewerk As String
        Get
            Return Onderdeel(Lijn.FactorMateriaal, "#,##0.##")
        End Get
        Set(value As String)
            ZetOnderdeel(value, Sub(l, d) l.FactorMateriaal = d)
        End Set
    End Property
    Public Property FactorArbeidBewerk As String
        Get
            Return Onderdeel(Lijn.FactorArbeid, "#,##0.##")
        End Get
        Set(value As String)
            ZetOnderdeel(value, Sub(l, d) l.FactorArbeid = d)
        End Set
    End Property
    Public Property FactorMaterieelBewerk As String
        Get
            Return Onderdeel(Lijn.FactorMaterieel, "#,##0.##")
        End Get
        Set(value As String)
            ZetOnderdeel(value, Sub(l, d) l.FactorMaterieel = d)
        End Set
    End Property
    Public Property FactorOnderaannemingBewerk As String
        Get
            Return Onderdeel(Lijn.FactorOnderaanneming, "#,##0.##")
        End Get
        Set(value As String)
            ZetOnderdeel(value, Sub(l, d) l.FactorOnderaanneming = d)
        End Set
    End Property
    Public Property ExtraKostBewerk As String
        Get
            Return Onderdeel(Lijn.ExtraKost)
        End Get
        Set(value As String)
            ZetOnderdeel(value, Sub(l, d) l.ExtraKost = d)
        End Set
    End Property

    Public ReadOnly Property KostArbeidTekst As String
        Get
            Return Onderdeel(Lijn.KostArbeid)
        End Get
    End Property
    Public ReadOnly Property KostEenheidTekst As String
        Get
            If Not Lijn.IsPost Then Return ""
            Return Getal(KostEenheid, "#,##0.00")
        End Get
    End Property
    Public ReadOnly Property TotaalKostTekst As String
        Get
            If Not Lijn.IsPost Then Return ""
            Return Fmt.Prijs(Lijn.TotaalKost)
        End Get
    End Property
    Public ReadOnly Property Winst As Double?
        Get
            ' Non-posts give Nothing, which makes WinstTekst blank.
            If Not Lijn.IsPost Then Return Nothing
            Return Lijn.Totaal - Lijn.TotaalKost
        End Get
    End Property
    Public ReadOnly Property WinstTekst As String
        Get
            If Not Winst.HasValue Then Return ""
            Return Fmt.Prijs(Winst.Value)
        End Get
    End Property
    Public ReadOnly Property MargePct As Double?
        Get
            If Not Lijn.IsPost OrElse Lijn.Eenheidsprijs = 0 Then Return Nothing
            Return (Lijn.Eenheidsprijs - KostEenheid) / Lijn.Eenheidsprijs * 100
        End Get
    End Property
    Public ReadOnly Property Leverancier As String
        Get
            Return Lijn.Leverancier
        End Get
    End Property
    Public ReadOnly Property Merk As String
        Get
            Return Lijn.Merk
        End Get
    End Property
    Public ReadOnly Property Referentie As String
        Get
            Return Lijn.Referentie
        End Get
    End Property
    Public Property PaginaEinde As Boolean    ' de lijn sluit de offertepagina af.
        Get
            Return Lijn.PaginaEinde
        End Get
        Set(value As Boolean)
            ' Raised only on an actual change. Goedgekeurd and IsVariant raise Gewijzigd even
            ' when the value is unchanged.
            If MagBewerken AndAlso value <> Lijn.PaginaEinde Then Lijn.PaginaEinde = value : Wijzig()
        End Set
    End Property
    Public ReadOnly Property PaginaEindeTekst As String
        Get
            If Not Lijn.PaginaEinde Then Return ""
            Return "⤓ nieuwe pagina"
        End Get
    End Property
    Public Property OpmerkingBewerk As String
        Get
            Return Lijn.Opmerking
        End Get
        Set(value As String)
            ' Null is stored as "". The comparison avoids a Gewijzigd when nothing changed.
            If MagBewerken AndAlso If(value, "") <> Lijn.Opmerking Then Lijn.Opmerking = If(value, "") : Wijzig()
        End Set
    End Property

    ' zet het component (herbepaalt ook de kost)
    Public Sub ZetComponent(zet As Action(Of OfferteLijn))
        ' Unlike ZetOnderdeel, this also applies to element posts.
        If MagBewerken AndAlso Lijn.IsPost Then zet(Lijn) : Wijzig()
    End Sub

End Class

Public Class OffertesModule
    Implements IModule
    Public ReadOnly Property Sleutel As String = "Offertes" Implements IModule.Sleutel
    Public ReadOnly Property Groep As String = "VERKOOP" Implements IModule.Groep
    Public ReadOnly Property Titel As String = "Offertes" Implements IModule.Titel
    Public ReadOnly Property Icoon As String = "offerte" Implements IModule.Icoon
    Public ReadOnly Property Volgorde As Integer = 9 Implements IModule.Volgorde
    Public ReadOnly Property MenuId As Integer = 32 Implements IModule.MenuId

    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        ' The module is visible only with at least minimal access on menu 32.
        Return diensten.Mag(MenuId, Aanmelding.Toegang.Minimaal)
    End Function

    Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm
        Return New OffertesView(diensten)
    End Function

End Class

''' <summary>
''' Alle vaste menu-modules van de app. Het hoofdvenster toont er de modules van die Zichtbaar zijn
''' voor de aangemelde gebruiker, samen met de eigen tabellen (EigenTabelModule.Maak).
''' </summary>
Public NotInheritable Class Modules

    Private Sub New()
    End Sub

    Public Shared ReadOnly Alle As IReadOnlyList(Of IModule) = New List(Of IModule) From {
        New MijnWerkModule(), New ChatModule(), New TakenModule(), New DashboardsModule(),
        New OffertesModule(), New DossiersModule(), New RelatiesModule(), New OpenTicketsModule(),
        New VerkoopoffertesModule(), New PrijsafsprakenModule(), New OpenDealsModule(),
        New OrderbevestigingenModule(), New MailingModule(), New KboModule(), New WerkbonnenModule(),
        New KasboekModule(), New LeveringsbonnenModule(), New FacturenModule(),
        New BestelbonnenModule(), New AankoopfacturenModule(), New VoorraadModule(),
        New ProjectenModule(), New WerkvoorbereidingenModule(), New OnderhoudModule(),
        New PersoneelModule(), New PlanningModule(), New UrenModule(),
        New BedrijfsinstellingenModule(), New BeheerModule(), New LayoutsModule(), New EigenTabellenModule(), New ImportsModule(),
        New GebruikersModule(), New CodesModule(), New AutomatisatiesModule(), New DatapushModule(),
        New DatabaseControleModule(), New HandleidingModule(), New WensenModule()}
End Class

''' <summary>
''' De dashboards (DashboardsView): de sleutel "Dashboards" die de favorieten ("dashboard:…") en
''' Mijn werk ("Naar Dashboards") openen.
''' </summary>
Public Class DashboardsModule
    Implements IModule

    Public ReadOnly Property Sleutel As String = "Dashboards" Implements IModule.Sleutel
    Public ReadOnly Property Groep As String = "" Implements IModule.Groep
    Public ReadOnly Property Titel As String = "Dashboards" Implements IModule.Titel
    Public ReadOnly Property Icoon As String = "grafiek" Implements IModule.Icoon
    Public ReadOnly Property Volgorde As Integer = 3 Implements IModule.Volgorde
    Public ReadOnly Property MenuId As Integer = 0 Implements IModule.MenuId

    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        Return diensten.Gebruiker IsNot Nothing AndAlso diensten.Dashboards IsNot Nothing
    End Function

    Public Function MaakScherm(diensten As Diensten) As Avalonia.Controls.Control Implements IModule.MaakScherm
        Return New DashboardsView(diensten)
    End Function
End Class
