Imports System.Globalization
Imports Avalonia.Controls
Imports Avalonia.Data
Imports Avalonia.Data.Converters
Imports PrivoNix.Documenten
Imports PrivoNix.Peppol

''' <summary>
''' De tweetaligheidswissel van het verkoopverkeer: verwijzingen, prijsbepalingen
''' en Peppol-toestanden, vertaald naar het Frans waar die taal gekozen is.
''' </summary>
Module VerkoopTaal

    ''' <summary>Meervoudsuitgang: "" bij 1, anders "s" in het Frans of het opgegeven Nederlandse achtervoegsel.</summary>
    Friend Function PluralSuffix(n As Long, nl As String) As String
        Return If(n = 1, "", If(Vertaling.IsFrans, "s", nl))
    End Function


    ''' <summary>De prijsbepaling als echte taal, niet als woord-voor-woord-vertaling.
    ''' De split "Adviesprijs (bruto) − korting …" wordt zo alsnog één dooreengevoegde zin.</summary>
    Friend Function PrijsbepalingTekst(p As Prijsbepaling) As String
        If p Is Nothing Then Return ""
        If Not Vertaling.IsFrans Then Return p.Omschrijving()
        Select Case p.Wijze
            ' "0.##" drops trailing zeros: 20 gives "20", 12.5 gives "12,5" or "12.5" by culture.
            Case PrijsWijze.Kostprijs : Return VtF($"Kostprijs + {p.FactorMateriaal.ToString("0.##", CultureInfo.CurrentCulture)} %")
            Case PrijsWijze.ArtikelgroepToeslag : Return Vt("Kostprijs + toeslag van de artikelgroep")
            Case PrijsWijze.Adviesprijs
                ' Only price types 1 to 4 index Prijstypes; any other value falls back to the
                ' gross list price text.
                Return Vt(If(p.Prijstype >= 1 AndAlso p.Prijstype <= 4, Prijsbepaling.Prijstypes(p.Prijstype), "Adviesprijs (bruto)")) _
                       & If(p.Kortingsgroep > 0, VtF($" − korting groep {p.Kortingsgroep}"), "") _
                       & If(p.AfspraakGeldt, Vt(" + prijsafspraak"), "")
            Case Else
                Return Vt("Adviesprijs (bruto)")
        End Select
    End Function

    ''' <summary>Vertaalt de segmenten van de prijsbron ("adviesprijs", "verkoopprijs"…):
    ''' eerst het hele fragment, en als dat niet vertaald is per gekend segment.</summary>
    Friend Function PrijsbronTekst(s As String) As String
        If Not Vertaling.IsFrans OrElse String.IsNullOrEmpty(s) Then Return s
        Dim geheel = Vt(s, "prijsbron")
        ' A whole-fragment translation wins; segment replacement runs only when the fragment came
        ' back unchanged.
        If geheel <> s Then Return geheel

        ' Replacements run in this order, each on the previous result, and are case-sensitive.
        ' Trailing spaces limit a match to whole leading words, so "verkoopprijs " leaves
        ' "verkoopprijsje" alone.
        For Each paar In New (String, String)() {("adviesprijs (bruto)", "prix conseillé (brut)"),
            ("verkoopprijs ", "prix de vente "), ("kostprijs ", "prix revient "),
            ("(kortingsgroep ", "(groupe de remise "), ("% (groep)", "% (groupe)"),
            ("prijsafspraak ", "condition de prix "), ("aangepast met ", "ajusté de ")}
            s = s.Replace(paar.Item1, paar.Item2)
        Next
        Return s
    End Function

    ''' <summary>Vertaalt het documentsoort in een spoortekst tussen doel en oorsprong
    ''' ("→ Offerte 2202427"); de rest van de tekst blijft staan.</summary>
    Friend Function SpoorTekst(s As String) As String
        ' The arrow prefix is two characters, so shorter text has no document kind to translate.
        If Not Vertaling.IsFrans OrElse String.IsNullOrEmpty(s) OrElse s.Length < 3 Then Return s
        If Not s.StartsWith("→ ") AndAlso Not s.StartsWith("← ") Then Return s
        Dim rest = s.Substring(2)
        Dim spatie = rest.IndexOf(" "c)
        Dim benaming = If(spatie < 0, rest, rest.Substring(0, spatie))
        ' "→ Offerte 2202427" keeps "→ " and " 2202427" and translates only "Offerte"; with no
        ' space, all of the rest is the kind.
        Return s.Substring(0, 2) & Vt(benaming, "soort") & If(spatie < 0, "", rest.Substring(spatie))
    End Function

    ''' <summary>Tekst in het Frans: "BEST-250-2200051 du 24/06/2025 · 9.592,50 € excl."</summary>
    Friend Function DoelTekst(d As Doeldocument) As String
        If d Is Nothing Then Return ""
        If Not Vertaling.IsFrans Then Return d.ToString()
        Return d.Nummer & If(d.Datum.HasValue, VtF($" van {d.Datum.Value:dd/MM/yyyy}"), "") _
             & If(d.Referentie.Trim() <> "", "  ·  " & d.Referentie.Trim(), "") _
             & If(d.Project.Trim() <> "", "  ·  " & d.Project.Trim(), "") _
             & "  ·  " & d.TotaalExcl.ToString("#,##0.00", CultureInfo.GetCultureInfo("nl-BE")) & Vt(" excl.")
    End Function

    ''' <summary>De Peppol-toestand in de gekozen taal.</summary>
    Friend Function PeppolTekst(s As PeppolStatus) As String
        If s Is Nothing Then Return ""
        If Not Vertaling.IsFrans Then Return s.Tekst
        ' A missing status detail counts as empty, so no suffix is added.
        Dim detail = If(s.Status, "")
        Select Case s.Toestand
            Case PeppolToestand.Bezorgd : Return Vt("Afgeleverd via Peppol")
            Case PeppolToestand.Onderweg : Return Vt("Onderweg via Peppol") & If(detail <> "", $" ({detail})", "")
            Case PeppolToestand.Fout : Return Vt("Peppol-fout") & If(detail <> "", " : " & detail, "")
            Case Else : Return s.Tekst
        End Select
    End Function

    ''' <summary>Voorziet een tekstkolom van een omzetter die de spoortekst vertaalt;
    ''' zonder Binding gebeurt er niets.</summary>
    Friend Sub SpoorInTaal(kolom As DataGridTextColumn)
        Dim bind = TryCast(kolom.Binding, Binding)
        ' This replaces any converter already on the binding.
        If bind IsNot Nothing Then bind.Converter = New FuncValueConverter(Of String, String)(AddressOf SpoorTekst)
    End Sub
End Module
