Namespace Afdrukken

  ''' <summary>Een bedrijf dat gekozen kan worden als standaard op een layout.</summary>
  Public Class LayoutBedrijfKeuze
    Public Property Id As Integer
    Public Property Naam As String = ""
    Public Property Adres As String = ""
    Public Property Btw As String = ""
    Public Property Kbo As String = ""
    Public Property Iban As String = ""
    Public Property Iban2 As String = ""
    Public Property Tel As String = ""
    Public Property Email As String = ""
    Public Property Website As String = ""
    Public Property Bic As String = ""

    ''' <summary>
    ''' Returns Naam so the object shows by its name wherever it is converted to text.
    ''' </summary>
    Public Overrides Function ToString() As String
      Return Naam
    End Function
  End Class

  ''' <summary>Beschrijft één soort afdruk waarvoor een lay-out wordt
  ''' samengesteld: welke velden er in de kop kunnen staan, welke kolommen
  ''' bij de lijnen horen, enz.
  ''' 
  ''' Elke soort definieert zélf de kopvelden (<see cref="Kopvelden"/>) en
  ''' lijnkolommen (<see cref="Kolommen"/>) waaruit de gebruiker kan kiezen.
  ''' Met <see cref="StandaardKop"/> en <see cref="StandaardKolommen"/> wordt
  ''' de initiële volgorde bepaald indien er nog geen lay-out werd bewaard.
  ''' 
  ''' Alle soorten staan centraal geregistreerd in <see cref="Layoutsoorten"/>.</summary>
  Public Class Layoutsoort
    ''' <summary>Unieke tekstsleutel, bv. "factuur".</summary>
    Public Property Sleutel As String = ""

    ''' <summary>Weergavenaam, bv. "Leveringsbon".</summary>
    Public Property Naam As String = ""

    ''' <summary>Woord waarmee het document benoemd wordt, bv. "offerte".</summary>
    Public Property Woord As String = ""

    ''' <summary>Documenten waarvoor deze soort dient. Bij afdrukken wordt
    ''' gezocht naar de eerste soort waarvan dit lijstje het documenttype
    ''' bevat.</summary>
    Public Property Documenten As DocumentSoort() = New DocumentSoort() {}

    ''' <summary>Vrije opmaakelementen die in de kop van het document
    ''' geplaatst kunnen worden (datum, project, ...).</summary>
    Public Property Kopvelden As New List(Of LayoutOnderdeel)

    ''' <summary>Initiële kopvelden-volgorde (sleutels).</summary>
    Public Property StandaardKop As String() = New String() {}

    ''' <summary>Kolommen die per lijn getoond kunnen worden
    ''' (aantal, eenheidsprijs, totaal, ...).</summary>
    Public Property Kolommen As New List(Of LayoutOnderdeel)

    ''' <summary>Initiële lijnkolommen-volgorde (sleutels).</summary>
    Public Property StandaardKolommen As String() = New String() {}

    ''' <summary>Geeft aan of deze soort een eigen betaalcode (QR) heeft.</summary>
    Public Property Betaalcode As Boolean = False

    ''' <summary>Geeft aan of de totalen-tabel op deze soort van toepassing is
    ''' (subtotaal, btw, totaal).</summary>
    Public Property Totalen As Boolean = True

    ''' <summary>Geeft aan of deze soort een ruimte voor handtekening heeft.</summary>
    Public Property Handtekening As Boolean = False

    ''' <summary>Geeft aan of deze soort de gewerkte uren per technieker op
    ''' het document afdrukt (werkbon).</summary>
    Public Property Uren As Boolean = False

    ''' <summary>Geeft aan of deze soort btw-kolommen kent (btw % en totaal).
    ''' Bij documenten zonder btw (bv. bestelbon) hebben deze dan geen
    ''' zin in de kolommen-keuze.</summary>
    Public Property Btw As Boolean = True

    ''' <summary>De partner-soort van deze documenten: "klant" (verkoop) of
    ''' "leverancier" (aankoop).</summary>
    Public Property Relatie As String = "klant"

    ''' <summary>
    ''' Returns Nothing for a key this soort does not define, and Kolommen uses that to filter
    ''' stored columns.
    ''' </summary>
    Public Function Kolom(sleutel As String) As LayoutOnderdeel
      Return Kolommen.FirstOrDefault(Function(k) k.Sleutel = sleutel)
    End Function

    Public Overrides Function ToString() As String
      Return Naam
    End Function
  End Class

  ''' <summary>Centraal register van alle lay-out-soorten.
  ''' Volgorde = volgorde in het soortenmenu.</summary>
  Public NotInheritable Class Layoutsoorten
    ''' <summary>
    ''' The private constructor stops instantiation, since all members are shared.
    ''' </summary>
    Private Sub New()
    End Sub

    Private Shared Function O(sleutel As String, naam As String, Optional rechts As Boolean = False,
                              Optional vast As Boolean = False) As LayoutOnderdeel
      Return New LayoutOnderdeel() With {.Sleutel = sleutel, .Naam = naam, .Rechts = rechts, .Vast = vast}
    End Function

    ''' <summary>
    ''' "datum" is always the first field and the extras follow it. The order here is the order in
    ''' which fields are offered. Each call builds a new list, so no two soorten share one.
    ''' </summary>
    Private Shared Function Kop(ParamArray extra As LayoutOnderdeel()) As List(Of LayoutOnderdeel)
      Dim l As New List(Of LayoutOnderdeel) From {
        O("datum", "Datum")
      }
      l.AddRange(extra)
      l.AddRange({
        O("klantnummer", "Klantnummer"),
        O("uw_ref", "Uw referentie"),
        O("onze_ref", "Onze referentie"),
        O("project", "Project"),
        O("projectadres", "Projectadres"),
        O("betalingstermijn", "Betalingstermijn"),
        O("contact", "Contactpersoon"),
        O("btw_klant", "Btw-nummer klant"),
        O("opmerking", "Opmerking (kop)")
      })
      Return l
    End Function

    ''' <summary>
    ''' Extra columns are appended after "totaal". Only "omschrijving" is marked Vast.
    ''' </summary>
    Private Shared Function Lijnkolommen(ParamArray extra As LayoutOnderdeel()) As List(Of LayoutOnderdeel)
      Dim l As New List(Of LayoutOnderdeel) From {
        O("artikel", "Artikelnummer"),
        O("omschrijving", "Omschrijving", False, True),
        O("aantal", "Aantal", True),
        O("eenheid", "Eenheid"),
        O("eenheidsprijs", "Eenheidsprijs", True),
        O("korting", "Korting", True),
        O("btw", "Btw %", True),
        O("totaal", "Totaal", True)
      }
      l.AddRange(extra)
      Return l
    End Function

    ''' <summary>
    ''' The order here is the menu order. Van returns the first match, so a DocumentSoort listed
    ''' under two soorten resolves to the earlier one. Bestelbon builds its own lists without Kop or
    ''' Lijnkolommen, so it has no btw column and uses supplier wording.
    ''' </summary>
    Public Shared ReadOnly Property Alle As IReadOnlyList(Of Layoutsoort) = New List(Of Layoutsoort) From {
      New Layoutsoort() With {
        .Sleutel = "factuur",
        .Naam = "Factuur en creditnota",
        .Woord = "factuur",
        .Documenten = {DocumentSoort.Factuur, DocumentSoort.Creditnota},
        .Kopvelden = Kop(
          O("vervaldag", "Vervaldag")),
        .StandaardKop = {"datum", "vervaldag", "klantnummer", "uw_ref", "onze_ref", "project", "projectadres"},
        .Kolommen = Lijnkolommen(
          ),
        .StandaardKolommen = {"artikel", "omschrijving", "aantal", "eenheid", "eenheidsprijs", "btw", "totaal"},
        .Betaalcode = True
      },
      New Layoutsoort() With {
        .Sleutel = "leveringsbon",
        .Naam = "Leveringsbon",
        .Woord = "leveringsbon",
        .Documenten = {DocumentSoort.Leveringsbon},
        .Kopvelden = Kop(
          ),
        .StandaardKop = {"datum", "klantnummer", "uw_ref", "onze_ref", "project", "projectadres"},
        .Kolommen = Lijnkolommen(
          O("plaats", "Locatie / plaats"),
          O("leverdatum", "Leverdatum")),
        .StandaardKolommen = {"artikel", "omschrijving", "aantal", "eenheid", "eenheidsprijs", "totaal"},
        .Handtekening = True
      },
      New Layoutsoort() With {
        .Sleutel = "werkbon",
        .Naam = "Werkbon",
        .Woord = "werkbon",
        .Documenten = {DocumentSoort.Werkbon},
        .Kopvelden = Kop(
          O("afspraak", "Afspraak (dag en uur)"),
          O("technieker", "Technieker(s)"),
          O("einddatum", "Einde der werken")),
        .StandaardKop = {"datum", "afspraak", "technieker", "klantnummer", "uw_ref", "project", "projectadres"},
        .Kolommen = Lijnkolommen(
          O("plaats", "Locatie / plaats")),
        .StandaardKolommen = {"artikel", "omschrijving", "aantal", "eenheid"},
        .Totalen = False,
        .Handtekening = True,
        .Uren = True
      },
      New Layoutsoort() With {
        .Sleutel = "verkoopofferte",
        .Naam = "Verkoopofferte",
        .Woord = "offerte",
        .Documenten = {DocumentSoort.Verkoopofferte},
        .Kopvelden = Kop(
          O("geldig_tot", "Geldig tot"),
          O("leverdatum", "Leverdatum")),
        .StandaardKop = {"datum", "geldig_tot", "klantnummer", "uw_ref", "onze_ref", "project", "projectadres"},
        .Kolommen = Lijnkolommen(
          O("leverdatum", "Leverdatum")),
        .StandaardKolommen = {"artikel", "omschrijving", "aantal", "eenheid", "eenheidsprijs", "btw", "totaal"},
        .Handtekening = True
      },
      New Layoutsoort() With {
        .Sleutel = "orderbevestiging",
        .Naam = "Orderbevestiging",
        .Woord = "orderbevestiging",
        .Documenten = {DocumentSoort.Orderbevestiging},
        .Kopvelden = Kop(
          O("leverdatum", "Leverdatum")),
        .StandaardKop = {"datum", "leverdatum", "klantnummer", "uw_ref", "onze_ref", "project", "projectadres"},
        .Kolommen = Lijnkolommen(
          O("plaats", "Locatie / plaats"),
          O("leverdatum", "Leverdatum")),
        .StandaardKolommen = {"artikel", "omschrijving", "aantal", "eenheid", "eenheidsprijs", "btw", "totaal"}
      },
      New Layoutsoort() With {
        .Sleutel = "werkvoorbereiding",
        .Naam = "Werkvoorbereiding",
        .Woord = "werkvoorbereiding",
        .Documenten = {DocumentSoort.Werkvoorbereiding},
        .Kopvelden = Kop(
          O("leverdatum", "Leverdatum")),
        .StandaardKop = {"datum", "leverdatum", "klantnummer", "project", "projectadres"},
        .Kolommen = Lijnkolommen(
          O("plaats", "Locatie / plaats"),
          O("leverdatum", "Leverdatum")),
        .StandaardKolommen = {"artikel", "omschrijving", "aantal", "eenheid", "plaats"},
        .Totalen = False
      },
      New Layoutsoort() With {
        .Sleutel = "bestelbon",
        .Naam = "Bestelbon",
        .Woord = "bestelbon",
        .Relatie = "leverancier",
        .Documenten = {DocumentSoort.Bestelbon},
        .Kopvelden = New List(Of LayoutOnderdeel) From {
          O("datum", "Datum"),
          O("leverdatum", "Leverdatum"),
          O("klantnummer", "Ons klantnummer bij de leverancier"),
          O("onze_ref", "Onze referentie"),
          O("uw_ref", "Uw referentie (van de leverancier)"),
          O("project", "Project"),
          O("leveradres", "Leveradres"),
          O("contact", "Contactpersoon leverancier"),
          O("besteld_door", "Besteld door"),
          O("betalingstermijn", "Betalingstermijn"),
          O("btw_klant", "Btw-nummer leverancier"),
          O("leveranciersnummer", "Leveranciersnummer (bij ons)"),
          O("opmerking", "Opmerking 1 en 2")
        },
        .StandaardKop = {"datum", "leverdatum", "klantnummer", "onze_ref", "project", "leveradres"},
        .Kolommen = New List(Of LayoutOnderdeel) From {
          O("artikel", "Artikelnummer (onze code)"),
          O("ref_leverancier", "Code van de leverancier"),
          O("omschrijving", "Omschrijving", False, True),
          O("aantal", "Aantal", True),
          O("eenheid", "Eenheid"),
          O("brutoprijs", "Brutoprijs (catalogus)", True),
          O("korting", "Korting", True),
          O("eenheidsprijs", "Prijs (netto)", True),
          O("totaal", "Totaal", True),
          O("leverdatum", "Leverdatum")
        },
        .StandaardKolommen = {"artikel", "omschrijving", "aantal", "eenheid", "eenheidsprijs", "totaal"},
        .Btw = False
      }
    }

    ''' <summary>
    ''' Returns Nothing for an unknown key.
    ''' </summary>
    Public Shared Function Zoek(sleutel As String) As Layoutsoort
      Return Alle.FirstOrDefault(Function(s) s.Sleutel = sleutel)
    End Function

    ''' <summary>
    ''' Returns Nothing when no soort lists this document type.
    ''' </summary>
    Public Shared Function Van(soort As DocumentSoort) As Layoutsoort
      Return Alle.FirstOrDefault(Function(s) s.Documenten.Contains(soort))
    End Function

    ''' <summary>Geeft de lijnkolommen voor het documenttype volgens de
    ''' opgeslagen lay-out, zonder onbekende of dubbele kolommen; zonder
    ''' opgeslagen kolommen gelden de standaardkolommen. De omschrijving
    ''' staat er altijd bij.</summary>
    Public Shared Function Kolommen(stijl As Huisstijl, soort As Layoutsoort) As List(Of LayoutKolom)
      Dim l As New List(Of LayoutKolom)
      If stijl IsNot Nothing AndAlso stijl.Kolommen IsNot Nothing AndAlso stijl.Kolommen.Count > 0 Then
        For Each k In stijl.Kolommen
          ' Keys this soort does not define are dropped. For duplicates the first occurrence wins
          ' and keeps its position.
          If soort.Kolom(k.Sleutel) IsNot Nothing AndAlso
             Not l.Any(Function(x) x.Sleutel = k.Sleutel) Then
            l.Add(k.Kopie)
          End If
        Next
      ElseIf soort.Sleutel = "factuur" AndAlso stijl IsNot Nothing Then
        ' An invoice style with no stored columns is built from the Kolom* flags in this fixed
        ' order. Description, quantity and total always appear. A Nothing style does not come here
        ' and gets StandaardKolommen instead, which has no korting.
        For Each v In {"artikel", "omschrijving", "aantal", "eenheid", "eenheidsprijs", "korting", "btw", "totaal"}
          If v = "omschrijving" OrElse v = "aantal" OrElse v = "totaal" OrElse
             (v = "artikel" AndAlso stijl.KolomArtikel) OrElse
             (v = "eenheid" AndAlso stijl.KolomEenheid) OrElse
             (v = "eenheidsprijs" AndAlso stijl.KolomEenheidsprijs) OrElse
             (v = "korting" AndAlso stijl.KolomKorting) OrElse
             (v = "btw" AndAlso stijl.KolomBtw) Then
            l.Add(New LayoutKolom() With {.Sleutel = v})
          End If
        Next
      Else
        ' These keys are not checked against Kolommen, so every entry in a soort's
        ' StandaardKolommen must be one of that soort's own columns. For example,
        ' werkvoorbereiding relies on "plaats" being added as an extra column.
        l.AddRange(soort.StandaardKolommen.Select(Function(sl) New LayoutKolom() With {.Sleutel = sl}))
      End If
      If Not l.Any(Function(k) k.Sleutel = "omschrijving") Then
        ' Inserted at index 1 so the description lands right after the first column, or at index 0
        ' when the list is empty. Stored {artikel, aantal} becomes {artikel, omschrijving,
        ' aantal}. If every stored key was unknown, the result is only {omschrijving}.
        l.Insert(Math.Min(1, l.Count), New LayoutKolom() With {.Sleutel = "omschrijving"})
      End If
      Return l
    End Function

    ''' <summary>Geeft de kopvelden op de layout voor dit documenttype
    ''' volgens de opgeslagen lay-out, zonder onbekende of dubbele velden;
    ''' zonder opgeslagen velden gelden de standaardvelden.</summary>
    Public Shared Function Kopvelden(stijl As Huisstijl, soort As Layoutsoort) As List(Of String)
      If stijl IsNot Nothing AndAlso stijl.Kopvelden IsNot Nothing AndAlso stijl.Kopvelden.Count > 0 Then
        ' Unknown keys are dropped and Distinct keeps the first occurrence in order. A stored list
        ' whose keys are all unknown returns an empty list, not the defaults.
        Return stijl.Kopvelden.Where(
          Function(v) soort.Kopvelden.Any(Function(o) o.Sleutel = v)).Distinct().ToList()
      End If
      Return soort.StandaardKop.ToList()
    End Function

    ''' <summary>Geeft aan of voor dit bedrijf (Id) de eigen lay-out gebruikt
    ''' wordt; zonder instelling per bedrijf geldt de instelling van de
    ''' hoofdlay-out.</summary>
    Public Shared Function EigenLayout(stijl As Huisstijl, bedrijfId As Integer) As Boolean
      If stijl Is Nothing Then
        Return False
      End If
      Dim bedrijf = If(stijl.PerBedrijf, New List(Of LayoutBedrijf)) _
        .FirstOrDefault(Function(x) x.BedrijfId = bedrijfId AndAlso bedrijfId <> Nothing)
      ' Only the exact Motor values "eigen" and "crystal" override the main setting. Any other
      ' value, including an empty one, behaves as if there were no entry for the company.
      If bedrijf IsNot Nothing AndAlso bedrijf.Motor = "eigen" Then
        Return True
      ElseIf bedrijf IsNot Nothing AndAlso bedrijf.Motor = "crystal" Then
        Return False
      Else
        Return stijl.Gebruiken
      End If
    End Function

    ''' <summary>De Mapping-sleutel voor een documentsoort, gekoppeld aan een
    ''' bedrijf (id groter dan 0).</summary>
    Public Shared Function Sleutel(soort As String, bedrijfId As Integer) As String
      ' Ids of 0 or less give the bare key, so the main layout's key has no '@'.
      ' Sleutel("factuur", 12) gives "factuur@12".
      If bedrijfId <= 0 Then Return soort
      Return String.Format("{0}@{1}", soort, bedrijfId)
    End Function

    ''' <summary>Haalt het bedrijfId terug uit een gecombineerde sleutel, of
    ''' geeft 0 als de sleutel geen bedrijfssleutel is (maw. de
    ''' hoofdlayout).</summary>
    Public Shared Function BedrijfUitSleutel(sleutel As String) As Integer
      ' Nothing is read as "", so IndexOf returns -1 and Substring is never reached on Nothing.
      Dim p = If(sleutel, "").IndexOf("@"c)
      Dim bedrijfId As Integer
      ' The check p <= 0 rejects both a missing '@' (-1) and a leading '@'. "factuur@12" gives 12,
      ' while "factuur" and "factuur@x" give 0.
      If p <= 0 OrElse Not Integer.TryParse(sleutel.Substring(p + 1), bedrijfId) Then Return 0
      Return bedrijfId
    End Function

    ''' <summary>Kiest de toegepaste layoutstijl voor een bedrijf, en geeft
    ''' in de tweede waarde aan of die lay-out gebruikt wordt.</summary>
    Public Shared Function Kies(hoofd As Huisstijl, vanBedrijf As Huisstijl, bedrijfId As Integer) _
                    As (stijl As Huisstijl, isEigen As Boolean)
      ' Eigen stijl van het bedrijf.
      If vanBedrijf IsNot Nothing AndAlso bedrijfId > 0 Then
        ' The company's own style applies only for an id above 0, and its own Gebruiken decides.
        ' The Motor in the main style's PerBedrijf is not consulted on this path.
        Return (vanBedrijf, vanBedrijf.Gebruiken)
      End If
      ' Anders de hoofdstijl.
      Return (hoofd, EigenLayout(hoofd, bedrijfId))
    End Function

    ''' <summary>Maakt de start-lay-out voor een bedrijf: een kopie van de
    ''' hoofdlay-out met het logo van dat bedrijf, zonder lay-outs per
    ''' bedrijf.</summary>
    Public Shared Function NieuwVoorBedrijf(hoofd As Huisstijl, bedrijfId As Integer) As Huisstijl
      ' A missing main style starts from a new Huisstijl, so the result is never Nothing.
      Dim st = If(hoofd, New Huisstijl()).Kopie()
      ' Neem logo van het eigen bedrijf over in de kopie.
      Dim bedrijf = If(st.PerBedrijf, New List(Of LayoutBedrijf)) _
        .FirstOrDefault(Function(x) x.BedrijfId = bedrijfId)
      ' The byte array is cloned, so the new style does not share it with the PerBedrijf entry. An
      ' empty or missing company logo keeps the main logo.
      If bedrijf?.Logo IsNot Nothing AndAlso bedrijf.Logo.Length > 0 Then _
        st.Logo = DirectCast(bedrijf.Logo.Clone(), Byte())
      ' Gebruiken zoals nu voor dit bedrijf ingesteld.
      st.Gebruiken = EigenLayout(hoofd, bedrijfId)
      ' A company's layout carries no per-company entries of its own.
      st.PerBedrijf = Nothing
      Return st
    End Function
  End Class

End Namespace
