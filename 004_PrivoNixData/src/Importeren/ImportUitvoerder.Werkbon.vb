' Imports one source row as a work order within the ImportUitvoerder partial class. It validates
' the row, resolves the customer and finds an existing work order by reference or number, then
' applies header fields, a delivery address, lines and a project link. The shared Ronde object
' carries state across the rows of one run: Gezien maps search keys to work order numbers, and
' Artikels caches article lookups by code. The profile's Modus decides whether existing or missing
' work orders are skipped, and schrijven separates a real save from a preview. Every outcome,
' including skips and errors, is returned as an ImportRijUitkomst rather than thrown.
Option Strict Off
Imports System.Globalization
Imports PrivoNix.Documenten
Imports PrivoNix.Importeren
Imports PrivoNix.Relaties
Imports Dapper

Namespace Importeren

    Partial Public Class ImportUitvoerder

        ''' <summary>Verwerkt een rij van de brontabel als werkbon.</summary>
        Private Async Function WerkbonRijAsync(p As ImportProfiel, huidigeRonde As Ronde, r As ImportRecord, schrijven As Boolean) As Task(Of ImportRijUitkomst)

            '—de sleutel (met mapping):
            Dim sleutelraw = If(p.Sleutel <> "", MappedValue(p, r, p.Sleutel), "")
            ' Header values are validated with an empty prefix, while the lines below use "lijn".
            ' Any error stops the row before any customer or database lookup.
            Dim fouten = WaardeFouten(p, huidigeRonde, r, "")
            If fouten.Count > 0 Then
                Return Fout(r, sleutelraw, String.Join(" ", fouten))
            End If

            '—klant/relatie:
            Dim klantZoeken = (p.Sleutel <> "nummer" OrElse p.Modus <> "bijwerken")
            Dim klant As (id As Integer, naam As String, fout As String) = (0, "", "")
            If {"klantnummer", "klantbtw", "klantemail", "klantid", "klantnaam"}.Any(Function(s) p.Sleutel = s) OrElse klantZoeken Then
                klant = Await KlantAsync(p, huidigeRonde, r)
                If klant.fout <> "" Then Return Fout(r, sleutelraw, klant.fout)
            End If

            '—de bestaande werkbon zoeken (eerst bij de rijen erboven):
            Dim werkbonId = ""
            Dim gezien = False
            Dim zoekRef = ""
            If p.Sleutel <> "" AndAlso sleutelraw <> "" Then
                ' For a reference key the customer id is put in front, so equal references of
                ' different customers stay apart: customer 42 with reference " A-7 " gives
                ' "42|A-7". For a number key the trimmed number is used alone.
                zoekRef = If(p.Sleutel = "referentie", klant.id.ToString(CultureInfo.InvariantCulture) & "|", "") & sleutelraw.Trim
                Dim eerder As String = Nothing
                ' A key already handled earlier in this run is taken from Gezien without a query,
                ' so duplicate rows reach the same work order.
                If huidigeRonde.Gezien.TryGetValue(zoekRef, eerder) Then
                    gezien = True
                    werkbonId = eerder
                Else
                    Using conn = Await _services.Database.OpenAsync()
                        If p.Sleutel = "referentie" Then
                            ' de nieuwste niet-geannuleerde werkbon met die referentie bij de klant:
                            werkbonId = If(Await conn.QueryFirstOrDefaultAsync(Of String)(
                                "SELECT TOP (1) id FROM TALTENIX.workdoc WHERE relation_id = @klant AND LTRIM(RTRIM(ref_cust)) = @ref AND ISNULL(fl_canceled, 0) = 0 ORDER BY ts_crea DESC, id DESC",
                                New With {.klant = klant.id, .ref = sleutelraw.Trim}), "")

                        ElseIf p.Sleutel = "nummer" Then
                            ' Returns the id itself when that row exists and "" otherwise, so a
                            ' number only counts as found if the row is present.
                            werkbonId = If(Await conn.QueryFirstOrDefaultAsync(Of String)(
                                "SELECT id FROM TALTENIX.workdoc WHERE id = @nr",
                                New With {.nr = sleutelraw.Trim}), "")
                        End If

                    End Using
                End If
            End If

            ' Modus "toevoegen" skips existing work orders and "bijwerken" skips missing ones. Any
            ' other mode handles both.
            Dim bestaat = werkbonId <> "" OrElse gezien
            If bestaat AndAlso p.Modus = "toevoegen" Then
                Return New ImportRijUitkomst With {.Nummer = r.Nummer, .Sleutel = sleutelraw, .Actie = "overgeslagen", .Id = werkbonId, .Melding = If(gezien, "Staat al in een rij erboven.", $"Bestaat al (werkbon {werkbonId}); enkel nieuwe worden toegevoegd.")}
            End If
            If Not bestaat AndAlso p.Modus = "bijwerken" Then
                Return New ImportRijUitkomst With {.Nummer = r.Nummer, .Sleutel = sleutelraw, .Actie = "overgeslagen", .Melding = If(sleutelraw = "", "De sleutel is leeg.", "Niet gevonden; enkel bestaande worden bijgewerkt.")}
            End If

            ' A row seen earlier is never new, even when its stored number is empty. Such a row
            ' gets a work order from NieuwAsync that is not passed to NieuweWerkbon and takes no
            ' lines.
            Dim nieuw = (werkbonId = "" AndAlso Not gezien)

            Dim bon As Werkbon
            If werkbonId <> "" Then
                bon = Await _services.Werkbonnen.HaalAsync(werkbonId)
                If bon Is Nothing Then Return Fout(r, sleutelraw, $"Werkbon {werkbonId} bestaat niet meer.")
                ' A non-empty Vergrendeld text means the work order is locked. The row is then
                ' skipped rather than reported as an error, and that text is shown in the message.
                If bon.Vergrendeld <> "" Then Return New ImportRijUitkomst With {.Nummer = r.Nummer, .Sleutel = sleutelraw, .Actie = "overgeslagen", .Id = werkbonId, .Melding = $"Werkbon {werkbonId} is {bon.Vergrendeld}."}
                ' This check runs only when a customer was resolved, so with an update by number
                ' the work order keeps its own customer unchecked.
                If klant.id <> 0 AndAlso bon.RelatieId <> klant.id Then Return Fout(r, sleutelraw, $"Werkbon {werkbonId} is van een andere klant ({bon.Naam}).")
            Else
                bon = Await _services.Werkbonnen.NieuwAsync(klant.id)
                If bon Is Nothing Then Return Fout(r, sleutelraw, "De klant bestaat niet meer.")
                ' The callback fires only for a work order that did not exist before this row.
                If nieuw Then _services.NieuweWerkbon?.Invoke(bon)
            End If

            '—de handtekening van voor de wijzigingen:
            Dim oudeHandtekening = WerkbonHandtekening(bon)

            Dim meldingen As New List(Of String)
            If nieuw AndAlso LegeSleutel(p, huidigeRonde, sleutelraw) <> "" Then meldingen.Add(LegeSleutel(p, huidigeRonde, sleutelraw))

            '—de opzoeklijsten voor de koptekst:
            Dim keuzes = Await WerkbonkeuzesAsync(huidigeRonde)

            '—de koptekstvelden:
            Dim veld = Sub(naam As String, zet As Action(Of String))
                           ' Empty mapped values are ignored, so a blank cell never clears a field
                           ' that already has content.
                           Dim waarde = MappedValue(p, r, naam)
                           If waarde <> "" Then zet(waarde)
                       End Sub
            veld("datum", Sub(v) WerkbonDatum(p, huidigeRonde, r, "", bon, v))
            veld("referentie", Sub(v) WerkbonRef(p, huidigeRonde, r, "", bon, v))
            veld("omschrijving", Sub(v) WerkbonOms(p, huidigeRonde, r, "", bon, v))
            veld("opmerking", Sub(v) WerkbonOpm(p, huidigeRonde, r, "", bon, v))
            veld("interneopmerking", Sub(v) WerkbonInternOpm(p, huidigeRonde, r, "", bon, v))
            veld("onzereferentie", Sub(v) WerkbonOnsref(p, huidigeRonde, r, "", bon, v))
            veld("contactpersoon", Sub(v) WerkbonContact(p, huidigeRonde, r, "", bon, v))
            veld("email", Sub(v) WerkbonMail(p, huidigeRonde, r, "", bon, v))
            veld("afspraakvan", Sub(v) WerkbonAfspraakvan(p, huidigeRonde, r, "", bon, v))
            veld("afspraaktot", Sub(v) WerkbonAfspraaktot(p, huidigeRonde, r, "", bon, v))
            ' Status and technician are resolved through the keuzes lists loaded above, unlike the
            ' other header setters.
            veld("status", Sub(v) WerkbonStatus(p, huidigeRonde, r, "", bon, v, keuzes))
            veld("technieker", Sub(v) WerkbonTechnieker(p, huidigeRonde, r, "", bon, v, keuzes))
            veld("inaanvraag", Sub(v) WerkbonInaanvraag(p, huidigeRonde, r, "", bon, v))
            veld("gepland", Sub(v) WerkbonGepland(p, huidigeRonde, r, "", bon, v))
            veld("extra1", Sub(v) WerkbonExtra1(p, huidigeRonde, r, "", bon, v))
            veld("extra2", Sub(v) WerkbonExtra2(p, huidigeRonde, r, "", bon, v))
            veld("extra3", Sub(v) WerkbonExtra3(p, huidigeRonde, r, "", bon, v))

            '—leveringsadres van de klant:
            Dim levAdr = MappedValue(p, r, "leveringsadres")
            If levAdr <> "" AndAlso bon.RelatieId <> 0 Then
                ' The address is matched on its trimmed name, case-sensitively. When nothing
                ' matches, the work order keeps its current address and the row only gets a
                ' warning.
                Dim adr = (Await _services.RelatieDetails.LeveringsadressenAsync(bon.RelatieId, False)).FirstOrDefault(Function(x) x.Naam.Trim = levAdr.Trim)
                If adr Is Nothing Then
                    meldingen.Add($"Leveringsadres '{levAdr}' niet gevonden bij de klant: het standaardadres blijft.")
                Else
                    bon.LeveringsadresVolgnr = adr.Volgnr

                End If
            End If

            If fouten.Count > 0 Then Return Fout(r, sleutelraw, String.Join(" ", fouten))

            '—de lijnen (enkel op een nieuwe werkbon):
            Dim rijen = Elementen(p, r, "lijn")
            Dim aantal = 0
            ' Lines are added only to a new work order. On an existing one, the warning appears
            ' only if some line carries a code or a description.
            If rijen.Count > 0 AndAlso Not nieuw Then
                If rijen.Any(Function(x) MappedValue(p, x, "lijn.artikelcode").Trim <> "" OrElse MappedValue(p, x, "lijn.omschrijving") <> "") Then
                    meldingen.Add("De lijnen zijn niet overgenomen: lijnen komen enkel op een nieuwe werkbon.")
                End If
            ElseIf nieuw Then
                For Each w In rijen
                    Dim lijnFouten = WaardeFouten(p, huidigeRonde, w, "lijn")
                    ' One faulty line rejects the whole row before anything is saved, and the
                    ' message names the line number.
                    If lijnFouten.Count > 0 Then Return Fout(r, sleutelraw, $"Lijn {w.Nummer}: {String.Join(" ", lijnFouten)}")

                    Dim code = MappedValue(p, w, "lijn.artikelcode").Trim
                    Dim omschr = MappedValue(p, w, "lijn.omschrijving")
                    Dim aantalTekst = MappedValue(p, w, "lijn.aantal")
                    Dim prijs = MappedValue(p, w, "lijn.prijs")
                    If code = "" AndAlso omschr = "" Then Continue For
                    ' When Getal yields Nothing, the quantity defaults to 1 for a line with an
                    ' article code and to 0 for a free text line, so code "X1" with an empty
                    ' quantity becomes 1.
                    Dim aantalGetal = ImportRegels.Getal(aantalTekst) : Dim lijnAantal = CDbl(If(aantalGetal, If(code <> "", 1D, 0D)))
                    Dim regel As DocumentLijn = Nothing
                    If code <> "" Then
                        Dim gevondenArtikel As Artikel = Nothing
                        ' Each code is looked up once per run. The cache also stores Nothing, so
                        ' an unknown code is not searched again.
                        If Not huidigeRonde.Artikels.TryGetValue(code, gevondenArtikel) Then
                            '—eerst exact op de code (hoogstens 20), dan de snelle zoekopdracht
                            '  met de prijsbepaling van de werkbon:
                            Dim exacteIds As List(Of Integer)
                            Using conn = Await _services.Database.OpenAsync()
                                exacteIds = (Await conn.QueryAsync(Of Integer)(
                                    "SELECT TOP (20) id FROM TALTENIX.material WHERE call_id = @code OR call_id2 = @code OR ref = @code",
                                    New With {.code = code})).ToList()
                            End Using
                            If exacteIds.Count > 0 Then
                                ' The fast search returns the article priced for this customer and
                                ' for the work order's price determination. Only a hit whose id is
                                ' among the exact matches is accepted, so an exact match outside
                                ' the 50 results leaves the line free.
                                Dim mogelijk = Await _services.Artikelen.ZoekSnelAsync(code, bon.RelatieId, 50, Nothing, bon.Prijsbepaling, 0)
                                gevondenArtikel = mogelijk.FirstOrDefault(Function(x) exacteIds.Contains(x.Id))
                            End If
                            huidigeRonde.Artikels(code) = gevondenArtikel

                        End If

                        If gevondenArtikel IsNot Nothing Then
                            regel = New DocumentLijn() With {.ArtikelId = gevondenArtikel.Id, .ArtikelType = 1, .Artikelcode = gevondenArtikel.Artikelcode}
                            regel.Omschrijving = If(omschr <> "", omschr, gevondenArtikel.Omschrijving)
                            regel.Aantal = lijnAantal
                            regel.Eenheid = gevondenArtikel.Eenheid

                            regel.Eenheidsprijs = gevondenArtikel.Prijs
                            regel.Catalogusprijs = gevondenArtikel.Catalogusprijs
                            regel.Kostprijs = gevondenArtikel.Kostprijs
                            regel.Bijdragen = gevondenArtikel.Bijdragen
                            regel.BtwCode = gevondenArtikel.BtwCode
                            regel.Standaardprijs = gevondenArtikel.Standaardprijs
                            regel.Korting = gevondenArtikel.Korting
                            ' Price type and discount group are copied only under line discount
                            ' pricing; otherwise both are 0.
                            regel.Prijstype = If(bon.Prijsbepaling IsNot Nothing AndAlso bon.Prijsbepaling.Wijze = PrijsWijze.Lijnkorting, bon.Prijsbepaling.Prijstype, 0)
                            regel.Kortingsgroep = If(bon.Prijsbepaling IsNot Nothing AndAlso bon.Prijsbepaling.Wijze = PrijsWijze.Lijnkorting, bon.Prijsbepaling.Kortingsgroep, 0)

                        Else
                            meldingen.Add($"Artikel '{code}' niet gevonden: als vrije lijn.")
                            ' The unknown code is kept in the description, so "AB12" with "Cable"
                            ' gives "AB12 Cable".
                            omschr = (code & " " & omschr).Trim

                        End If
                    End If
                    ' Free lines, and lines whose code was not found, carry only a description and
                    ' a quantity.
                    If regel Is Nothing Then regel = New DocumentLijn() With {.Omschrijving = omschr, .Aantal = lijnAantal}
                    Dim eenheid = MappedValue(p, w, "lijn.eenheid")
                    If eenheid <> "" Then regel.Eenheid = Kort(eenheid.Trim, 10)
                    ' An explicit price replaces the article price and clears the standard price
                    ' and discount, so neither changes it afterwards. An unparseable price gives
                    ' 0.
                    If prijs <> "" Then
                        regel.Eenheidsprijs = CDbl(ImportRegels.Getal(prijs).GetValueOrDefault)
                        regel.Standaardprijs = 0
                        regel.Korting = 0

                    End If
                    bon.Lijnen.Add(regel)
                    aantal += 1

                Next
            End If

            '—het project (kolom van de rij):
            Dim projNr = MappedValue(p, r, "project").Trim

            '—bewaren: een nieuwe bewaren, anders enkel als er echt iets veranderd is.
            Dim gewijzigd = nieuw OrElse WerkbonHandtekening(bon) <> oudeHandtekening
            ' The signature comparison behind gewijzigd counts any header, address or line change.
            ' bon.Nummer stays the reported number when nothing is saved.
            Dim werkbonNummer = bon.Nummer
            If schrijven Then
                ' A row seen earlier is saved even when nothing visibly changed.
                If gewijzigd OrElse gezien Then
                    Dim res = Await _services.Werkbonnen.BewaarAsync(bon)
                    If res.Fout <> "" Then Return Fout(r, sleutelraw, res.Fout)
                    werkbonNummer = res.Nummer
                End If
                '—het project koppelen; al gekoppeld met dat project blijft ongewijzigd.
                If projNr <> "" AndAlso _services.Projectkoppeling IsNot Nothing AndAlso werkbonNummer <> "" Then
                    ' The preview call returns the current and the target project. Linking happens
                    ' only when they differ after trimming, ignoring case.
                    Dim koppel = Await _services.Projectkoppeling.VoorbeeldAsync("werkbon", werkbonNummer, projNr)
                    If koppel.Fout <> "" Then
                        meldingen.Add("Project niet gekoppeld: " & koppel.Fout)
                    ElseIf Not String.Equals(If(koppel.HuidigProject, "").Trim, koppel.ProjectId.Trim, StringComparison.OrdinalIgnoreCase) Then
                        If koppel.Vergrendeld Then
                            meldingen.Add($"Project {koppel.ProjectId} is vergrendeld: niet gekoppeld.")
                        Else
                            ' The link uses the keys of the default options from
                            ' koppel.Standaard(). A successful link marks the row as updated even
                            ' if no field changed.
                            Dim koppelFout = Await _services.Projectkoppeling.KoppelAsync("werkbon", werkbonNummer, koppel.ProjectId, koppel.Standaard().Select(Function(x) x.Sleutel))
                            If koppelFout <> "" Then
                                meldingen.Add("Project niet gekoppeld: " & koppelFout)
                            Else
                                gewijzigd = True
                            End If
                        End If
                    End If
                End If
            ElseIf projNr <> "" Then
                '—een voorbeeld meldt enkel of het project bestaat:
                Using conn = Await _services.Database.OpenAsync()
                    ' Without writing, the only project check is whether a project with that id
                    ' exists.
                    Dim aantalProjecten = Await conn.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.project WHERE id = @project", New With {.project = projNr})
                    If aantalProjecten = 0 Then meldingen.Add($"Project {projNr} bestaat niet: niet gekoppeld.")
                End Using
            End If

            ' The line count is put first in the message.
            If aantal > 0 Then meldingen.Insert(0, $"{aantal} lijn(en).")
            ' Storing the number under the search key lets later rows with the same key reuse this
            ' work order through Gezien.
            If zoekRef <> "" Then huidigeRonde.Gezien(zoekRef) = werkbonNummer
            ' A new work order reports "nieuw" whatever changed afterwards. The description falls
            ' back to the resolved customer name when the work order has no name of its own.
            Return New ImportRijUitkomst() With {.Nummer = r.Nummer, .Sleutel = sleutelraw, .Id = werkbonNummer, .Actie = If(nieuw, "nieuw", If(gewijzigd, "bijgewerkt", "ongewijzigd")), .Wat = $"Werkbon {If(werkbonNummer <> "", werkbonNummer & " ", "")}voor {If(bon.Naam <> "", bon.Naam, klant.naam)}", .Melding = String.Join(" ", meldingen)}

        End Function
    End Class

End Namespace
