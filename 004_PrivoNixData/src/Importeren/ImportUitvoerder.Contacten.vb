' Imports the contact persons of one import record into a relation. Each "contact" element is
' checked, matched against the relation's existing contact persons, merged over the match, and
' then either saved through the relation-details service or, in preview, kept only in memory. The
' list of existing contacts is updated inside the loop, so later elements in the same record can
' match contacts added or changed by earlier ones. The returned SubUitkomst counts new and updated
' contacts and holds the skip messages.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports PrivoNix.Importeren
Imports PrivoNix.Relaties

Namespace Importeren

    Partial Public Class ImportUitvoerder

        ' ============================================================
        ' Contactpersoon-import
        ' ============================================================

        Private Async Function ContactenAsync(p As ImportProfiel, ronde As Ronde, r As ImportRecord, relatieId As Integer, f As RelatieFiche, schrijven As Boolean) As Task(Of SubUitkomst)
            Dim s As New SubUitkomst
            ' Contact-groep elementen.
            Dim elementen = ImportUitvoerder.Elementen(p, r, "contact")
            If elementen.Count = 0 Then Return s

            ' TaalVan uses these choices below to turn a mapped language value into cp.Taal.
            Dim keuzes = Await KeuzesAsync(ronde)
            Dim bestaande As New List(Of Contactpersoon)
            ' With relatieId 0 no lookup is done, so the list starts empty and every accepted
            ' element counts as new.
            If relatieId <> 0 Then
                bestaande = Await _services.RelatieDetails.ContactpersonenAsync(relatieId)
            End If

            For Each el In elementen
                Dim fouten As List(Of String) = WaardeFouten(p, ronde, el, "contact")
                Dim naam = MappedValue(p, el, "contact.naam")
                Dim email = MappedValue(p, el, "contact.email").Trim()
                ' An element whose contact-group fields all map to "" is skipped without a
                ' message; this check comes before the name check, so blank rows don't report a
                ' missing name.
                If Not ronde.Velden.Where(Function(x) x.Groep = "contact").Any(Function(v) MappedValue(p, el, v.Sleutel) <> "") Then Continue For
                If naam = "" Then
                    s.Meldingen.Add("Een contactpersoon zonder naam is overgeslagen.")
                    Continue For
                End If
                If fouten.Count > 0 Then
                    s.Meldingen.Add($"Contactpersoon {naam} overgeslagen: {String.Join(" ", fouten)}")
                    Continue For
                End If

                ' Matching: exacte naam, daarna email.
                Dim match = bestaande.FirstOrDefault(Function(c) c.Naam = naam)
                ' Name matching is an exact, case-sensitive comparison. Email is only tried when
                ' the imported email is not blank, so a blank email never matches a contact whose
                ' email is also blank.
                If match Is Nothing Then match = bestaande.FirstOrDefault(Function(c) email <> "" AndAlso c.Email = email)

                Dim cp As New Contactpersoon With {.RelatieId = relatieId, .Taal = f.Taal}
                If match IsNot Nothing Then
                    ' A copy is edited so that the matched object stays unchanged for the
                    ' comparison below; the match reference is still used later to find its slot
                    ' in the list.
                    cp = New Contactpersoon With {
                .RelatieId = relatieId,
                .Volgnr = match.Volgnr,
                .Naam = match.Naam,
                .Titel = match.Titel,
                .Functie = match.Functie,
                .Afdeling = match.Afdeling,
                .TelefoonWerk = match.TelefoonWerk,
                .TelefoonPrive = match.TelefoonPrive,
                .Gsm = match.Gsm,
                .Email = match.Email,
                .EmailPrive = match.EmailPrive,
                .Taal = match.Taal,
                .Opmerking = match.Opmerking,
                .GewijzigdOp = match.GewijzigdOp
            }
                End If

                ' The key covers only the fields the import can set. TelefoonPrive, EmailPrive and
                ' GewijzigdOp are copied from the match and left unchanged.
                Dim oudeSleutel = $"{cp.Naam}|{cp.Titel}|{cp.Functie}|{cp.Afdeling}|{cp.TelefoonWerk}|{cp.Gsm}|{cp.Email}|{cp.Taal.ToString(CultureInfo.InvariantCulture)}|{cp.Opmerking}"
                cp.Naam = naam
                Lees(p, el, "contact.titel", Sub(v) cp.Titel = v)
                Lees(p, el, "contact.functie", Sub(v) cp.Functie = v)
                Lees(p, el, "contact.afdeling", Sub(v) cp.Afdeling = v)
                Lees(p, el, "contact.telefoon", Sub(v) cp.TelefoonWerk = v)
                Lees(p, el, "contact.gsm", Sub(v) cp.Gsm = v)
                Lees(p, el, "contact.email", Sub(v) cp.Email = v)
                Lees(p, el, "contact.opmerking", Sub(v) cp.Opmerking = v)
                Lees(p, el, "contact.taal", Sub(v) cp.Taal = TaalVan(keuzes, v, f.Taal))
                Dim nieuweSleutel = $"{cp.Naam}|{cp.Titel}|{cp.Functie}|{cp.Afdeling}|{cp.TelefoonWerk}|{cp.Gsm}|{cp.Email}|{cp.Taal.ToString(CultureInfo.InvariantCulture)}|{cp.Opmerking}"
                ' A matched contact whose key is the same before and after merging is neither
                ' saved nor counted.
                If match IsNot Nothing AndAlso oudeSleutel = nieuweSleutel Then Continue For

                If schrijven Then
                    Dim res = Await _services.RelatieDetails.BewaarContactpersoonAsync(cp)
                    If res.Fout <> "" Then
                        s.Meldingen.Add($"Contactpersoon {naam}: {res.Fout}")
                        Continue For
                    End If
                    ' A new contact takes the Volgnr returned by the save. An updated one replaces
                    ' the matched object by reference identity, not by equal values.
                    If match Is Nothing Then cp.Volgnr = res.Volgnr : bestaande.Add(cp) Else bestaande(bestaande.FindIndex(Function(c) c Is match)) = cp
                Else
                    ' Voorvertoning
                    If match Is Nothing Then bestaande.Add(cp) Else bestaande(bestaande.FindIndex(Function(c) c Is match)) = cp
                End If

                ' Counting is the same in preview and write mode. The only difference is that in
                ' write mode, a failed save skips the count.
                If match Is Nothing Then s.Nieuw += 1 Else s.Bijgewerkt += 1
            Next

            Return s
        End Function

    End Class

End Namespace
