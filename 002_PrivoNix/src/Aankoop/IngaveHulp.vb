Imports PrivoNix.Relaties
Imports PrivoNix.Documenten

Namespace Aankoop

    ''' Alle keuzelijsten die nodig zijn om de aankoopfacturen in te geven
    Public Class IngaveKeuzes

        ''' Alle dagboeken waarin een aankoop kan staan.
        Public Property Dagboeken As New List(Of String)

        ''' Alle BTW-types 
        Public Property BtwTypes As New List(Of Keuze)

        ''' Alle BTW-tarieven
        Public Property BtwTarieven As New List(Of BtwTarief)

        ''' Alle actieve rekeningen
        Public Property Rekeningen As New List(Of String)

        ''' Alle activiteiten
        Public Property Fasen As New List(Of Keuze)

        ''' Alle Kostsoorten uit de cataloog
        Public Property Kostsoorten As New List(Of Keuze)

        ''' Alle statussen 
        Public Property Statussen As New List(Of Keuze)

        ''' Alle Ventilatiecodes 
        Public Property Ventilatiecodes As New List(Of Keuze)

        ''' Alle btw-vakken
        Public Property Btwvakken As New List(Of String)

        ''' Alle medewerkers
        Public Property Medewerkers As New List(Of String)

        ''' Of er op het einde een controletotaal ingegeven kan/moet worden op de TVA van de leverancier
        Public Property ControleTotaal As Boolean

        ''' Of het aanbevolen is om het leveranciersnummer in te geven.
        Public Property LeveranciersnummerVerplicht As Boolean

        ''' Ingave met minder velden (fase, kostsoort, status, ventilatiecode verborgen)
        '''
        ''' Dit is bedoeld voor een gebruiker die enkel sociale bijdragen, bezoldigingen en dergelijke
        ''' boekt op opdracht van enkel 1 kostenplaats
        Public Property KorteIngave As Boolean

    End Class

    Public Class IngaveResultaat

        Public Property Id As Integer

        Public Property Journaal As String = ""

        Public Property Fout As String = ""

        Public Property Meldingen As New List(Of String)

    End Class

    ''' Betaling op een aankoop: wat, wanneer, hoeveel, in welke REK.RKO?
    Public Class AankoopBetaling

        Public Property Id As Integer

        Public Property Datum As Date?

        Public Property Bedrag As Double

        Public Property Opmerking As String = ""

        Public Property Bron As String = ""

        Public Property Door As String = ""

        Public Property Gemaakt As Date?

        Public ReadOnly Property ZonderDetail As Boolean
            Get
                ' An Id of 0 marks a payment without its own detail record.
                Return Id = 0
            End Get
        End Property

    End Class

    ''' Geeft terug of de aankoopfactuur volledig betaald is
    Public Class Betaalstand

        Public Property AankoopId As Integer

        ''' Of het om een creditnota gaat
        Public Property IsCreditnota As Boolean

        ''' Te betalen, inclusief vervallen creditnota's
        Public Property Betaaltotaal As Double

        ''' De som van alle aankoopfacturen, zonder de vervallen creditnota's af te trekken
        Public Property TeBetalenTotaal As Double

        ''' Wat is er al betaald
        Public Property Betaald As Double

        ''' Saldo
        Public Property Saldo As Double

        ''' Wat moet er nog betaald worden?
        Public Property TeBetalen As Double

        Public Property Betaaldatum As Date?

        ''' Totaal van kredietelementen min debetelementen voor deze rekening
        Public Property Uittrekselbedrag As Double

        Public Property Opmerking As String = ""

        ''' Of de factuur volledig betaald is
        Public Property FactuurBetaald As Boolean

        ''' De status van de aankoops
        Public Property Status As Integer

        ''' De status in tekstvorm
        Public Property StatusTekst As String = ""

        ''' De vervaldag
        Public Property Vervaldatum As Date?

        Public Property Betalingen As New List(Of AankoopBetaling)

        ReadOnly Property Open As Double
            Get
                ' When Betaaltotaal rounds to 0.00, TeBetalenTotaal is used instead. For example,
                ' Betaaltotaal 0, TeBetalenTotaal 150 and Betaald 100 leave 50.00 open.
                Return AankoopIngaveRegels.RondFormat((If(Math.Abs(Betaaltotaal) < 0.005, TeBetalenTotaal, Betaaltotaal) - Betaald))
            End Get
        End Property

    End Class

    ''' De rekenregels om een aankoopfactuur in te voeren.
    Public Module AankoopIngaveRegels

        Public Function Rond2(x As Double) As Double
            ' Rounds half to even, so 2.665 gives 2.66. The value goes through Decimal first, so
            ' NaN, infinity or a value beyond Decimal's range throws OverflowException.
            Return Convert.ToDouble(Math.Round(New Decimal(x), 2, MidpointRounding.ToEven))
        End Function

        Public Function RondFormat(x As Double) As Double
            ' Rounds half away from zero, so 2.665 gives 2.67 and -2.665 gives -2.67. Rond2 and
            ' this function can differ by a cent on the same input.
            Return Convert.ToDouble(Math.Round(New Decimal(x), 2, MidpointRounding.AwayFromZero))
        End Function

        ''' <summary>
        ''' Lines in these vakken do not lower the amount still to book in TeBoeken.
        ''' </summary>
        Public ReadOnly BtwVakkenZonderTeBoeken As String() = {"85", "86", "87"}

        ''' De BTW voor 1 lijn
        Public Function LijnBtw(bedrag As Double, percentage As Double) As Double
            ' 33.35 at 21% gives 7.0035, stored as 7.00.
            Return Rond2(bedrag * percentage / 100.0)
        End Function

        Public Function Korting(excl As Double, procent As Double) As Double
            ' Zero percent returns 0 without rounding.
            If procent = 0 Then Return 0

            Return RondFormat(excl * procent / 100.0)
        End Function

        Public Function Mvh(excl As Double, korting As Double) As Double
            Return RondFormat(excl - korting)
        End Function

        Public Function VoorstelIncl(excl As Double, tarief As Double, korting As Double) As Double
            ' VAT is taken on excl minus korting, but korting itself is not subtracted. Excl 100,
            ' tarief 21 and korting 10 give 100 + 21 - 2.10 = 118.90.
            Return RondFormat(excl + (excl * tarief / 100) - korting * tarief / 100)
        End Function

        ''' Bereken het voorlopige btw-totaal
        Public Function KopBtw(excl As Double, incl As Double, nietOnderworpen As Double, nietRecup As Double) As Double
            Return RondFormat(incl - excl - nietOnderworpen - nietRecup)
        End Function

        Public Function TeBoeken(mvh As Double, nietOnderworpen As Double, nietRecup As Double, lijnen As IEnumerable(Of IngaveLijn)) As Double
            ' Lines in btw-vak 85, 86 or 87 are skipped. A missing vak counts as empty, and spaces
            ' are trimmed, so " 85" is skipped too. Each line is rounded before summing.
            Dim totaalLijnen = lijnen _
                .Where(Function(l) Not BtwVakkenZonderTeBoeken.Contains((If(l.Btwvak, "")).Trim)) _
                .Sum(Function(l) RondFormat(l.Bedrag))

            ' This is what remains after the lines, so it is negative when the lines exceed the
            ' header amounts.
            Dim terBoeken = RondFormat(mvh + nietOnderworpen + nietRecup - totaalLijnen)

            Return terBoeken
        End Function

        ''' Het verschil met het ingegeven incl-bedrag
        Public Function VerschilMetIncl(lijnen As IEnumerable(Of IngaveLijn), korting As Double, incl As Double) As Double
            Dim excl = 0.0
            Dim btw = 0.0

            ' Amounts and VAT are summed per BtwCode and only then rounded. The result can
            ' therefore differ by a cent from rounding every line.
            For Each groep In lijnen.GroupBy(Function(l) l.BtwCode)
                excl += Rond2(groep.Sum(Function(l) l.Bedrag))
                btw += Rond2(groep.Sum(Function(l) l.Btw))
            Next

            ' Korting is added to excl and VAT before the comparison with incl.
            Return RondFormat(incl - (excl + btw + korting))
        End Function

        ''' Totaalbedrag van een nieuw ingegeven factuur
        Public Function Betaaltotaal(mvh As Double, nietOnderworpen As Double, nietRecup As Double, btw As Double) As Double
            Return RondFormat(nietOnderworpen + mvh + nietRecup + btw)
        End Function

        Public Function Vervaldag(datum As Date, termijn As Integer) As Date
            ' A termijn of zero or less falls back to 4.
            Dim termijnDagen = If(termijn > 0, termijn, 4)

            ' Termijn 18 does not go through FactuurRegels. It gives the last day of the month
            ' that lies 120 days after the invoice date.
            If termijnDagen = 18 Then
                Dim deTweedeMaand = datum.Date.AddDays(120)
                Dim deVijftiende = New Date(deTweedeMaand.Year, deTweedeMaand.Month, 1)
                deVijftiende = deVijftiende.AddMonths(1).AddDays(-1)

                Return deVijftiende
            End If

            Return FactuurRegels.Vervaldag(datum, termijnDagen)
        End Function

        ''' Geeft 
        ''' - een warning terug als het de ogm-opmaak niet lijkt te zijn, maar wel verdacht veel
        ''' lijkt op een ogm
        ''' - een leeg string als het ogm in orde is. 
        Public Function OgmWaarschuwing(ogm As String) As String
            Dim mededeling = (If(ogm, "")).Trim

            If mededeling = "" Then
                Return ""
            End If

            ' Text with any other character gets no warning, even if it holds 12 digits.
            If Not mededeling.All(Function(c) Char.IsDigit(c) OrElse c = "+"c OrElse c = "/"c _
                OrElse c = " "c OrElse c = "*"c _
            ) Then
                Return ""
            End If

            ' Only exactly 12 digits are checked. More or fewer give no warning.
            If mededeling.Where(Function(c) Char.IsDigit(c)).Count <> 12 Then
                Return ""
            End If

            ' An empty result from OgmCijfers is read as a failed check digit.
            If Betaalbestand.OgmCijfers(mededeling) = "" Then
                Return "Het controlegetal van de gestructureerde mededeling klopt niet: kijk ze na."
            End If

            Return ""
        End Function

    End Module

    ''' 1 bestelbon, eventueel gedeeltelijk geleverd
    Public Class BestelbonKort

        Public Property Nummer As String = ""

        Public Property Datum As Date?

        Public Property LeverancierId As Integer

        Public Property Leverancier As String = ""

        Public Property ProjectId As String = ""

        Public Property Referentie As String = ""

        Public Property Status As String = ""

        Public Property Leverdatum As Date?

        Public Property Waarde As Double

        Public Property OpenWaarde As Double

        Public Property Lijnen As Integer

        Public Property LijnenOpen As Integer

        Public Property Doorgeboekt As Boolean

        Public ReadOnly Property IsTeLaat As Boolean
            Get
                ' Only late when something is still open and the delivery date is strictly before
                ' today's local date.
                Return OpenWaarde <> 0 AndAlso Leverdatum.HasValue AndAlso Leverdatum.Value < Date.Today
            End Get
        End Property

        Public ReadOnly Property Toestand As String
            Get
                ' The order matters. Fully delivered wins over late, and late wins over partly
                ' delivered.
                If LijnenOpen = 0 Then
                    Return "Geleverd"

                ElseIf IsTeLaat Then
                    Return "Te laat, nog niet geleverd"

                ElseIf LijnenOpen < Lijnen Then
                    Return "Deels geleverd"
                Else
                    Return "Open"

                End If
            End Get
        End Property

    End Class

End Namespace
