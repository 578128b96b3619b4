Namespace Uren

''' <summary>Opties voor de omzetting, komende van de uren-sjabloon.</summary>
Public Class OmzetOpties
    ''' <summary>1 of 2: aantal ritten per dag</summary>
    Public Property Ritten As Integer = 1

    ''' <summary>Looncode voor een rit-werfblok</summary>
    Public Property RitLooncode As Integer = 7

    ''' <summary>Minuten pauze die vanaf <see cref="PauzeVanafUren"/> afgehouden worden.</summary>
    Public Property PauzeMinuten As Integer

    ''' <summary>Vanaf dit aantal uren van een werkdag wordt 'PauzeMinuten' minuten pauze afgehouden.</summary>
    Public Property PauzeVanafUren As Double = 6

    ''' <summary>Rond de tijden af op kwartieren: begin naar boven, einde naar beneden.</summary>
    Public Property Kwartier As Boolean

    Public Property Looncode As Integer = 1

End Class

''' <summary>
''' Één te verwerken werfblok of rit, gebaseerd op een tikking.
''' </summary>
Public Class Werkblok

    ''' <summary>Naam op de tikking</summary>
    Public Property Werknemer As String = ""

    ''' <summary>Badge van de werknemer die getikt heeft.</summary>
    Public Property Badge As String = ""

    Public Property MedewerkerId As Integer

    Public Property Datum As Date

    ''' <summary>Tikking tijd <see cref="Tikking.Moment"/></summary>
    Public Property Van As TimeSpan

    ''' <summary>Tikking tijd <see cref="Tikking.Tot"/></summary>
    Public Property Tot As TimeSpan
    Public Property ProjectId As String = ""
    Public Property ProjectNaam As String = ""
    Public Property IsRit As Boolean

    ''' <remarks>herleid veld.</remarks>
    Public Property Looncode As Integer

    '''<summary>Afgehouden pauze, in uren bijv. 1.5 is 1u30</summary>
    '''<remarks>Herleid veld: de uren-werfblokken van een dag worden overkoepelend bekeken inzake pauze.</remarks>
    Public Property Pauze As Double

    ''' <summary>
    ''' Meldingen in tekst: tikking incompleet, ontbrekend project,
    ''' tikkingen zonder werfmelding</summary>
    Public Property Meldingen As New List(Of String)

    ''' <summary>Is het overeenkomstig werfblok al aangemaakt?</summary>
    Public Property AlGeboekt As Boolean

    ''' <summary>Herleid veld voor verschil-kolom: hoeveel uren staan al geboekt.</summary>
    Public Property InTaltenix As Double

    Public Property Kiezen As Boolean = True

    ''' <summary>Effectief geboekt.</summary>
    Public Property Geboekt As Boolean

    Public ReadOnly Property Uren As Double
        Get
            ' A negative difference means the block runs past midnight, so 24 hours are added. For
            ' example, 22:00–06:00 gives -16 + 24 = 8 hours.
            Dim totaal = (Tot - Van).TotalHours
            If totaal < 0 Then    'overgang naar nieuwe dag
                totaal += 24
            End If
            ' The pause is subtracted and the result is rounded to two decimals. It is never below
            ' 0, so a pause can't make a block negative.
            Return Math.Max(0, Math.Round(totaal - Pauze, 2))
        End Get
    End Property

    ''' <summary>Voor presentatie op scherm</summary>
    Public ReadOnly Property TijdTekst As String
        Get
            Return $"{Van:hh\:mm}–{Tot:hh\:mm}"
        End Get
    End Property

    ''' <summary>Voor presentatie op scherm</summary>
    Public ReadOnly Property MeldingTekst As String
        Get
            ' Trips always get "rit" as their first message.
            Return String.Join("; ", If(IsRit, {"rit"}.Concat(Meldingen), Meldingen))
        End Get
    End Property

    ''' <summary>Dit werfblok kan geboekt worden</summary>
    Public ReadOnly Property IsKlaar As Boolean
        Get
            ' Meldingen do not block booking; only the employee, the hours and the booked state
            ' do.
            Return MedewerkerId <> 0 AndAlso Uren > 0 AndAlso Not AlGeboekt AndAlso Not Geboekt
        End Get
    End Property

    ''' <summary>Voor presentatie op scherm</summary>
    Public ReadOnly Property Toestand As String
        Get
            Dim result As String
            ' The order sets precedence: the booked states outrank an unknown employee, and that
            ' outranks warnings.
            If Geboekt Then
                result = "Geboekt"
            ElseIf AlGeboekt Then
                result = "Al geboekt"
            ElseIf MedewerkerId = 0 Then
                result = "Onbekend"
            ElseIf Meldingen.Count > 0 Then
                result = "Nakijken"
            Else
                result = "Klaar"
            End If
            Return result
        End Get
    End Property

End Class

