Namespace Dashboards
''' <summary>
''' De periodes en vergelijkingen waarmee een dataset wordt afgebakend
''' en vergeleken, en hun omzetting naar een concrete datumperiode. Ze
''' opereert enkel op datums en dagen, niet op de boekhoud- of
''' magazijnkalender.
''' </summary>
Public NotInheritable Class Periodes
    Public Const Altijd As String = "altijd"
    Public Const Vandaag As String = "vandaag"
    Public Const Week As String = "week"             ' de lopende kalenderweek
    Public Const Maand As String = "maand"           ' de lopende kalendermaand
    Public Const VorigeMaand As String = "vorigemaand"
    Public Const Kwartaal As String = "kwartaal"
    Public Const Jaar As String = "jaar"
    ''' <summary>
    ''' Vergelijk compares soort against this constant, so it must stay equal to
    ''' Vergelijkingen.VorigJaar.
    ''' </summary>
    Public Const VorigJaar As String = "vorigjaar"
    Public Const Dagen30 As String = "30dagen"      ' de laatste 30 dagen, lopend
    Public Const Maanden12 As String = "12maanden"   ' de laatste 12 maanden, lopend
    Public Const Eigen As String = "eigen"           ' vrije van-tot-periode
    Private Shared _Alle As IReadOnlyList(Of (Code As String, Label As String)) =
        New List(Of (String, String)) From {
            (Vandaag, "Vandaag"), (Week, "Deze week"), (Maand, "Deze maand"), (VorigeMaand, "Vorige maand"),
            (Kwartaal, "Dit kwartaal"), (Jaar, "Dit jaar"), (VorigJaar, "Vorig jaar"),
            (Dagen30, "Laatste 30 dagen"), (Maanden12, "Laatste 12 maanden"),
            (Altijd, "Altijd (geen periode)"), (Eigen, "Van … tot …")
        }

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Alle beschikbare periodes als (code, label). De label is voor de
    ''' hoofdtaal (tegenwoordig het Nederlands); de centrale vertaling
    ''' gebeurt op het moment van tonen.
    ''' </summary>
    Public Shared ReadOnly Property Alle As IReadOnlyList(Of (Code As String, Label As String))
        Get
            Return _Alle
        End Get
    End Property

    Public Shared Function Label(code As String) As String
        ' An unknown code returns itself as its label.
        Return Alle.Where(Function(p) p.Code = code).Select(Function(p) p.Label).DefaultIfEmpty(code).First
    End Function

    ''' <summary>
    ''' De datumperiode waar een code op neerkomt bij *heden*. Een
    ''' kalenderperiode (week, maand, kwartaal, jaar) beslaat de volledige
    ''' kalenderperiode; vorige maand en vorig jaar zijn gesloten, de
    ''' laatste 30 dagen en laatste 12 maanden lopen tot *heden*, eigen
    ''' neemt de opgegeven datums. *altijd* geeft geen bereik. Geen
    ''' boekhoud- of magazijnkalender: puur datums.
    ''' </summary>
    Public Shared Function Bereik(code As String, van As Date?, tot As Date?, heden As Date) As (Van As Date?, Tot As Date?)
        ' Time of day is dropped, so every range covers whole dates. The first day of heden's
        ' month is shared by Maand, VorigeMaand and Maanden12.
        Dim d = heden.Date
        Dim eindeMaand = New Date(d.Year, d.Month, 1)
        Select Case code
            Case Vandaag : Return (d, d)
            Case Week    ' de lopende kalenderweek, ma t/m zo
                ' Maps Monday to 0 and Sunday to 6, so a Sunday steps back six days to the Monday
                ' that starts its week.
                Dim ma = d.AddDays(-((CInt(d.DayOfWeek) + 6) Mod 7))
                Return (ma, ma.AddDays(6))
            Case Maand   ' de lopende kalendermaand
                Return (eindeMaand, eindeMaand.AddMonths(1).AddDays(-1))
            Case VorigeMaand ' de vorige kalendermaand, gesloten
                Return (eindeMaand.AddMonths(-1), eindeMaand.AddDays(-1))
            Case Kwartaal ' het lopende kalenderkwartaal
                ' Month 8 gives (7 \ 3) * 3 + 1 = 7, the first month of the third quarter.
                Dim eindeKw = New Date(d.Year, ((d.Month - 1) \ 3) * 3 + 1, 1)
                Return (eindeKw, eindeKw.AddMonths(3).AddDays(-1))
            Case Jaar    ' het lopende kalenderjaar
                Return (New Date(d.Year, 1, 1), New Date(d.Year, 12, 31))
            Case VorigJaar ' het vorige kalenderjaar, gesloten
                Return (New Date(d.Year - 1, 1, 1), New Date(d.Year - 1, 12, 31))
            Case Dagen30  ' de laatste 30 dagen, lopend
                ' -29 rather than -30 because both ends are inclusive, giving 30 days including
                ' heden.
                Return (d.AddDays(-29), d)
            Case Maanden12 ' de laatste 12 maanden, lopend
                ' Eleven whole months before the current one, plus the current month up to heden.
                Return (eindeMaand.AddMonths(-11), d)
            Case Eigen
                ' Each end keeps its own presence, so one open end gives a half-open range.
                Return (If(van.HasValue, van.Value.Date, CType(Nothing, Date?)),
                        If(tot.HasValue, tot.Value.Date, CType(Nothing, Date?)))
            ' Altijd and any unknown code give no range.
            Case Else ' Altijd: geen bereik
                Return (Nothing, Nothing)
        End Select
    End Function

    ''' <summary>True voor een gewone kalenderperiode die als ‘lopend’ door *heden* wordt begrensd.</summary>
    Public Shared Function IsLopend(code As String) As Boolean
        ' Only these four are clipped to heden. In Bereik the closed periods and the two rolling
        ' ones never end after heden.
        Return code = Week OrElse code = Maand OrElse code = Kwartaal OrElse code = Jaar
    End Function

    ''' <summary>
    ''' De af te trekken periode naast *bereik*: een ‘vorige’ periode
    ''' (zelfde lengte, vorig blok — of even ver terug voor de lopende
    ''' perioden) of ‘vorig jaar’ (exact één jaar terug). Een lopende
    ''' periode blijft tot vandaag begrensd. Leeg als de periode geen
    ''' bereik heeft.
    ''' </summary>
    Public Shared Function Vergelijk(code As String, bereik As (Van As Date?, Tot As Date?), soort As String, heden As Date) As (Van As Date?, Tot As Date?)
        ' Any open end, including Altijd or an Eigen range missing a date, gives no comparison.
        If Not bereik.Van.HasValue OrElse Not bereik.Tot.HasValue Then Return (Nothing, Nothing)
        Dim vanD = bereik.Van.Value
        Dim totD = bereik.Tot.Value
        ' Clipping first makes the comparison cover the same elapsed part of the earlier period,
        ' not all of it.
        If IsLopend(code) AndAlso totD > heden.Date Then totD = heden.Date
        ' soort uses the Vergelijkingen strings: "vorigjaar" here and "vorige" below. Geen, Doel
        ' and anything else give no range.
        If soort = VorigJaar Then Return (vanD.AddYears(-1), totD.AddYears(-1))
        If soort <> "vorige" Then Return (Nothing, Nothing)
        Select Case code
            Case Maand, VorigeMaand
                ' AddMonths keeps day 1 on the start and caps the end at the last day of a shorter
                ' month. For example, a clipped end on the 31st maps to the 30th.
                Return (vanD.AddMonths(-1), If(code = VorigeMaand, vanD.AddDays(-1), totD.AddMonths(-1)))
            Case Kwartaal : Return (vanD.AddMonths(-3), totD.AddMonths(-3))
            Case Jaar, VorigJaar : Return (vanD.AddYears(-1), totD.AddYears(-1))
            Case Maanden12 : Return (vanD.AddMonths(-12), totD.AddMonths(-12))
            Case Week : Return (vanD.AddDays(-7), totD.AddDays(-7))
            Case Else
                ' Both ends are inclusive, so a 30-day range gives dagen = 30 and moves the whole
                ' range 30 days back.
                Dim dagen = CInt((totD - vanD).TotalDays) + 1
                Return (vanD.AddDays(-dagen), totD.AddDays(-dagen))
        End Select
    End Function

    ''' <summary>Een mensleesbare weergave van een datumperiode.</summary>
    Public Shared Function Tekst(bereik As (Van As Date?, Tot As Date?)) As String
        Dim nl = Globalization.CultureInfo.GetCultureInfo("nl-BE")
        If Not bereik.Van.HasValue AndAlso Not bereik.Tot.HasValue Then Return ""
        ' A nullable comparison is not True when an end is missing, so a single date is shown only
        ' when both ends are set and equal.
        If bereik.Van = bereik.Tot Then Return bereik.Van.Value.ToString("d/MM/yyyy", nl)
        ' An open end is shown as "…".
        Return $"{If(bereik.Van.HasValue, bereik.Van.Value.ToString("d/MM/yyyy", nl), "…")} – {If(bereik.Tot.HasValue, bereik.Tot.Value.ToString("d/MM/yyyy", nl), "…")}"
    End Function
