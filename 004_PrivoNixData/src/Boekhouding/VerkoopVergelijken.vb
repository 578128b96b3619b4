' Compares one period's sales invoices from TALTENIX with the rows of a sales package and produces
' comparison rows for display. Vergelijk groups the package rows by the digits of their number,
' then walks the TALTENIX invoices in order. Each invoice claims its matching package rows in a
' set shared across the loop, so a package row is matched at most once. Package rows in the period
' that nothing claimed are reported afterwards, and the result is sorted so that rows not in order
' come first. Samenvatting condenses such a result into a count per outcome.
Imports System.Globalization
Imports PrivoNix.Boekhouding

Namespace Boekhouding
Public NotInheritable Class VerkoopVergelijken

    Public Const Marge As Integer = 31

    ''' <summary>
    ''' A fixed nl-BE culture keeps the output independent of the machine's settings, so 1234.5 is
    ''' always formatted as "€ 1.234,50" and dates as dd/MM/yyyy.
    ''' </summary>
    Private Shared ReadOnly Nl As CultureInfo = CultureInfo.GetCultureInfo("nl-BE")

    ''' <summary>
    ''' The constructor is private because the class only has shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' Alleen de cijfers (de factuur staat soms als "310 - view" in het
    ''' pakket en "310" in TALTENIX), zonder voorloopnullen.
    Public Shared Function Cijfers(s As String) As String
        ' "0310 - view" keeps "0310" and becomes "310", and Nothing gives "". An all-zero value
        ' such as "000" also becomes "", so it is treated as having no number at all.
        Return New String(If(s, "").Where(Function(c) Char.IsDigit(c)).ToArray()) _
            .TrimStart("0"c)
    End Function

    Private Shared Function Euro(v As Double?) As String
        ' A missing amount is shown as a dash in the explanation texts.
        If Not v.HasValue Then Return "—"
        Return v.Value.ToString("€ #,##0.00", Nl)
    End Function

    ''' Vergelijk de verkopen van één periode uit TALTENIX tegen de
    ''' verkooppakketten: per TALTENIX-factuur het pakketnummer, bedrag, btw,
    ''' klant, Doorgeboekt-vinkje, datum en status. Het pakketnummer wordt
    ''' vergeleken op zijn cijfers. [van, tot] is de periode, beide dagen
    ''' inbegrepen.
    Public Shared Function Vergelijk(taltenix As IEnumerable(Of VerkoopRij),
                                     pakket As IEnumerable(Of PakketVerkoop),
                                     van As Date, tot As Date,
                                     pakketNaam As String) As List(Of VergelijkRij)
        ' Only the date parts are compared, so the time of day never matters and both ends are
        ' inclusive; a missing date is never in the period.
        Dim inDatum = Function(d As Date?) d.HasValue AndAlso d.Value.Date >= van.Date AndAlso
                d.Value.Date <= tot.Date
        ' Package rows without any digits can never match and are also left out of the "Niet in
        ' TALTENIX" list.
        Dim metNummer = pakket.Where(Function(x) Cijfers(x.Nummer) <> "").ToList()
        ' Several package rows can share the same digits, for example "310" and "310 - view", so
        ' each key holds a list in the package's order.
        Dim perNummer As Dictionary(Of String, List(Of PakketVerkoop)) =
            metNummer _
            .GroupBy(Function(x) Cijfers(x.Nummer)) _
            .ToDictionary(Function(g) g.Key, Function(g) g.ToList())
        ' A row claimed by an earlier TALTENIX invoice is no longer offered to later invoices with
        ' the same number.
        Dim verwerkt As New HashSet(Of PakketVerkoop)()
        Dim r As New List(Of VergelijkRij)()
        For Each c As VerkoopRij In taltenix
            Dim nummer As String = Cijfers(c.Id)
            Dim kandidaten As List(Of PakketVerkoop) = Nothing
            Dim overeenkomst As New List(Of PakketVerkoop)()
            If nummer <> "" AndAlso perNummer.TryGetValue(nummer, kandidaten) Then
                ' A package row with Soort 0 matches an invoice of any Soort; otherwise the Soort
                ' must be equal.
                overeenkomst = kandidaten _
                    .Where(Function(x) Not verwerkt.Contains(x) AndAlso
                                       (x.Soort = c.Soort OrElse x.Soort = 0)) _
                    .ToList()
            End If
            ' Package rows are marked as used before the period check, so an invoice that is not
            ' shown still uses up its matches. Those rows then never appear as "Niet in TALTENIX".
            For Each x In overeenkomst
                verwerkt.Add(x)
            Next
            ' Een TALTENIX-factuur buiten de periode, zonder overeenkomst in het
            ' pakket binnen de periode, wordt niet getoond.
            If Not inDatum(c.Datum) AndAlso
               Not overeenkomst.Any(Function(t) inDatum(t.Datum)) Then Continue For
            ' VAT is incl minus excl, rounded to cents: 121 and 100 give 21. When Excl is 0 but
            ' Bedrag is not, VAT is unknown (Nothing) and the VAT check below is skipped.
            Dim vr As New VergelijkRij() With {
                .Soort = c.Soort, .Nummer = c.Id, .InTaltenix = True,
                .Datum = c.Datum, .Klant = c.Klant, .Klantnummer = c.Klantnummer,
                .TaltenixIncl = c.Bedrag,
                .Doorgeboekt = c.Doorgeboekt, .Aantal = overeenkomst.Count,
                .TaltenixBtw = If(c.Excl = 0 AndAlso c.Bedrag <> 0, CType(Nothing, Double?),
                               Math.Round(c.Bedrag - c.Excl, 2))}
            ' Geen overeenkomst in het pakket: ofwel aangevinkt als
            ' doorgeboekt maar niet teruggevonden, ofwel nog niet doorgeboekt.
            If overeenkomst.Count = 0 Then
                If c.Doorgeboekt Then
                    vr.Uitkomst = "Niet in pakket"
                    vr.Uitleg =
                        $"In TALTENIX aangevinkt als doorgeboekt, maar niet gevonden in {pakketNaam}. Staat ze er echt niet in, haal dan het vinkje weg en boek ze opnieuw door."
                Else
                    vr.Uitkomst = "Nog niet doorgeboekt"
                End If
                ' The unmatched invoice keeps InPakket false and gets no package fields.
                r.Add(vr)
                Continue For
            End If
            ' Only the first unclaimed candidate is compared field by field; any others only feed
            ' the duplicate message.
            Dim p = overeenkomst(0)
            vr.InPakket = True : vr.PakketNummer = p.Nummer : vr.PakketDatum = p.Datum : vr.PakketKlant = p.Klant :
                vr.PakketKlantCode = p.KlantCode.Trim() : vr.PakketIncl = p.Incl :
                vr.PakketBtw = p.Btw : vr.PakketStatus = p.Status
            ' Each check appends a label with its explanation, and the order of the checks matters
            ' because the first label becomes the outcome.
            Dim verschillen As New List(Of (Label As String, Uitleg As String))()
            If overeenkomst.Count > 1 Then verschillen.Add(("Dubbel in pakket",
                $"Staat {overeenkomst.Count} keer in {pakketNaam} ({String.Join(", ", overeenkomst.Select(Function(t) Euro(t.Incl)))})."))
            ' Absolute values with a one-cent tolerance: -121 against 121 counts as equal, but
            ' 121.00 against 121.02 differs. The check is skipped when the package has no amount.
            If p.Incl.HasValue AndAlso Math.Abs(Math.Abs(c.Bedrag) - Math.Abs(p.Incl.Value)) > 0.01 Then verschillen.Add(("Bedrag verschilt",
                $"Bedrag incl. btw: TALTENIX {Euro(c.Bedrag)}, {pakketNaam} {Euro(p.Incl)}."))
            If vr.TaltenixBtw IsNot Nothing AndAlso p.Btw IsNot Nothing AndAlso
               Math.Abs(Math.Abs(vr.TaltenixBtw.Value) - Math.Abs(p.Btw.Value)) > 0.01 Then verschillen.Add(("Btw verschilt",
                $"Btw: TALTENIX {Euro(vr.TaltenixBtw)}, {pakketNaam} {Euro(p.Btw)}."))
            ' Customers are compared on their digits only, and not at all when either side has
            ' none.
            Dim nTaltenix As String = Cijfers(c.Klantnummer),
                nPakket As String = Cijfers(p.KlantCode)
            If nTaltenix <> "" AndAlso nPakket <> "" AndAlso nTaltenix <> nPakket Then _
                verschillen.Add(("Klant verschilt",
                    $"Klant: TALTENIX {c.Klantnummer.Trim()} {c.Klant}, {pakketNaam} {p.KlantCode.Trim()} {p.Klant}."))
            If Not c.Doorgeboekt Then verschillen.Add(("Niet aangevinkt",
                $"Staat in {pakketNaam}, maar is in TALTENIX niet aangevinkt als doorgeboekt: bij het volgende doorboeken zou ze een tweede keer vertrekken. Zet het vinkje."))
            If c.Datum.HasValue AndAlso p.Datum.HasValue AndAlso c.Datum.Value.Date <> p.Datum.Value.Date Then _
                verschillen.Add(("Datum verschilt",
                    $"Datum: TALTENIX {c.Datum.Value.ToString("dd/MM/yyyy", Nl)}, {pakketNaam} {p.Datum.Value.ToString("dd/MM/yyyy", Nl)}."))
            If p.Status = "Concept" Then verschillen.Add(("Concept in pakket",
                $"Staat in {pakketNaam} nog als concept (niet verwerkt in de boekhouding)."))
            ' With both "Dubbel in pakket" and "Bedrag verschilt", the outcome is "Dubbel in
            ' pakket" and the explanation joins both texts.
            vr.Uitkomst = If(verschillen.Count = 0, "Gelijk", verschillen(0).Label)
            vr.Uitleg = String.Join(" ", verschillen.Select(Function(v) v.Uitleg))
            r.Add(vr)
        Next
        ' Pakket-facturen in de periode waar geen enkele TALTENIX-factuur op
        ' overeenkomt, per nummer en per soort.
        For Each g In metNummer.Where(Function(x) Not verwerkt.Contains(x) AndAlso inDatum(x.Datum)) _
                               .GroupBy(Function(x) (Cijfers(x.Nummer), x.Soort))
            ' Leftover rows are grouped by digits and Soort, so a group of more than one is
            ' reported once as a duplicate. Soort 2 is kept as 2, and any other Soort is shown as
            ' 1.
            Dim p = g.First(), n = g.Count()
            r.Add(New VergelijkRij() With {
                .Uitkomst = If(n > 1, "Dubbel in pakket", "Niet in TALTENIX"),
                .Soort = If(p.Soort = 2, 2, 1), .Nummer = p.Nummer,
                .Datum = p.Datum, .Klant = p.Klant, .InPakket = True,
                .PakketNummer = p.Nummer, .PakketDatum = p.Datum, .PakketKlant = p.Klant, .PakketKlantCode = p.KlantCode.Trim(), .PakketIncl = p.Incl,
                .PakketBtw = p.Btw, .PakketStatus = p.Status, .Aantal = n,
                .Uitleg = $"Staat in {pakketNaam}{If(p.Dagboek <> "", $" (dagboek {p.Dagboek})", "")}, maar niet als factuur van dit facturatiebedrijf in TALTENIX: " _
                    & "in het pakket zelf ingegeven, in TALTENIX verwijderd of van een ander bedrijf." &
                    If(n > 1, $" Staat er {n} keer in.", "")})
        Next
        ' Rows not in order come first, then the newest date, then the number in descending
        ' ordinal order.
        Return r.OrderBy(Function(x) If(x.IsInOrde, 1, 0)) _
                .ThenByDescending(Function(x) x.Datum) _
                .ThenByDescending(Function(x) x.Nummer, StringComparer.Ordinal).ToList()
    End Function

    ''' Samenvatting van de uitkomsten, bv. "4 niet in pakket · 823 gelijk":
    ''' eerst wat niet in orde is, daarbinnen de grootste aantallen eerst.
    Public Shared Function Samenvatting(rijen As IEnumerable(Of VergelijkRij)) As String
        ' Outcomes are grouped by their exact text and lowercased for display. Empty input gives
        ' an empty string.
        Return String.Join(" · ",
            rijen.GroupBy(Function(r) r.Uitkomst) _
                .OrderBy(Function(x) If(Vergelijking.IsInOrde(x.Key), 1, 0)) _
                .ThenByDescending(Function(x) x.Count()) _
                .Select(Function(x) $"{x.Count()} {x.Key.ToLowerInvariant()}"))
    End Function
End Class
End Namespace
