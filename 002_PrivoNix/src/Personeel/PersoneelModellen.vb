' Defines the row shown in the employee list, the summary for the detail screen, and the field
' legend for the personnel form. WerknemerKort works out a warning text from the fitness and
' leaving dates, measured against today. PersoneelVelden builds the full list of BeheerVeld
' entries once, through the helpers T, S and Code. Each entry gets a section constant, and that
' section chooses its tab. Veld looks an entry up by column name, and Afleiden writes the derived
' cost price into a BeheerFiche.
Imports PrivoNix.Beheer
Imports PrivoNix.Beheer.VeldSoort

Namespace Personeel
''' <summary>Een werknemer in het lijstoverzicht.</summary>
Public Class WerknemerKort
    Property Id As Integer
    Property Nummer As String = ""
    Property Naam As String = ""
    Property Functie As String = ""
    Property Afdeling As String = ""
    Property Gsm As String = ""
    Property Email As String = ""
    Property InDienst As Date?
    Property UitDienst As Date?
    Property GeschiktTot As Date?
    Property IsActief As Boolean
    Property HeeftLogin As Boolean
    ''' <summary>
    ''' The checks run in a fixed order, so an expired fitness date wins over one that is coming up,
    ''' and both win over a leaving date. Only the date part is compared, so the time of day plays
    ''' no part. Example with today as 10 March: GeschiktTot on 9 March gives "Keuring verlopen",
    ''' and on 9 April (today plus 30) it still gives "Keuring binnenkort".
    ''' </summary>
    Public ReadOnly Property Aandacht As String
        Get
            If GeschiktTot IsNot Nothing AndAlso GeschiktTot.Value.Date < Date.Today Then Return "Keuring verlopen"
            ' Past dates have already returned on the line above, so this line catches only dates
            ' from today up to and including today plus 30 days.
            If GeschiktTot IsNot Nothing AndAlso GeschiktTot.Value.Date <= Date.Today.AddDays(30) Then Return "Keuring binnenkort"
            ' This is reached only when GeschiktTot is empty or more than 30 days away. A leaving
            ' date in the past gives no text, just like one more than 30 days ahead.
            If UitDienst IsNot Nothing AndAlso UitDienst.Value.Date >= Date.Today AndAlso UitDienst.Value.Date <= Date.Today.AddDays(30) Then Return "Gaat uit dienst"
            Return ""
        End Get
    End Property
End Class

''' <summary>Samenvatting van een werknemer op het detailscherm.</summary>
Public Class WerknemerOverzicht
    Property UrenDezeMaand As Double
    Property UrenVorigeMaand As Double
    Property VerlofOpgenomen As Double
    Property VerlofSaldo As Double?
    Property WerkbonnenOpen As Integer
    Property LaatsteWerkdag As Date?
End Class