End Class

''' <summary>
''' De vaste vergelijkingen bij een meting die een aftrekking kan hebben.
''' </summary>
Public NotInheritable Class Vergelijkingen
    Public Const Geen As String = ""
    Public Const Vorige As String = "vorige"
    Public Const VorigJaar As String = "vorigjaar"
    Public Const Doel As String = "doel"
    Private Shared _Alle As IReadOnlyList(Of (Code As String, Label As String)) =
        New List(Of (String, String)) From {
            (Geen, "Niet vergelijken"), (Vorige, "Met de vorige periode"),
            (VorigJaar, "Met dezelfde periode vorig jaar"), (Doel, "Met een doel")
        }

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Alle As IReadOnlyList(Of (Code As String, Label As String))
        Get
            Return _Alle
        End Get
    End Property
End Class

''' <summary>
''' De tijdgroepering waarop een meting *per periode* wordt opgespreid
''' tot een reeks. De gekozen kalenderperiode bepaalt het bereik; deze
''' groepering bepaalt hoe dat bereik in brokjes wordt gehakt.
''' </summary>
Public NotInheritable Class Tijdgroep
    Public Const Voorvoegsel As String = "tijd:"
    Public Const Dag As String = "tijd:dag"
    Public Const Week As String = "tijd:week"
    Public Const Maand As String = "tijd:maand"
    Public Const Kwartaal As String = "tijd:kwartaal"
    Public Const Jaar As String = "tijd:jaar"
    Private Shared _Alle As IReadOnlyList(Of (Code As String, Label As String)) =
        New List(Of (String, String)) From {
            (Dag, "Per dag"), (Week, "Per week"), (Maand, "Per maand"), (Kwartaal, "Per kwartaal"), (Jaar, "Per jaar")
        }

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Alle As IReadOnlyList(Of (Code As String, Label As String))
        Get
            Return _Alle
        End Get
    End Property

    Public Shared Function IsTijd(groep As String) As Boolean
        ' Nothing is treated as empty, so it never counts as a time grouping.
        Return If(groep, "").StartsWith(Voorvoegsel, StringComparison.Ordinal)
    End Function

    ''' <summary>Het begin van het tijdsblokje dat *d* bevat voor de groep *groep*.</summary>
    Public Shared Function Begin(groep As String, d As Date) As Date
        d = d.Date
        Select Case groep
            ' Same Monday start as Periodes.Bereik uses for Week.
            Case Week    : Return d.AddDays(-((CInt(d.DayOfWeek) + 6) Mod 7))
            Case Maand   : Return New Date(d.Year, d.Month, 1)
            Case Kwartaal : Return New Date(d.Year, ((d.Month - 1) \ 3) * 3 + 1, 1)
            Case Jaar    : Return New Date(d.Year, 1, 1)
            ' Dag and any unknown group use the day itself.
            Case Else   : Return d
        End Select
    End Function

    ''' <summary>Het begin van het tijdsblokje ná een blokje met begin *d* (voor de groep *groep*).</summary>
    Public Shared Function Volgende(groep As String, d As Date) As Date
        ' Expects d to be a block start from Begin. A month block starts on day 1, so AddMonths
        ' never shifts its day.
        Select Case groep
            Case Week    : Return d.AddDays(7)
            Case Maand   : Return d.AddMonths(1)
            Case Kwartaal : Return d.AddMonths(3)
            Case Jaar    : Return d.AddYears(1)
            ' Dag and unknown groups step one day, matching Begin.
            Case Else   : Return d.AddDays(1)
        End Select
    End Function

    ''' <summary>Een beknopt label voor het tijdsblokje dat met *d* start.</summary>
    Public Shared Function Label(groep As String, d As Date) As String
        ' The culture is picked on every call from Vertaling.IsFrans.
        Dim nl = Globalization.CultureInfo.GetCultureInfo(If(Vertaling.IsFrans, "fr-BE", "nl-BE"))
        Select Case groep
            ' ISO week number without a year, prefixed "s" in French and "w" otherwise. Early
            ' January days can fall in week 52 or 53.
            Case Week    : Return If(Vertaling.IsFrans, "s", "w") & Globalization.ISOWeek.GetWeekOfYear(d).ToString(Globalization.CultureInfo.InvariantCulture)
            Case Maand   : Return d.ToString("MMM yy", nl)
            ' The quarter comes from the block's month; month 4 gives K2.
            Case Kwartaal : Return VertaalFuncties.VtF($"K{(d.Month - 1) \ 3 + 1} {d.Year}")
            Case Jaar    : Return d.Year.ToString(Globalization.CultureInfo.InvariantCulture)
            Case Else   : Return d.ToString("d/MM", nl)
        End Select
    End Function

    ''' <summary>Het volle label (de titel van een staaf).</summary>
    Public Shared Function Voluit(groep As String, d As Date) As String
        Dim nl = Globalization.CultureInfo.GetCultureInfo(If(Vertaling.IsFrans, "fr-BE", "nl-BE"))
        Select Case groep
            Case Week    : Return VertaalFuncties.VtF($"week {Globalization.ISOWeek.GetWeekOfYear(d)} (van {d.ToString("d/MM/yyyy", nl)})")
            Case Maand   : Return d.ToString("MMMM yyyy", nl)
            Case Kwartaal : Return VertaalFuncties.VtF($"kwartaal {(d.Month - 1) \ 3 + 1} van {d.Year}")
            Case Jaar    : Return d.Year.ToString(Globalization.CultureInfo.InvariantCulture)
            ' Full weekday and month names in the chosen culture.
            Case Else   : Return d.ToString("dddd d MMMM yyyy", nl)
        End Select
    End Function

    ''' <summary>De sleutel van het tijdsblokje dat met *d* start, zoals de groepering hem geeft (yyyy-MM-dd).</summary>
    Public Shared Function AfKey(d As Date) As String
        Return d.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
    End Function
End Class
End Namespace
