' Builds a fixed list of seven admin record definitions: material, labor, equipment,
' subcontracting, elements, catalogs and groups. Each definition names a database table, a menu
' id, its list columns, its form sections and its fields. Small private factories create the
' fields, and shared field groups (sales prices, ledger accounts, the group field) are appended in
' order. Most builders end by passing the finished definition through MetKost, which flags cost
' fields and list columns by column name. Callers read the whole list through Alle, or one
' definition by kind through Van.
Namespace Beheer
''' <summary>De fiches die onder Beheer in het menu staan, en hun velden.</summary>
Public Module BeheerDefinities

    ''' <summary>
    ''' Section names used by several definitions. A field's Sectie must be the same string as an
    ''' entry in its definition's Secties list. Sections used by only one definition, such as
    ''' "Eenheden", are written as literals in both places.
    ''' </summary>
    Private Const Algemeen = "Algemeen"
    Private Const Prijzen = "Prijzen"
    Private Const Boekhouding = "Boekhouding"

    ''' <summary>
    ''' Initialized once, when the module is first used. The BeheerVeld objects, including the Kost
    ''' flags that MetKost sets during the build, are therefore shared by every caller. The order of
    ''' this initializer is the order of the list.
    ''' </summary>
    Public ReadOnly Property Alle As IReadOnlyList(Of BeheerDefinitie) = New List(Of BeheerDefinitie) From {
        Materiaal(), Arbeid(), Materieel(), Onderaanneming(), Element(), Catalogus(), Groep()}

    ''' <summary>
    ''' First throws InvalidOperationException when Alle has no definition of the requested kind.
    ''' </summary>
    Public Function Van(soort As BeheerSoort) As BeheerDefinitie
        Return Alle.First(Function(d) d.Soort = soort)
    End Function

    ''' <summary>De naam van het artikeltype, per type-cijfer (zoals in de code).</summary>
    Public Function TypeNaam(type As Integer) As String
        ' The numbers 1 to 5 are the same ones used in the VoorTypes arrays of the group fields
        ' below. Any other number, for example 9, gives "Type 9" rather than an error.
        Select Case type
            Case 1 : Return "Materiaal"
            Case 2 : Return "Arbeid"
            Case 3 : Return "Materieel"
            Case 4 : Return "Onderaanneming"
            Case 5 : Return "Element"
            Case Else : Return $"Type {type}"
        End Select
    End Function

    ' -- Hulpmiddelen voor het opbouwen van fiches --------------------------------

    Private Function Code(Optional sectie As String = "Algemeen") As BeheerVeld
        ' Mandatory code column call_id, with Hoofdletters set. All seven definitions add it.
        Return New BeheerVeld With {.Kolom = "call_id", .Label = "Code", .Verplicht = True,
                                    .Hoofdletters = True, .Sectie = sectie,
                                    .Uitleg = "De korte code waarmee je het opzoekt en in documenten ingeeft."}
    End Function

    ''' <summary>
    ''' Mandatory, wide description column descr_l1. All seven definitions add it.
    ''' </summary>
    Private Function Omschrijving(Optional sectie As String = "Algemeen") As BeheerVeld
        Return New BeheerVeld With {.Kolom = "descr_l1", .Label = "Omschrijving", .Verplicht = True,
                                    .Sectie = sectie, .Breed = True}
    End Function

    ''' <summary>
    ''' Tekst and the five helpers after it differ only in the VeldSoort they set; Tekst leaves
    ''' Soort at its default. Uitleg defaults to "", so fields without help text get an empty string
    ''' rather than Nothing.
    ''' </summary>
    Private Function Tekst(kolom As String, label As String, sectie As String, Optional uitleg As String = "") As BeheerVeld
        Return New BeheerVeld With {.Kolom = kolom, .Label = label, .Sectie = sectie, .Uitleg = uitleg}
    End Function

    Private Function Bedrag(kolom As String, label As String, sectie As String, Optional uitleg As String = "") As BeheerVeld
        Return New BeheerVeld With {.Kolom = kolom, .Label = label, .Soort = VeldSoort.Bedrag, .Sectie = sectie, .Uitleg = uitleg}
    End Function

    Private Function Getal(kolom As String, label As String, sectie As String, Optional uitleg As String = "") As BeheerVeld
        Return New BeheerVeld With {.Kolom = kolom, .Label = label, .Soort = VeldSoort.Getal, .Sectie = sectie, .Uitleg = uitleg}
    End Function

    Private Function Datum(kolom As String, label As String, sectie As String, Optional uitleg As String = "") As BeheerVeld
        Return New BeheerVeld With {.Kolom = kolom, .Label = label, .Soort = VeldSoort.Datum, .Sectie = sectie, .Uitleg = uitleg}
    End Function

    Private Function Vink(kolom As String, label As String, sectie As String, Optional uitleg As String = "") As BeheerVeld
        Return New BeheerVeld With {.Kolom = kolom, .Label = label, .Soort = VeldSoort.Vink, .Sectie = sectie, .Uitleg = uitleg}
    End Function

    ''' <summary>
    ''' Keuze and Voorstel also take Lijst, the name of the list that supplies the offered values,
    ''' such as "leverancier" or "eenheid".
    ''' </summary>
    Private Function Keuze(kolom As String, label As String, lijst As String, sectie As String, Optional uitleg As String = "") As BeheerVeld
        Return New BeheerVeld With {.Kolom = kolom, .Label = label, .Soort = VeldSoort.Keuze, .Lijst = lijst, .Sectie = sectie, .Uitleg = uitleg}
    End Function

    Private Function Voorstel(kolom As String, label As String, lijst As String, sectie As String, Optional uitleg As String = "") As BeheerVeld
        Return New BeheerVeld With {.Kolom = kolom, .Label = label, .Soort = VeldSoort.Voorstel, .Lijst = lijst, .Sectie = sectie, .Uitleg = uitleg}
    End Function

    ''' <summary>De groep waartoe het item behoort.</summary>
    Private Function Groepveld() As BeheerVeld
        ' group_id, taking its values from the "groep" list. The field is mandatory and always
        ' placed in Algemeen, whatever section the caller uses.
        Return New BeheerVeld With {.Kolom = "group_id", .Label = "Groep", .Soort = VeldSoort.Keuze,
                                    .Lijst = "groep", .Verplicht = True, .Sectie = Algemeen}
    End Function

    ''' <summary>De drie verkoopprijzen, met de btw-code.</summary>
    Private Function Verkoopprijzen(sectie As String) As IEnumerable(Of BeheerVeld)
        ' Builds a new array with new field objects on each call. MetKost can then flag the fields
        ' of one definition without touching another. Only sales_price_1 carries help text.
        Return {Bedrag("sales_price_1", "Verkoopprijs 1", sectie,
                       "Excl. btw. Welke van de drie een klant krijgt, staat op zijn fiche."),
                Bedrag("sales_price_2", "Verkoopprijs 2", sectie),
                Bedrag("sales_price_3", "Verkoopprijs 3", sectie),
                Keuze("vat_code", "Btw-code", "btw", sectie)}
    End Function

    ''' <summary>De velden voor de grootboekrekeningen. Een leeg veld neemt de rekening
    ''' die in de instellingen staat.</summary>
    Private Function Rekeningen() As IEnumerable(Of BeheerVeld)
        ' New objects on every call, for the same reason as Verkoopprijzen. Element keeps only the
        ' first two entries with Take(2), so project_stage must stay last.
        Return {Voorstel("account_sales", "Grootboekrekening verkoop", "rek_verkoop", Boekhouding,
                         "Leeg = de rekening uit de instellingen."),
                Voorstel("account_purchase", "Grootboekrekening aankoop", "rek_aankoop", Boekhouding),
                Keuze("project_stage", "Projectfase", "fase", Boekhouding, "Voor de opvolging per fase in een project.")}
    End Function

    ''' <summary>
    ''' Each tuple becomes one list column. Sql is a column expression on the alias "t", and Bedrag
    ''' marks amount columns; for example ("Kostprijs", "t.costprice", True).
    ''' </summary>
    Private Function Lijst(ParamArray k() As (Label As String, Sql As String, Bedrag As Boolean)) As List(Of BeheerLijstKolom)
        Return k.Select(Function(x) New BeheerLijstKolom With {.Label = x.Label, .Sql = x.Sql, .Bedrag = x.Bedrag}).ToList()
    End Function

    ''' <summary>Markeer de velden en lijstkolommen die tot de kostprijs behoren:
    ''' in een samengesteld item vul je die niet zelf in, maar rekent TALTENIX ze uit.</summary>
    Private Function MetKost(d As BeheerDefinitie, ParamArray kolommen As String()) As BeheerDefinitie
        ' Case-insensitive, so "CostPrice" would match the column costprice. Names with no
        ' matching field are ignored.
        Dim kost = New HashSet(Of String)(kolommen, StringComparer.OrdinalIgnoreCase)
        For Each v In d.Velden.Where(Function(x) kost.Contains(x.Kolom))
            v.Kost = True
        Next
        ' A list column is matched by removing "t." from its Sql, so "t.costprice" matches
        ' costprice. Computed expressions such as CONVERT(...) or CAST(...) never match.
        For Each k In d.Kolommen.Where(Function(x) kost.Contains(x.Sql.Replace("t.", "")))
            k.Kost = True
        Next
        ' Returns the same object it was given, so a builder can end with Return MetKost(d, ...).
        Return d
    End Function

    Private Function Materiaal() As BeheerDefinitie
        ' Secties holds every section string the fields below use, and each field's Sectie is one
        ' of these strings. Kolommen shows the unit, cost price and first sales price.
        Dim d = New BeheerDefinitie With {.Soort = BeheerSoort.Materiaal, .Titel = "Materiaal", .Enkelvoud = "artikel",
            .Tabel = "TALTENIX.material", .MenuId = 3, .MetGroep = True, .MetCatalogus = True, .GroteTabel = True,
            .Uitleg = "Artikels per catalogus en groep. Zoek op code, tweede code (bv. EAN), referentie of een woord uit de omschrijving.",
            .Kolommen = Lijst(("Eenheid", "t.unit", False), ("Kostprijs", "t.costprice", True), ("Verkoopprijs 1", "t.sales_price_1", True)),
            .Secties = New List(Of String)(New String() {Algemeen, Prijzen, "Eenheden", "Arbeid", "Bijdragen", Boekhouding})}
        ' The catalog field is built inline because Keuze cannot set Verplicht. The price date is
        ' built inline because Datum cannot set AlleenLezen.
        d.Velden.AddRange({Code(Algemeen),
            Omschrijving(Algemeen),
            Tekst("call_id2", "Tweede code", Algemeen, "Bv. de EAN-code of de code van de leverancier."),
            Tekst("ref", "Eigen referentie", Algemeen),
            New BeheerVeld With {.Kolom = "catalog_id", .Label = "Catalogus", .Soort = VeldSoort.Keuze,
                                 .Lijst = "catalogus", .Sectie = Algemeen, .Verplicht = True},
            Groepveld(),
            Keuze("vendor_id", "Fabrikant", "fabrikant", Algemeen),
            Keuze("supplier_id", "Leverancier", "leverancier", Algemeen),
            Vink("fl_current", "Courant artikel", Algemeen, "Courante artikels komen eerst bij het zoeken in documenten."),
            Vink("fl_stock", "Stockartikel", Algemeen, "Wordt in voorraad bijgehouden. In Voorraad verschijnt het artikel pas na de eerste boeking (ontvangst van een bestelbon, inventaris of beginvoorraad)."),
            Bedrag("catalog_price", "Catalogusprijs", Prijzen, "Bruto prijs van de leverancier."),
            Getal("discount", "Korting (%)", Prijzen, "Kostprijs = catalogusprijs min deze korting; past zich vanzelf aan."),
            Bedrag("costprice", "Kostprijs", Prijzen, "Netto aankoopprijs."),
            New BeheerVeld With {.Kolom = "date", .Label = "Prijsdatum", .Soort = VeldSoort.Datum, .Sectie = Prijzen,
                                 .AlleenLezen = True, .Uitleg = "Wordt vandaag als je een prijs wijzigt, zoals in TALTENIX."}})
        ' Added after costprice, so all Prijzen fields stay together in Velden.
        d.Velden.AddRange(Verkoopprijzen(Prijzen))
        d.Velden.AddRange({Voorstel("unit", "Eenheid", "eenheid", "Eenheden"),
            Voorstel("order_unit", "Besteleenheid", "eenheid", "Eenheden"),
            Getal("unitpack", "Verpakt per", "Eenheden"),
            Getal("sell_quantity", "Verkocht per", "Eenheden"),
            Keuze("labor_id", "Arbeidscode", "arbeid", "Arbeid", "Arbeid die bij dit artikel hoort, bv. voor de plaatsing."),
            Getal("norm", "Norm (uur per eenheid)", "Arbeid"),
            Bedrag("labor_c_price", "Loonkost per uur", "Arbeid"),
            Bedrag("recupel_excl", "Recupel", "Bijdragen", "Bedragen per eenheid, excl. btw; komen bij de prijs op documenten."),
            Bedrag("auvibel", "Auvibel", "Bijdragen"),
            Bedrag("bebat", "Bebat", "Bijdragen")})
        ' Ledger fields come last, including project_stage.
        d.Velden.AddRange(Rekeningen())
        ' Flags catalog_price, costprice, discount and labor_c_price. Of the list columns, only
        ' "t.costprice" is flagged; unit and sales_price_1 are not.
        Return MetKost(d, "catalog_price", "costprice", "discount", "labor_c_price")
    End Function

    Private Function Arbeid() As BeheerDefinitie
        ' No MetGroep and no Groepveld: labor codes are not placed in a group.
        Dim d = New BeheerDefinitie With {.Soort = BeheerSoort.Arbeid, .Titel = "Arbeid", .Enkelvoud = "arbeidscode",
            .Tabel = "TALTENIX.labor", .MenuId = 2,
            .Uitleg = "Soorten werk met hun loonkost en verkoopprijzen per uur.",
            .Kolommen = Lijst(("Eenheid", "t.unit", False), ("Loonkost", "t.labor_c_price", True), ("Verkoopprijs 1", "t.sales_price_1", True)),
            .Secties = New List(Of String)(New String() {Algemeen, Prijzen, Boekhouding})}
        d.Velden.AddRange({Code(Algemeen),
            Omschrijving(Algemeen),
            Tekst("ref", "Eigen referentie", Algemeen),
            Datum("date", "Datum", Algemeen),
            Voorstel("unit", "Eenheid", "eenheid", Algemeen),
            Getal("norm", "Norm (uur)", Algemeen),
            Bedrag("labor_c_price", "Loonkost per uur", Prijzen)})
        d.Velden.AddRange(Verkoopprijzen(Prijzen))
        d.Velden.AddRange(Rekeningen())
        ' Flags labor_c_price as a field and also its "t.labor_c_price" list column.
        Return MetKost(d, "labor_c_price")
    End Function

    Private Function Materieel() As BeheerDefinitie
        ' The "Geldig tot" column is a CONVERT with style 103 (dd/mm/yyyy), so MetKost cannot
        ' match it. Only "t.costprice" can be flagged among the columns.
        Dim d = New BeheerDefinitie With {.Soort = BeheerSoort.Materieel, .Titel = "Materieel", .Enkelvoud = "materieel",
            .Tabel = "TALTENIX.equipment", .MenuId = 5, .MetGroep = True,
            .Uitleg = "Machines, gereedschap en voertuigen: wie heeft het, waar staat het en wanneer moet het gekeurd worden.",
            .Kolommen = Lijst(("Merk", "t.brand", False), ("Geldig tot", "CONVERT(nvarchar(10), t.date_valid_to, 103)", False), ("Kostprijs", "t.costprice", True)),
            .Secties = New List(Of String)(New String() {Algemeen, "Toestel", "Keuring", Prijzen, Boekhouding})}
        ' The purchase, inspection and location data go in the sections Toestel and Keuring, both
        ' listed in Secties above.
        d.Velden.AddRange({Code(Algemeen),
            Omschrijving(Algemeen),
            Tekst("call_id2", "Tweede code", Algemeen),
            Tekst("ref", "Eigen referentie", Algemeen),
            Groepveld(),
            Voorstel("unit", "Eenheid", "eenheid", Algemeen, "Waarin het verhuurd of aangerekend wordt, bv. dag of uur."),
            Datum("date", "Datum", Algemeen),
            Tekst("brand", "Merk", "Toestel"),
            Tekst("type", "Type", "Toestel"),
            Tekst("serial", "Serienummer", "Toestel"),
            Tekst("location", "Bewaarplaats", "Toestel"),
            Keuze("owner", "Verantwoordelijke", "werknemer", "Toestel"),
            Keuze("supplier_id", "Leverancier", "leverancier", "Toestel"),
            Datum("purchase_date", "Aankoopdatum", "Toestel"),
            Datum("date_received", "Ontvangen op", "Toestel"),
            Datum("date_last_ctrl", "Laatste keuring", "Keuring"),
            Getal("months_to_ctrl", "Keuren om de … maanden", "Keuring"),
            Datum("date_valid_to", "Keuring geldig tot", "Keuring"),
            Tekst("control_id", "Keuringsnummer", "Keuring"),
            Bedrag("purchase_price", "Aankoopprijs", Prijzen),
            Bedrag("costprice", "Kostprijs", Prijzen, "Per eenheid, voor de nacalculatie.")})
        d.Velden.AddRange(Verkoopprijzen(Prijzen))
        d.Velden.AddRange(Rekeningen())
        ' Flags costprice and purchase_price. Of the list columns, "t.costprice" is flagged;
        ' purchase_price has no column.
        Return MetKost(d, "costprice", "purchase_price")
    End Function

    Private Function Onderaanneming() As BeheerDefinitie
        ' The subcontractor is chosen from the "leverancier" list, under the label Onderaannemer.
        Dim d = New BeheerDefinitie With {.Soort = BeheerSoort.Onderaanneming, .Titel = "Onderaanneming",
            .Enkelvoud = "onderaanneming", .Tabel = "TALTENIX.subcontract", .MenuId = 4, .MetGroep = True,
            .Uitleg = "Werk dat je laat uitvoeren door een onderaannemer, met zijn prijs en je eigen verkoopprijzen.",
            .Kolommen = Lijst(("Eenheid", "t.unit", False), ("Kostprijs", "t.costprice", True), ("Verkoopprijs 1", "t.sales_price_1", True)),
            .Secties = New List(Of String)(New String() {Algemeen, Prijzen, "Arbeid", Boekhouding})}
        d.Velden.AddRange({Code(Algemeen),
            Omschrijving(Algemeen),
            Tekst("ref", "Eigen referentie", Algemeen),
            Groepveld(),
            Keuze("supplier_id", "Onderaannemer", "leverancier", Algemeen),
            Voorstel("unit", "Eenheid", "eenheid", Algemeen),
            Datum("date", "Datum", Algemeen),
            Bedrag("costprice", "Kostprijs", Prijzen, "Wat de onderaannemer aanrekent, per eenheid.")})
        d.Velden.AddRange(Verkoopprijzen(Prijzen))
        ' Own labor that goes with the subcontracted work, in the Arbeid section listed in
        ' Secties.
        d.Velden.AddRange({Keuze("labor_id", "Arbeidscode", "arbeid", "Arbeid", "Eigen arbeid die erbij hoort, bv. begeleiding."),
            Getal("norm", "Norm (uur per eenheid)", "Arbeid"),
            Bedrag("labor_c_price", "Loonkost per uur", "Arbeid")})
        d.Velden.AddRange(Rekeningen())
        ' Flags costprice and labor_c_price. The "Kostprijs" list column is flagged through
        ' "t.costprice".
        Return MetKost(d, "costprice", "labor_c_price")
    End Function

    Private Function Element() As BeheerDefinitie
        ' Kolommen is empty, so MetKost flags only fields here. BredeFiche is set only for this
        ' definition.
        Dim d = New BeheerDefinitie With {.Soort = BeheerSoort.Element, .Titel = "Elementen", .Enkelvoud = "element",
            .Tabel = "TALTENIX.element", .MenuId = 6, .BredeFiche = True, .MetGroep = True,
            .Uitleg = "Samengestelde posten: materiaal, arbeid, materieel en onderaanneming in één code, bv. voor offertes.",
            .Kolommen = New List(Of BeheerLijstKolom),
            .Secties = New List(Of String)(New String() {Algemeen, "Kostprijs", Prijzen, Boekhouding})}
        ' costprice_labor and costprice are built inline as read-only because
        ' BeheerRegels.NaWijziging fills them. Changing norm or any cost part recomputes labor as
        ' labor_c_price × norm, and the total as the sum of the four parts. For example, norm 2 at
        ' 40 per hour with material 100 gives labor 80 and a total of 180.
        d.Velden.AddRange({Code(Algemeen),
            Omschrijving(Algemeen),
            Tekst("call_id2", "Tweede code", Algemeen),
            Tekst("ref", "Eigen referentie", Algemeen),
            Groepveld(),
            Voorstel("unit", "Eenheid", "eenheid", Algemeen),
            Datum("date", "Datum", Algemeen),
            Vink("fl_current", "Courant element", Algemeen),
            Bedrag("costprice_material", "Materiaal", "Kostprijs", "Enkel in te vullen bij een element zonder samenstelling; anders rekent TALTENIX dit uit."),
            Getal("norm", "Norm (uur)", "Kostprijs"),
            Bedrag("labor_c_price", "Loonkost per uur", "Kostprijs"),
            New BeheerVeld With {.Kolom = "costprice_labor", .Label = "Arbeid (norm × loonkost)", .Soort = VeldSoort.Bedrag,
                                 .Sectie = "Kostprijs", .AlleenLezen = True},
            Bedrag("costprice_equipment", "Materieel", "Kostprijs"),
            Bedrag("costprice_subcontract", "Onderaanneming", "Kostprijs"),
            New BeheerVeld With {.Kolom = "costprice", .Label = "Totale kostprijs", .Soort = VeldSoort.Bedrag,
                                 .Sectie = "Kostprijs", .AlleenLezen = True}})
        d.Velden.AddRange(Verkoopprijzen(Prijzen))
        ' Keeps the two account fields and drops project_stage.
        d.Velden.AddRange(Rekeningen().Take(2))
        ' All six cost columns are flagged, including the two read-only computed ones.
        Return MetKost(d, "costprice_material", "labor_c_price", "costprice_labor",
                       "costprice_equipment", "costprice_subcontract", "costprice")
    End Function

    Private Function Catalogus() As BeheerDefinitie
        ' The brackets quote the table name as a T-SQL identifier, as with [group]. The definition
        ' has only the Algemeen section and no list columns, and it is returned without MetKost.
        Dim d = New BeheerDefinitie With {.Soort = BeheerSoort.Catalogus, .Titel = "Catalogi", .Enkelvoud = "catalogus",
            .Tabel = "TALTENIX.[catalog]", .MenuId = 7,
            .Uitleg = "Materiaal zit in een catalogus (meestal één per leverancier of prijslijst), en daarbinnen in groepen.",
            .Kolommen = New List(Of BeheerLijstKolom),
            .Secties = New List(Of String)(New String() {Algemeen})}
        d.Velden.AddRange({Code(Algemeen),
            Omschrijving(Algemeen),
            Vink("fl_show_in_library", "Tonen in de bibliotheek", Algemeen, "De artikels van deze catalogus zijn te kiezen in documenten.")})
        Return d
    End Function

    Private Function Groep() As BeheerDefinitie
        ' The factor list columns are CASTs to nvarchar with Bedrag False. The definition is not
        ' passed through MetKost, so no cost flags are set.
        Dim d = New BeheerDefinitie With {.Soort = BeheerSoort.Groep, .Titel = "Groepen", .Enkelvoud = "groep",
            .Tabel = "TALTENIX.[group]", .MenuId = 8,
            .Uitleg = "Groepen delen materiaal, materieel, onderaanneming en elementen in. De factoren rekenen verkoopprijzen uit de kostprijs.",
            .Kolommen = Lijst(("Factor 1", "CAST(t.salesprice_1 AS nvarchar(20))", False), ("Factor 2", "CAST(t.salesprice_2 AS nvarchar(20))", False)),
            .Secties = New List(Of String)(New String() {Algemeen, "Prijsfactoren", "Kortingen"})}
        ' VoorTypes holds the type numbers of TypeNaam that a field applies to. For example,
        ' catalog_id, fl_catalog_price and discount apply only to 1, and factor_labor applies to
        ' 1, 2 and 5. type_id is read-only. Fields without VoorTypes carry no type restriction
        ' here.
        d.Velden.AddRange({New BeheerVeld With {.Kolom = "type_id", .Label = "Soort", .Soort = VeldSoort.Keuze,
                                                .Lijst = "arttype", .Sectie = Algemeen, .AlleenLezen = True},
            New BeheerVeld With {.Kolom = "catalog_id", .Label = "Catalogus", .Soort = VeldSoort.Keuze,
                                 .Lijst = "catalogus", .Sectie = Algemeen, .Verplicht = True, .VoorTypes = {1}},
            Code(Algemeen),
            Omschrijving(Algemeen),
            New BeheerVeld With {.Kolom = "fl_catalog_price", .Label = "Catalogusprijs overnemen", .Soort = VeldSoort.Vink,
                                 .Sectie = Algemeen, .VoorTypes = {1}},
            Getal("salesprice_1", "Factor verkoopprijs 1", "Prijsfactoren", "Verkoopprijs = kostprijs × factor."),
            Getal("salesprice_2", "Factor verkoopprijs 2", "Prijsfactoren"),
            Getal("salesprice_3", "Factor verkoopprijs 3", "Prijsfactoren"),
            New BeheerVeld With {.Kolom = "factor_material", .Label = "Factor materiaal", .Soort = VeldSoort.Getal,
                                 .Sectie = "Prijsfactoren", .VoorTypes = {1, 5}},
            New BeheerVeld With {.Kolom = "factor_labor", .Label = "Factor arbeid", .Soort = VeldSoort.Getal,
                                 .Sectie = "Prijsfactoren", .VoorTypes = {1, 2, 5}},
            New BeheerVeld With {.Kolom = "factor_equipment", .Label = "Factor materieel", .Soort = VeldSoort.Getal,
                                 .Sectie = "Prijsfactoren", .VoorTypes = {3, 5}},
            New BeheerVeld With {.Kolom = "factor_subcontract", .Label = "Factor onderaanneming", .Soort = VeldSoort.Getal,
                                 .Sectie = "Prijsfactoren", .VoorTypes = {4, 5}},
            New BeheerVeld With {.Kolom = "discount", .Label = "Korting (%)", .Soort = VeldSoort.Getal,
                                 .Sectie = "Kortingen", .VoorTypes = {1}},
            Getal("reduction_1", "Kortingsgroep 1 (%)", "Kortingen", "Korting voor klanten in kortingsgroep 1, enz."),
            Getal("reduction_2", "Kortingsgroep 2 (%)", "Kortingen"),
            Getal("reduction_3", "Kortingsgroep 3 (%)", "Kortingen"),
            Getal("reduction_4", "Kortingsgroep 4 (%)", "Kortingen"),
            Getal("reduction_5", "Kortingsgroep 5 (%)", "Kortingen")})
        ' Returned without MetKost; groups hold no cost fields.
        Return d
    End Function

End Module
End Namespace
