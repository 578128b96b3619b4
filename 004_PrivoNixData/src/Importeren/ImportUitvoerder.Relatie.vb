' Imports one file row as a relation during an import round, and keeps the round's state up to
' date so later rows in the same file can see it. The row key is looked up first in the round's
' Gezien map and only then through ZoekRelatieAsync. Profiel.Modus decides whether the row is
' skipped. The fields are then filled from mapped columns and the VAT, customer-number and
' supplier-number rules are checked. The relation is saved only when it is new or its Handtekening
' changed, and contacts and delivery addresses then use the saved id. Gezien and BtwGezien are
' written last, so only rows that passed every check reach them.
Imports System.Globalization
Imports System.Threading
Imports PrivoNix.Importeren
Imports PrivoNix.Relaties
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Importeren

    Partial Public Class ImportUitvoerder

        '''-------------------------------------------------------------------------------------------
        ''' <summary>
        '''   Importeert één rij met een relatie. </summary>
        '''-------------------------------------------------------------------------------------------
        Private Async Function RelatieRijAsync(
                Profiel As ImportProfiel, Round As Ronde, Record As ImportRecord, Overwrite As Boolean
            ) As Task(Of ImportRijUitkomst)

            ' Key stays empty when the profile has no key column; an empty key skips the lookup,
            ' and in "bijwerken" mode the row is skipped with "De sleutel is leeg."
            Dim Key As String = If(Profiel.Sleutel <> "", MappedValue(Profiel, Record, Profiel.Sleutel), "")

            ' The same Errors list is also passed to VulAan and gains the name and VAT rule errors
            ' below, so all problems are reported together in one message.
            Dim Errors = WaardeFouten(Profiel, Round, Record, "")
            If Errors.Count > 0 Then Return Fout(Record, Key, String.Join(" ", Errors))

            Dim ke = Await KeuzesAsync(Round)

            ' Zoek de relatie op de sleutelwaarde
            Dim RelationId = 0
            Dim FoundInRound = False
            Dim RondeSleutel = ""
            If Profiel.Sleutel <> "" AndAlso Key <> "" Then

                ' The round key is normalised (BtwNummer for a VAT key, otherwise trimmed), so "
                ' 123" and "123" count as the same relation within the file.
                RondeSleutel = If(Profiel.Sleutel = "btw", BtwNummer(Key, ""), Key.Trim)
                Dim gezienId As String = Nothing : If Round.Gezien.TryGetValue(RondeSleutel, gezienId) Then
                    ' An earlier row that got no id stored "", and TryParse then leaves RelationId
                    ' at 0 while FoundInRound is True.
                    FoundInRound = True : Integer.TryParse(gezienId, RelationId)
                Else
                    ' Item1 is the found id and Item2 an error text; any error text aborts the
                    ' row.
                    Dim gevonden = Await ZoekRelatieAsync(Profiel.Sleutel, Key)
                    If gevonden.Item2 <> "" Then Return Fout(Record, Key, gevonden.Item2)
                    RelationId = gevonden.Item1
                End If

            End If

            ' Bij het toevoegen worden enkel nieuwe toegevoegd: een bestaande relatie wordt
            ' overgeslagen.  Bij het bijwerken worden enkel bestaande relaties bijgewerkt.
            Dim bestaat = RelationId <> 0 OrElse FoundInRound
            ' Example: in "toevoegen" mode, a key already used two rows up is skipped with "Staat
            ' al in een rij erboven.", and Id is left empty if that row had no id.
            If bestaat AndAlso Profiel.Modus = "toevoegen" Then
                Return New ImportRijUitkomst With {
                    .Nummer = Record.Nummer, .Sleutel = Key, .Actie = "overgeslagen",
                    .Id = If(RelationId <> 0, RelationId.ToString(CultureInfo.InvariantCulture), ""),
                    .Melding = If(FoundInRound, "Staat al in een rij erboven.",
                             $"Bestaat al (relatie {RelationId}); enkel nieuwe worden toegevoegd.")}
            ElseIf Not bestaat AndAlso Profiel.Modus = "bijwerken" Then
                Return New ImportRijUitkomst With {
                    .Nummer = Record.Nummer, .Sleutel = Key, .Actie = "overgeslagen",
                    .Melding = If(Key = "", "De sleutel is leeg.", "Niet gevonden; enkel bestaande worden bijgewerkt.")}
            End If

            ' Haal de bestaande relatie, of start deze nieuw
            Dim Relatie As RelatieFiche = If(RelationId <> 0,
                Await _services.Relaties.HaalAsync(RelationId),
                Await _services.Relaties.NieuwAsync())
            ' HaalAsync returning Nothing means the relation found by the lookup is no longer
            ' there.
            If Relatie Is Nothing Then Return Fout(Record, Key, $"Relatie {RelationId} bestaat niet meer.")

            ' A key repeated within the file is never treated as new, even with RelationId 0, so
            ' the VAT defaults below are not applied and Actie cannot become "nieuw".
            Dim isNieuw = RelationId = 0 AndAlso Not FoundInRound

            ' Both values are taken before any field is filled; they are compared later to decide
            ' whether to save and whether the VAT number changed.
            Dim Signature = Handtekening(Relatie)
            Dim oudeBtw = Relatie.Btw

            Dim Messages As New List(Of String)
            ' The LegeSleutel message is only added for relations that will be created.
            If isNieuw AndAlso LegeSleutel(Profiel, Round, Key) <> "" Then
                Messages.Add(LegeSleutel(Profiel, Round, Key))
            End If

            ' vul fixes the shared arguments, so each call below only names the column and the
            ' setter to run with its value.
            Dim vul = Function(veld As String, ja As Action(Of String)) _
                        VulAan(Profiel, Record, Relatie, ke, Errors, veld, ja)
            vul("naam", Sub(w) Relatie.Naam = w)
            vul("titel", Sub(w) Relatie.Titel = w)
            vul("soort", Sub(w) ZetSoort(Relatie, w))
            vul("klant", Sub(w) Relatie.IsKlant = w)
            vul("leverancier", Sub(w) Relatie.IsLeverancier = w)
            vul("klantnummer", Sub(w) Relatie.Klantnummer = w)
            vul("leveranciersnummer", Sub(w) Relatie.Leveranciersnummer = w)
            vul("land", Sub(w) Relatie.Land = w)
            vul("straat", Sub(w) Relatie.Straat = w)
            vul("postcode", Sub(w) Relatie.Postcode = w)
            vul("gemeente", Sub(w) Relatie.Gemeente = w)
            vul("telefoon", Sub(w) Relatie.Telefoon1 = w)
            vul("telefoon2", Sub(w) Relatie.Telefoon2 = w)
            vul("gsm", Sub(w) Relatie.Gsm = w)
            vul("email", Sub(w) Relatie.Email = w)
            vul("website", Sub(w) Relatie.Website = w)
            Dim CountryCode = Landcode(ke, Relatie.Land)
            ' The result of vul for the VAT column is kept and used below as a Boolean.
            Dim btwNr = vul("btw", Sub(w) Relatie.Btw = w)
            vul("btwtype", Sub(w) Relatie.BtwType = CInt(w))
            vul("btwtarief", Sub(w) Relatie.BtwCode = CInt(w))
            vul("taal", Sub(w) Relatie.Taal = w)
            vul("termijnklant", Sub(w) Relatie.BetalingstermijnKlant = CInt(w))
            vul("termijnleverancier", Sub(w) Relatie.BetalingstermijnLeverancier = CInt(w))
            vul("gearchiveerd", Sub(w) Relatie.Gearchiveerd = Boolean.Parse(w))
            vul("geblokkeerd", Sub(w) Relatie.Geblokkeerd = Boolean.Parse(w))
            ' Recomputed after all columns are filled, so the VAT defaults and checks use the
            ' final Land.
            CountryCode = Landcode(ke, Relatie.Land)

            If isNieuw Then
                ' For a new relation with no VAT value, Btw becomes the country code; for example,
                ' if Landcode returns "NL", Btw becomes "NL".
                If Not btwNr OrElse Relatie.Btw = "" Then Relatie.Btw = CountryCode
                If Not Profiel.Gekoppeld("btwtype") Then
                    ' Het btw-type volgt uit het btw-nummer of het land
                    If Relatie.Btw <> "" AndAlso Not Relatie.Btw.Equals(CountryCode, StringComparison.OrdinalIgnoreCase) Then
                        ' A VAT number beyond the bare country code forces type 2; otherwise a
                        ' type of 2 or 3 falls back to 1. A mapped btwtype column always takes
                        ' precedence.
                        Relatie.BtwType = 2
                    ElseIf Relatie.BtwType = 2 OrElse Relatie.BtwType = 3 Then
                        Relatie.BtwType = 1
                    End If
                End If
            End If

            If Relatie.Naam.Trim = "" Then Errors.Add("De naam is leeg.")

            ' True only for a non-empty VAT number that is neither the bare country code nor,
            ' ignoring case, the value before filling; only then are duplicates checked.
            Dim BtwChanged = Relatie.Btw <> "" AndAlso Not Relatie.Btw.Equals(CountryCode, StringComparison.OrdinalIgnoreCase) AndAlso Not Relatie.Btw.Equals(oudeBtw, StringComparison.OrdinalIgnoreCase)
            ' An empty string from BtwFout means no error.
            Dim btwRegelFout = RelatieRegels.BtwFout(Relatie.BtwType, Relatie.Btw, Relatie.Land, CountryCode, BtwChanged)
            If btwRegelFout <> "" Then Errors.Add(btwRegelFout)
            ' The type/rate combination is only checked when the code exists in the choice list;
            ' an unknown type passes an empty text.
            Dim btwCode = ke.BtwCodes.FirstOrDefault(Function(b) b.Waarde = Relatie.BtwCode)
            If btwCode IsNot Nothing Then
                Dim btwTariefFout = RelatieRegels.BtwCombinatieFout(Relatie.BtwType, If(ke.BtwTypes.FirstOrDefault(Function(t) t.Waarde = Relatie.BtwType)?.Tekst, ""),
    btwCode.Percentage)
                If btwTariefFout <> "" Then Errors.Add(btwTariefFout)
            End If

            ' Stops before any duplicate query or save.
            If Errors.Count > 0 Then Return Fout(Record, Key, String.Join(" ", Errors))

            ' Het btw-nummer mag niet al bij een andere relatie voorkomen
            If BtwChanged Then

                ' Het btw-nummer staat al in een eerdere rij van dit bestand
                Dim eerdereRij As Integer : If Round.BtwGezien.TryGetValue(Relatie.Btw, eerdereRij) Then
                    ' A VAT number seen in an earlier row is allowed only when this row's key was
                    ' also seen earlier in the file; otherwise the row fails and the earlier row
                    ' number is cited.
                    If RondeSleutel = "" OrElse Not Round.Gezien.ContainsKey(RondeSleutel) Then
                        Return Fout(Record, Key, $"Het btw-nummer {Relatie.Btw} staat ook in rij {eerdereRij} van dit bestand.")
                    End If
                End If

                ' Het btw-nummer is al in gebruik bij een andere relatie
                Dim metBtw = Await _services.Relaties.MetBtwAsync(Relatie.Btw)
                ' The relation itself is excluded, so an update that keeps its own VAT number is
                ' not flagged.
                Dim anderen = metBtw.Where(Function(t) t.Id <> Relatie.Id).ToList
                ' Only the first conflict is reported, shown with its Nummer, or with its Id when
                ' Nummer is empty.
                If anderen.Count > 0 Then Return Fout(Record, Key, $"Het btw-nummer {Relatie.Btw} is al in gebruik bij {anderen(0).Naam} ({If(anderen(0).Nummer = "", anderen(0).Id.ToString(CultureInfo.InvariantCulture), anderen(0).Nummer)}).")

            End If

            ' Het klantnummer en het leveranciersnummer mogen niet al bij een andere relatie in gebruik zijn.

            For Each s In {("ref", Relatie.Klantnummer, "klantnummer"), ("ref_supp", Relatie.Leveranciersnummer, "leveranciersnummer")}
                ' Empty numbers are skipped, so any number of relations may have none.
                If s.Item2.Trim = "" Then Continue For
                ' Each number checked opens its own connection; the column name comes from the
                ' fixed tuple, while the value and id are passed as parameters.
                Using Connection = Await _services.Database.OpenAsync(CancellationToken.None)
                    Dim gebruiktDoor = Await Connection.QueryFirstOrDefaultAsync(Of String)(
                             $"SELECT TOP (1) name FROM TALTENIX.relation WHERE {s.Item1} = @w AND id <> @id",
                             New With {.w = s.Item2.Trim, .id = Relatie.Id})
                    If gebruiktDoor IsNot Nothing Then Return Fout(Record, Key, $"Het {s.Item3} {s.Item2} is al in gebruik bij {gebruiktDoor}.")
                End Using
            Next

            ' Enkel bewaren als de relatie nieuw is of gewijzigd werd
            Dim Changed = isNieuw OrElse Handtekening(Relatie) <> Signature

            Dim Result As New ImportRijUitkomst With {.Nummer = Record.Nummer, .Sleutel = Key}

            ' Bewaar de relatie
            Dim SavedId = Relatie.Id
            ' With Overwrite False nothing is written, but the row is still validated, reported
            ' and recorded in the round.
            If Overwrite AndAlso Changed Then
                Dim res = Await _services.Relaties.BewaarAsync(Relatie)
                If res.Fout <> "" Then Return Fout(Record, Key, res.Fout)
                ' Taking the id from the save result gives a new relation its id before contacts
                ' and addresses are linked to it.
                SavedId = res.Id
                If res.Melding <> "" Then Messages.Add(res.Melding)
            End If

            ' Werk de contactpersonen bij
            Dim ContactResult = Await ContactenAsync(Profiel, Round, Record, SavedId, Relatie, Overwrite)

            ' Werk de leveringadressen bij
            Dim AdresResult = Await AdressenAsync(Profiel, Round, Record, SavedId, Relatie, Overwrite)

            Messages.AddRange(ContactResult.Meldingen)
            Messages.AddRange(AdresResult.Meldingen)

            ' Toon additionele gewijzigde entiteiten
            Dim aantallen As New List(Of String)
            If ContactResult.Nieuw + ContactResult.Bijgewerkt > 0 Then aantallen.Add($"contactpersonen: {ContactResult.Nieuw} nieuw, {ContactResult.Bijgewerkt} bijgewerkt")
            If AdresResult.Nieuw + AdresResult.Bijgewerkt > 0 Then aantallen.Add($"leveringsadressen: {AdresResult.Nieuw} nieuw, {AdresResult.Bijgewerkt} bijgewerkt")
            ' The counts go first; for example, 2 new contacts and 1 updated contact gives
            ' "contactpersonen: 2 nieuw, 1 bijgewerkt." ahead of the other messages.
            If aantallen.Count > 0 Then Messages.Insert(0, $"{String.Join("; ", aantallen)}.")

            ' A relation that is unchanged itself is still reported as "bijgewerkt" when any
            ' contact or address was added or updated.
            Result.Actie = If(isNieuw, "nieuw", If(Changed OrElse ContactResult.Nieuw + ContactResult.Bijgewerkt + AdresResult.Nieuw + AdresResult.Bijgewerkt > 0, "bijgewerkt", "ongewijzigd"))
            Result.Id = If(SavedId <> 0, SavedId.ToString(CultureInfo.InvariantCulture), "")
            Dim nummer = If(Relatie.Klantnummer <> "", Relatie.Klantnummer, Relatie.Leveranciersnummer)
            ' Example: SavedId 42, Naam "Jansen", Klantnummer "K7" gives "Relatie 42 Jansen (K7)";
            ' with no id the number and its space are left out.
            Result.Wat = $"Relatie {If(SavedId <> 0, SavedId.ToString(CultureInfo.InvariantCulture) & " ", "")}{Relatie.Naam}{If(nummer <> "", $" ({nummer})", "")}"
            Result.Melding = String.Join(" ", Messages)
            ' Stores "" when no id exists, which later rows read as found in the round with
            ' RelationId 0.
            If RondeSleutel <> "" Then Round.Gezien(RondeSleutel) = If(SavedId <> 0, SavedId.ToString(CultureInfo.InvariantCulture), "")
            ' Each later row with the same VAT number overwrites this entry, so it holds the most
            ' recent row number.
            If BtwChanged Then Round.BtwGezien(Relatie.Btw) = Record.Nummer

            Return Result

        End Function

    End Class

End Namespace