''' <summary>De velden van een personeelsfiche: hun sectie, soort en enige afleiding.</summary>
Public Module PersoneelVelden
    ''' <summary>Naam van de sectie die een werknemer toont, volgorde van de tabs.</summary>
    Public ReadOnly Property Secties As String() = {"Algemeen", "Werk", "Prijzen", "Loon en sociaal", "Opleiding en medisch"}

    ''' <summary>
    ''' Builds a field without setting Soort, so it keeps the default of BeheerVeld. It also sets no
    ''' Lijst. Unlike S, it does set Verplicht and Breed.
    ''' </summary>
    Private Function T(kolom As String, label As String, sectie As String, Optional uitleg As String = "", Optional verplicht As Boolean = False, Optional breed As Boolean = False) As BeheerVeld
        Return New BeheerVeld With {.Kolom = kolom, .Label = label, .Sectie = sectie, .Uitleg = uitleg, .Verplicht = verplicht, .Breed = breed}
    End Function
    ''' <summary>
    ''' Sets Soort and the list key, but leaves Verplicht and Breed at their defaults. For those,
    ''' the fields use T or set BeheerVeld themselves.
    ''' </summary>
    Private Function S(kolom As String, label As String, soort As VeldSoort, sectie As String,
                       Optional lijst As String = "", Optional uitleg As String = "") As BeheerVeld
        Return New BeheerVeld With {.Kolom = kolom, .Label = label, .Soort = soort, .Lijst = lijst, .Sectie = sectie, .Uitleg = uitleg}
    End Function
    ''' <summary>Keuzeveld uit de codes van het type <paramref name="codetype"/></summary>
    Private Function Code(kolom As String, label As String, codetype As Integer, sectie As String, Optional uitleg As String = "") As BeheerVeld
        ' The list key is "code:" followed by the code type, so codetype 6 gives "code:6". The
        ' functie and department fields pass "code:68" and "code:93" straight to S as Voorstel, so
        ' they use a code list without becoming Keuze.
        Return S(kolom, label, VeldSoort.Keuze, sectie, "code:" & codetype, uitleg)
    End Function

    ''' <summary>Legenda van alle velden: kolom, soort, plaats en (eventueel) keuzelijst. De sectie bepaalt de tab.</summary>
    Public ReadOnly Property Alle As IReadOnlyList(Of BeheerVeld) = MaakVelden()

    ''' <summary>
    ''' The trailing comments such as "' Werk" mark where the next section starts in the list. The
    ''' section itself comes from the argument of each field, not from its position. Vink, Datum and
    ''' the other bare kinds resolve through the Imports of VeldSoort. Memo, NieuwPaswoord and
    ''' Kostprijs are built directly because they need settings that no helper exposes, such as
    ''' AlleenLezen.
    ''' </summary>
    Private Function MaakVelden() As List(Of BeheerVeld)
        Dim v As New List(Of BeheerVeld) From { ' Algemeen
            T("name", "Naam", Algemeen, verplicht:=True),
            T("call_id", "Personeelsnummer", Algemeen, "Uniek; bij een nieuwe werknemer staat het eerstvolgende nummer al ingevuld.", verplicht:=True),
            T("pers_registernr", "Personeelsregisternummer", Algemeen, verplicht:=True),
            S("fl_active", "Actief", Vink, Algemeen),
            T("street", "Straat en nummer", Algemeen, breed:=True),
            Code("country", "Land", 6, Algemeen),
            T("zipcode", "Postcode", Algemeen),
            T("city", "Gemeente", Algemeen),
            Code("language", "Taal", 4, Algemeen),
            T("tel", "Telefoon", Algemeen),
            T("mobile", "GSM", Algemeen),
            T("mobile_private", "GSM privé", Algemeen),
            T("email", "E-mail", Algemeen),
            S("gender", "Geslacht", Keuze, Algemeen, LijstGeslacht),
            S("birthday", "Geboortedatum", Datum, Algemeen),
            T("birthplace", "Geboorteplaats", Algemeen),
            Code("nationality", "Nationaliteit", 33, Algemeen),
            T("rijksregisternr", "Rijksregisternummer", Algemeen),
            T("ident_kaartnr", "Identiteitskaartnummer", Algemeen),
            S("nonemployeelist", "Niet in de lijst van werknemers", Vink, Algemeen, uitleg:="Bv. voor een onderaannemer die toch uren schrijft."),
            T("picture", "Foto (bestand)", Algemeen, "Pad naar een foto, bv. \\server\personeel\jan.jpg.", breed:=True),
            New BeheerVeld With {.Kolom = PersoneelVelden.Memo, .Label = "Memo", .Soort = VeldSoort.Lang, .Sectie = Algemeen, .Breed = True}, ' Werk
            S("in_dienst", "In dienst", Datum, Werk),
            S("uit_dienst", "Uit dienst", Datum, Werk),
            S("functie", "Functie", Voorstel, Werk, "code:68"),
            S("department", "Afdeling", Voorstel, Werk, "code:93"),
            T("paritair_comité", "Paritair comité", Werk),
            Code("looncategorie", "Looncategorie", 35, Werk),
            S("labor_id", "Arbeidscode", Keuze, Werk, LijstArbeid, "De arbeidssoort die standaard bij zijn uren hoort."),
            S("uren_per_week", "Uren per week", Getal, Werk),
            S("aantal_dagen", "Dagen per week", Getal, Werk),
            Code("default_transport", "Vervoer: meestal", 32, Werk),
            S("km_thuis_werk", "Km woon-werk", Getal, Werk),
            S("vehicle", "Wagen", Keuze, Werk, LijstWagen),
            S("vehiclehome", "Wagen mee naar huis", Vink, Werk),
            S("location_id", "Magazijnlocatie (bestelwagen)", Keuze, Werk, LijstLocatie),
            S("showonplanning", "Tonen op de planning", Vink, Werk),
            T("driverslicense", "Rijbewijs", Werk),
            T("signowncar", "Kenteken eigen wagen", Werk),
            T("login", "Login (mobiele app)", Werk, "Waarmee hij aanmeldt in de app op zijn gsm (TALTENIX Mobile)."),
            New BeheerVeld With {.Kolom = PersoneelVelden.NieuwPaswoord, .Label = "Nieuw paswoord (app)", .Sectie = Werk, .Uitleg = "Leeg laten = ongewijzigd."}, ' Prijzen
            S("grossWage", "Bruto-uurloon", Bedrag, Prijzen),
            S("addition", "Werkgeverstoeslag %", Getal, Prijzen),
            New BeheerVeld With {.Kolom = PersoneelVelden.Kostprijs, .Label = "Kostprijs per uur", .Soort = VeldSoort.Bedrag, .Sectie = Prijzen, .AlleenLezen = True,
                                 .Uitleg = "Bruto-uurloon × (1 + toeslag %)."},
            S("salesPrice", "Verkoopprijs per uur", Bedrag, Prijzen),
            S("driver_cp", "Chauffeur met passagier: kost/km", Bedrag, Prijzen),
            S("driver_sp", "Chauffeur met passagier: verkoop/km", Bedrag, Prijzen),
            S("driver_wop_cp", "Chauffeur zonder passagier: kost/km", Bedrag, Prijzen),
            S("driver_wop_sp", "Chauffeur zonder passagier: verkoop/km", Bedrag, Prijzen),
            S("passenger_cp", "Passagier: kost/km", Bedrag, Prijzen),
            S("passenger_sp", "Passagier: verkoop/km", Bedrag, Prijzen),
            S("owncar_cp", "Eigen vervoer: kost/km", Bedrag, Prijzen),
            S("owncar_sp", "Eigen vervoer: verkoop/km", Bedrag, Prijzen),
            T("mealvoucher_cardnumber", "Kaartnummer maaltijdcheques", Prijzen), ' Loon en sociaal
            S("loon", "Loon", Bedrag, Loon),
            Code("loon_per", "Loon per", 39, Loon),
            Code("stelsel", "Stelsel", 40, Loon),
            Code("time", "Tijdsregeling", 41, Loon),
            S("RSZ_plichtig", "RSZ-plichtig", Vink, Loon),
            Code("RSZ_categorie", "RSZ-categorie", 34, Loon),
            T("RSZ_forfait_code", "RSZ forfaitcode", Loon),
            Code("burgerlijke_stand", "Burgerlijke stand", 36, Loon),
            T("naam_echtg", "Naam partner", Loon),
            S("geboortedatum_echtg", "Geboortedatum partner", Datum, Loon),
            T("beroep_echtg", "Beroep partner", Loon),
            Code("echtg_tenlaste", "Partner ten laste", 37, Loon),
            S("kind_tenlaste", "Kinderen ten laste", Getal, Loon),
            S("kind_mindervalide", "Waarvan mindervalide", Getal, Loon),
            S("andere_val_tenlaste", "Andere personen ten laste", Getal, Loon),
            S("andere_minderval_tenlaste", "Waarvan mindervalide", Getal, Loon),
            S("wn_mindervalide", "Werknemer mindervalide", Vink, Loon),
            Code("betaling", "Betaling", 38, Loon),
            T("rekeningnr", "Rekeningnummer (IBAN)", Loon),
            T("rekeninghouder", "Rekeninghouder", Loon),
            T("adres_rekeninghouder", "Adres rekeninghouder", Loon),
            T("postnr_gem_rekeninghouder", "Postcode en gemeente rekeninghouder", Loon),
            T("dimonanr", "Dimona-nummer", Loon),
            T("ziekenfondsnr", "Ziekenfondsnummer", Loon),
            T("gezinsverg_comp_kas", "Kinderbijslagfonds", Loon),
            T("stamnr_comp_kas", "Stamnummer kinderbijslagfonds", Loon),
            S("solidariteitsbijdrage", "Solidariteitsbijdrage", Vink, Loon),
            T("fiscaal_stelsel", "Fiscaal stelsel", Loon),
            S("barema_soc_abon", "Barema sociaal abonnement", Bedrag, Loon),
            T("postnr_werkplaats", "Postcode werkplaats", Loon),
            T("leercontract_nr", "Leercontract nummer", Loon),
            S("begin_leercontract", "Begin leercontract", Datum, Loon),
            S("duur", "Duur leercontract (maanden)", Getal, Loon),
            T("werkvergunning_nr", "Werkvergunning nummer", Loon),
            S("index", "Indexeren", Vink, Loon),
            S("BV_loonberek", "Bedrijfsvoorheffing loonberekening", Vink, Loon),
            S("BV_werkloosh", "Bedrijfsvoorheffing werkloosheid", Vink, Loon),
            S("voorschotlijst", "Op voorschotlijst", Vink, Loon),
            S("juridisch_contract", "Juridisch contract", Vink, Loon),
            T("RSZ_vw", "RSZ vermindering", Loon),
            T("RSZ_vw_vankwart", "RSZ vermindering van kwartaal", Loon),
            T("RSZ_vw_totkwart", "RSZ vermindering tot kwartaal", Loon), ' Opleiding en medisch
            T("education_1", "Opleiding 1", Opleiding),
            T("education_2", "Opleiding 2", Opleiding),
            T("education_3", "Opleiding 3", Opleiding),
            T("qualification_1", "Kwalificatie 1", Opleiding, "Bv. VCA, BA4/BA5, heftruck."),
            T("qualification_2", "Kwalificatie 2", Opleiding),
            T("qualification_3", "Kwalificatie 3", Opleiding),
            T("language_1", "Talenkennis 1", Opleiding),
            T("language_2", "Talenkennis 2", Opleiding),
            T("language_3", "Talenkennis 3", Opleiding),
            T("language_4", "Talenkennis 4", Opleiding),
            T("medical_ability", "Medische geschiktheid", Opleiding),
            S("med_ability_to", "Geschikt tot", Datum, Opleiding, uitleg:="Een maand vooraf verschijnt hij bij 'aandacht' in de lijst."),
            S("medical_ability_by_doctor", "Laatste onderzoek arts", Datum, Opleiding),
            S("medical_ability_by_nurse", "Laatste onderzoek verpleging", Datum, Opleiding),
            T("medicard_number", "Medicard-nummer", Opleiding),
            T("sizeTop", "Maat bovenkleding", Opleiding),
            T("sizeTrousers", "Maat broek", Opleiding),
            S("sizeFoot", "Schoenmaat", Getal, Opleiding)
        }

        ' These loops run after the initializer, so the repeated pairs come at the very end of
        ' Alle, after the Opleiding fields, even though they belong to the Loon section. They add
        ' 10 fields for the fixed amounts (code_vb_1, vb_1 … vb_5) and 6 for the daily allowances,
        ' each code field followed by its amount.
        For n = 1 To 5
            v.Add(T($"code_vb_{n}", $"Code vast bedrag {n}", Loon))
            v.Add(S($"vb_{n}", $"Vast bedrag {n}", Bedrag, Loon))
        Next
        For n = 1 To 3
            v.Add(T($"code_dv_{n}", $"Code dagvergoeding {n}", Loon))
            v.Add(S($"dv_{n}", $"Dagvergoeding {n}", Bedrag, Loon))
        Next

        Return v
    End Function

    ''' <summary>
    ''' The match ignores case, so Veld("GROSSWAGE") finds grossWage. The first match in Alle is
    ''' returned, and Nothing comes back when no column matches. Because the match is exact,
    ''' "language" does not match "language_1".
    ''' </summary>
    Public Function Veld(kolom As String) As BeheerVeld
        Return Alle.FirstOrDefault(Function(v) String.Equals(v.Kolom, kolom, StringComparison.OrdinalIgnoreCase))
    End Function

    ' Secties.
    Public Const Algemeen = "Algemeen"
    ''' <summary>
    ''' These values must be the same as the entries of Secties for the tabs to line up. Note that
    ''' Loon holds "Loon en sociaal" and Opleiding holds "Opleiding en medisch", not the short
    ''' names.
    ''' </summary>
    Public Const Werk As String = "Werk"
    Public Const Prijzen As String = "Prijzen"
    Public Const Loon As String = "Loon en sociaal"
    Public Const Opleiding As String = "Opleiding en medisch"

    ' Afgeleide kolommen: de kostprijs komt altijd uit bruto uurloon en toeslag.
    Public Const Kostprijs As String = "_kostprijs"
    ''' <summary>
    ''' Like Kostprijs, these keys start with an underscore, which sets them apart from every plain
    ''' column name in MaakVelden. They are used as the Kolom of the password field and the memo
    ''' field.
    ''' </summary>
    Public Const NieuwPaswoord As String = "_paswoord"
    Public Const Memo As String = "_memo"
    ''' <summary>De keuzelijsten die meerdere velden gebruiken.</summary>
    Public Const LijstArbeid As String = "arbeid"
    ''' <summary>
    ''' These keys go in as the Lijst of labor_id, location_id, vehicle and gender, unlike the
    ''' "code:n" keys made by Code.
    ''' </summary>
    Public Const LijstLocatie As String = "locatie"
    Public Const LijstWagen As String = "wagen"
    Public Const LijstGeslacht As String = "geslacht"

    ''' <summary>
    ''' The cost is grossWage × (1 + addition / 100), rounded to 4 decimals with the default
    ''' rounding of Math.Round, which rounds a midpoint to even. Example: a grossWage of 20 and an
    ''' addition of 35 give 20 × 1.35 = 27. The result overwrites whatever value "_kostprijs" held,
    ''' which matches the read-only field in Prijzen.
    ''' </summary>
    Public Sub Afleiden(f As BeheerFiche)
        f.Waarden(Kostprijs) = Math.Round(f.Getal("grossWage") * (1 + f.Getal("addition") / 100), 4)
    End Sub

End Module
End Namespace
