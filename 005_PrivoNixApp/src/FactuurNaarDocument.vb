Imports System.Text.Json
Imports Avalonia.Controls
Imports PrivoNix.Aanmelding
Imports PrivoNix.Documenten

''' <summary>Bronacties "naar ..." op een factuur: maak een leveringsbon
''' (of orderbevestiging) met het nog niet doorgeboekte deel van de
''' factuur.</summary>
Public Module FactuurNaarDocument

    ''' <summary>De bronacties op de factuur in <paramref name="diensten"/>,
    ''' voor wie ze mag zien.</summary>
    Public Function Acties(diensten As Diensten) As List(Of Bronactie)
        Dim lijst As New List(Of Bronactie)
        If diensten.Mag(34, Toegang.Toevoegen) Then
            lijst.Add(New Bronactie With {.Tekst = "Naar een leveringsbon…",
                .Uitleg = "Alle lijnen die nog niet doorgeboekt zijn, naar een nieuwe leveringsbon (bv. om wat gefactureerd werd nog te leveren), zoals Doorboeken › Leveringsbon in TALTENIX.",
                .Actie = Function(vanaf, doc) MaakAsync(vanaf, diensten, CType(doc, Factuur), naar:=2)})
        End If
        If diensten.Mag(36, Toegang.Toevoegen) Then
            lijst.Add(New Bronactie With {.Tekst = "Naar een orderbevestiging…",
                .Uitleg = "Alle lijnen die nog niet doorgeboekt zijn, naar een nieuwe orderbevestiging (bv. een voorschotfactuur die nog uitgevoerd moet worden), zoals Doorboeken › Orderbevestiging in TALTENIX.",
                .Actie = Function(vanaf, doc) MaakAsync(vanaf, diensten, CType(doc, Factuur), naar:=1)})
        End If
        Return lijst
    End Function

    ''' <summary>Maakt een nieuwe leveringsbon (<paramref name="naar"/> 2) of
    ''' orderbevestiging (1) voor de klant van de factuur, met daarin de nog
    ''' niet doorgeboekte lijnen van de factuur, en zet die lijnen op de
    ''' factuur op doorgeboekt. Vraagt eerst een bevestiging; geeft een
    ''' melding en het scherm van het nieuwe document terug.</summary>
    Private Async Function MaakAsync(vanaf As Control, diensten As Diensten, f As Factuur, naar As Integer) As Task(Of (String, Control))
        ' Any value other than 1 is treated as a delivery note, matching the calls in Acties.
        Dim soort = If(naar = 1, "orderbevestiging", "leveringsbon")
        With f
            ' Hour lines, lines already carried over and lines with a sequence number of zero or
            ' less are never carried over.
            Dim nog = .Lijnen.Where(Function(l) Not l.IsUren AndAlso Not l.IsDoorgeboekt AndAlso l.Volgnr > 0).ToList
            ' Text lines alone do not count; if only text lines remain, no document is made.
            If Not nog.Any(Function(l) Not l.IsTekstlijn) Then Return ("Er zijn geen lijnen meer om door te boeken: alles is al doorgeboekt.", Nothing)
            ' Counts real lines only, for the messages, although text lines in nog are still
            ' copied.
            Dim lijnen = nog.Where(Function(l) Not l.IsTekstlijn).Count()
            Dim doel = VertaalFuncties.Vt(soort, "aantal")
            ' Only the second button returns 1; cancelling or closing the dialog returns an empty
            ' message and changes nothing.
            If Await Dialoog.VraagAsync(vanaf, VertaalFuncties.VtF($"{VertaalFuncties.Vt(If(.Soort = FactuurSoort.Creditnota, "Creditnota", "Factuur"))} {.Nummer} → {doel}"),
               If(lijnen = 1, VertaalFuncties.VtF($"{lijnen} lijn die nog nergens naartoe ging, gaat naar een nieuwe {doel} voor {.Naam}, met het werfadres, de contactpersoon en de referentie van de factuur. "), VertaalFuncties.VtF($"{lijnen} lijnen die nog nergens naartoe gingen, gaan naar een nieuwe {doel} voor {.Naam}, met het werfadres, de contactpersoon en de referentie van de factuur. ")) &
               VertaalFuncties.VtF($"Daarna staan ze op de factuur op doorgeboekt en gaat de {doel} open."), New String() {"Annuleren", $"{Char.ToUpper(soort(0))}{soort.Substring(1)} maken"}) <> 1 Then
                Return ("", Nothing)
            End If
            Dim v As Verkoopdocument
            If naar = 1 Then v = Await diensten.Orderbevestigingen.NieuwAsync(.RelatieId) Else v = Await diensten.Leveringsbonnen.NieuwAsync(.RelatieId)
            ' Nothing is saved at this point, so the invoice stays untouched.
            If v Is Nothing Then Return ("De klant van de factuur bestaat niet meer.", Nothing)
            v.LeveringsadresVolgnr = .LeveringsadresVolgnr
            ' Empty contact or email fields leave the values the new document already holds.
            If .Contactpersoon <> "" Then v.Contactpersoon = .Contactpersoon
            If .Email <> "" Then v.Email = .Email
            v.ReferentieKlant = .ReferentieKlant
            ' Een koprij vooraan vermeldt van welke factuur de lijnen komen.
            v.Lijnen.Clear()
            v.Lijnen.Add(New DocumentLijn With {.Omschrijving = $"{If(f.Soort = FactuurSoort.Creditnota, "Creditnota", "Factuur")} {f.Nummer} ({f.Datum:dd/MM/yyyy})"})
            For Each l In nog
                ' The JSON round trip gives a separate object, so resetting it leaves the invoice
                ' line unchanged.
                Dim kopie = JsonSerializer.Deserialize(Of DocumentLijn)(JsonSerializer.Serialize(l))
                ' Only the copy is reset; the invoice lines in nog keep their sequence numbers,
                ' which are needed to mark them afterwards.
                kopie.Volgnr = 0 : kopie.IsDoorgeboekt = False : kopie.IsAfgeboekt = False : kopie.IsGereserveerd = False
                v.Lijnen.Add(kopie)
            Next
            Dim r = If(naar = 1, Await diensten.Orderbevestigingen.BewaarAsync(CType(v, Orderbevestiging)), Await diensten.Leveringsbonnen.BewaarAsync(CType(v, Leveringsbon)))
            ' The new document is saved before the invoice is marked, so a failed save leaves
            ' every line still available to carry over.
            If r.Fout <> "" Then Return (VertaalFuncties.VtF($"Geen {doel} gemaakt: {r.Fout}"), Nothing)
            ' De overgenomen lijnen staan op de factuur voortaan als
            ' doorgeboekt naar het nieuwe document.
            Await diensten.Facturen.FactuurDoorgeboektAsync(.Nummer, .Soort,
                nog.Select(Function(l) l.Volgnr), naar, r.Nummer)
            ' The count excludes text lines, as in the confirmation.
            Return (VertaalFuncties.VtF($"Doorgeboekt naar {doel} {r.Nummer} ({lijnen} lijn{VerkoopTaal.PluralSuffix(lijnen, "en")})."),
                If(naar = 1, VerkoopdocumentView.Orderbevestiging(diensten, r.Nummer), VerkoopdocumentView.Leveringsbon(diensten, r.Nummer)))
        End With
    End Function

End Module