''' <summary>Zet een verzameling tikkingen via uren-opties om in een lijst van werfblokken.</summary>
Public NotInheritable Class TikkingOmzetter

    Private Sub New()
    End Sub

    Public Shared Function Zet(tikkingen As IEnumerable(Of Tikking), o As OmzetOpties) As List(Of Werkblok)
        Dim result As New List(Of Werkblok)

        ' A day is the calendar date of Moment, so a block past midnight counts on its start date.
        ' Names are trimmed before grouping.
        For Each dag In tikkingen.GroupBy(Function(t) (t.Werknemer.Trim(), t.Moment.Date)).OrderBy(Function(g) g.Key.Item1).ThenBy(Function(g) g.Key.Item2)

            '-- werknemer
            '-- noteer huidige badge en/of medewerkerId: de eerste tikking van de dag die er een bevat, bepaalt ze.
            Dim huidigeBadge = dag.Select(Function(t) t.Badge).FirstOrDefault(Function(b) b <> "")
            ' This is 0 when no punch has an id. The blocks then show "Onbekend" and IsKlaar stays
            ' false.
            Dim huidigeMedewerkerId = dag.Select(Function(t) t.MedewerkerId).FirstOrDefault(Function(m) m <> 0)
            Dim werkblokken As New List(Of Werkblok)

            '-- Creëer een werfblok en hang dit aan de lijst van de dag.
            Dim fabriceerWerkblok As Func(Of Date, Date, String, Boolean, Werkblok) =
                Function(van, tot, project, rit)
                    Dim blok As New Werkblok With {
                        .Werknemer = dag.Key.Item1,
                        .Badge = If(huidigeBadge, ""),
                        .MedewerkerId = huidigeMedewerkerId,
                        .Datum = dag.Key.Item2,
                        .Van = van.TimeOfDay,
                        .Tot = tot.TimeOfDay,
                        .ProjectId = project,
                        .IsRit = rit,
                        .Looncode = If(rit, o.RitLooncode, o.Looncode)
                    }
                    werkblokken.Add(blok)
                    Return blok
                End Function

            '-- volledige tikkingen (met eindtijd) worden rechtstreeks een werfblok
            For Each wb In From t In dag Where t.Tot IsNot Nothing Order By t.Moment
                Dim blok = fabriceerWerkblok(wb.Moment, wb.Tot.Value, wb.ProjectId, False)
                If wb.ProjectId = "" Then blok.Meldingen.Add("geen project")
            Next

            '-- tikkingen zonder eindtijd
            Dim teMeldenStarts = (From t In dag Where t.Tot Is Nothing Order By t.Moment).ToList

            '-- opeenvolgende tikkingen op hetzelfde project samenvoegen tot een projectblok
            '-- Item1 = project, Item2 = van, Item3 = tot, Item4 = aantal tikkingen, Item5 = of er geen werfmelding is
            Dim projectBlokken As New List(Of (String, Date, Date, Integer, Boolean))
            For Each teMelden In teMeldenStarts
                ' VB compares Nothing as equal to "", so a missing ProjectId becomes "" and Item1
                ' is never Nothing.
                Dim project = If(teMelden.ProjectId <> "", teMelden.ProjectId, "")
                If projectBlokken.Count > 0 AndAlso projectBlokken.Last.Item1 = project AndAlso project <> "" Then
                    '-- als het project al in lijst zit, en niet leeg is: verleng het einde van het blok en verhoog het aantal tikkingen met 1
                    Dim blok = projectBlokken.Last
                    ' The block is flagged as soon as any punch in the run lacks a werfmelding.
                    projectBlokken(projectBlokken.Count - 1) = (blok.Item1, blok.Item2, teMelden.Moment, blok.Item4 + 1, blok.Item5 OrElse Not teMelden.Werfmelding)
                Else
                    '-- voeg een nieuw project toe
                    projectBlokken.Add((project, teMelden.Moment, teMelden.Moment, 1, project <> "" AndAlso Not teMelden.Werfmelding))
                End If
            Next

            '-- per project de projectblok-tijd vast stellen en hang ze ook aan de lijst van de dag.
            For ix = 0 To projectBlokken.Count - 1

                Dim pb = projectBlokken(ix)

                If pb.Item1 <> "" Then

                    Dim van = pb.Item2

                    '-- haal de vorige project-blok tijden binnen
                    Dim vorigeBlok = If(ix > 0, projectBlokken(ix - 1), Nothing)

                    '-- bij één rit per dag: laat het blok starten bij het einde van het vorige projectblok,
                    '-- zodat de reistijd ertussen meetelt
                    If o.Ritten = 1 AndAlso ix > 0 AndAlso vorigeBlok.Item1 <> "" Then
                        ' This only happens when the previous block has a project. A block with a
                        ' single punch then gets a real length instead of van = tot.
                        van = vorigeBlok.Item3
                    End If

                    Dim blok = fabriceerWerkblok(van, pb.Item3, pb.Item1, False)

                    If pb.Item4 = 1 Then
                        blok.Meldingen.Add($"maar één tikking op {pb.Item1} ({pb.Item2:HH\:mm}): vertrek of aankomst ontbreekt")
                    End If

                    If pb.Item5 Then
                        blok.Meldingen.Add($"geen werfmelding")
                    End If

                End If
            Next

            '-- ritten: zo is de periode tussen twee projectblokken automatisch een rit
            If o.Ritten = 2 Then
                For ix = 1 To projectBlokken.Count - 1
                    Dim pb1 = projectBlokken(ix - 1)
                    Dim pb2 = projectBlokken(ix)
                    If pb2.Item2 > pb1.Item3 Then
                        ' A trip is only made when there is a positive gap. It books on the next
                        ' block's project, or on the previous one when the next has none.
                        fabriceerWerkblok(pb1.Item3, pb2.Item2, If(pb2.Item1 <> "", pb2.Item1, pb1.Item1), True)
                    End If
                Next
            End If

            '-- afronden van werftijden naar kwartieren
            If o.Kwartier Then
                For Each air In werkblokken
                    ' This applies to trips as well. For example, 07:52 becomes 08:00 and 16:07
                    ' becomes 16:00.
                    Dim overNacht = air.Tot < air.Van
                    air.Van = TimeSpan.FromMinutes(Math.Ceiling(air.Van.TotalMinutes / 15) * 15)
                    air.Tot = TimeSpan.FromMinutes(Math.Floor(air.Tot.TotalMinutes / 15) * 15)
                    '-- eindtijd mag niet voor begintijd vallen (behalve bij overgang naar nieuwe dag)
                    If Not overNacht AndAlso air.Tot < air.Van Then
                        air.Tot = air.Van
                    End If
                Next
            End If

            '-- pauze: de lonende blokken van een werkdag worden overkoepelend bekeken inzake pauze
            Dim lonendeBlokken = werkblokken.Where(Function(b) Not b.IsRit).ToList
            If o.PauzeMinuten > 0 Then
                ' Pauze is still 0 on every block here, so the sum is the gross hours. The
                ' threshold is inclusive.
                If lonendeBlokken.Sum(Function(b) b.Uren) >= o.PauzeVanafUren Then
                    ' The whole pause goes to the longest block and is capped at that block's
                    ' hours. On a tie, the earliest block in the list takes it. For example, 30
                    ' minutes gives 0.5.
                    With lonendeBlokken.OrderByDescending(Function(b) b.Uren).First
                        .Pauze = Math.Min(.Uren, o.PauzeMinuten / 60)
                    End With
                End If
            End If

            ' This only happens when every punch lacks an end time and a project. The placeholder
            ' has zero hours.
            If werkblokken.Count = 0 Then
                '-- geen werfblokken gevonden op een werkdag: niet kiezen
                Dim dagAfwezig As New Werkblok With {
                    .Werknemer = dag.Key.Item1,
                    .Badge = If(huidigeBadge, ""),
                    .MedewerkerId = huidigeMedewerkerId,
                    .Datum = dag.Key.Item2,
                    .Kiezen = False
                }
                dagAfwezig.Meldingen.Add("geen tikkingen op een werf")
                werkblokken.Add(dagAfwezig)
            End If

            ' Within a day the blocks are ordered by start time, and days are ordered by name,
            ' then date.
            result.AddRange(From b In werkblokken Order By b.Van)
        Next

        '-- blokken zonder uren worden niet gekozen

        For Each mw In result
            ' This also covers single-punch blocks of zero length and the placeholder day.
            If mw.Uren <= 0 Then
                mw.Kiezen = False
            End If
        Next

        Return result
    End Function

    ''' <summary>Vergelijkt twee namen ongeacht hoofdletters en de volgorde van voor- en achternaam.</summary>
    Public Shared Function ZelfdeNaam(a As String, b As String) As Boolean

        '-- Namen normaliseren door de delen te ordenen
        Dim ordeNormaliseren As Func(Of String, String) =
            Function(s As String)
                Dim spatie As String = " "
                ' This splits on spaces and commas, so "Peeters, Jan" equals "jan peeters".
                ' Repeated words are kept, so "jan jan" does not equal "jan".
                Dim tok() As String = If(s, "").ToLowerInvariant.Split({" "c, ","c},
                                   StringSplitOptions.RemoveEmptyEntries)

                Return String.Join(spatie, tok.OrderBy(Function(x) x))
            End Function

        '-- zijn de geordende namen gelijk en niet leeg
        Return (ordeNormaliseren(a) <> "") AndAlso (ordeNormaliseren(a) = ordeNormaliseren(b))
    End Function

End Class

End Namespace
