' Holds one project's summary figures as settable properties and derives totals, margins,
' percentages and status flags from them each time they are read. Hours, sales and cost totals are
' sums of their parts. Budget and the hours percentage are aggregated over the Kostsoorten list.
' Margin, invoicing and work-in-progress figures build on those sums. The stored figures and
' Kostsoorten must therefore be filled before the derived properties give meaningful values.
Namespace Projecten
    Public Class ProjectKort
        'Gebruikt voor cache op home form'

        Public Property Id As String = ""
        Public Property Omschrijving As String = ""
        Public Property KlantId As Integer
        Public Property Klant As String = ""
        Public Property StatusCode As Integer
        Public Property Status As String = ""
        Public Property ProjectleiderId As Integer
        Public Property Projectleider As String = ""
        Public Property Werfleider As String = ""
        Public Property Aard As String = ""
        Public Property Dossier As String = ""
        Public Property Start As Date?
        Public Property Einde As Date?
        Public Property Aangemaakt As Date?
        Public Property Actief As Boolean
        Public Property Intern As Boolean
        Public Property Geblokkeerd As Boolean
        Public Property HeeftOfferte As Boolean
        Public Property UrenOfferte As Double                                   'Regie en forfaitaire prestaties samen'
        Public Property UrenRegie As Double
        ''' <summary>
        ''' Recomputed on each read rather than stored, e.g. 120 offerte hours plus 30 regie hours
        ''' give 150.
        ''' </summary>
        Public ReadOnly Property UrenVoorzien As Double
            Get
                Return UrenOfferte + UrenRegie
            End Get
        End Property
        Public Property UrenGepresteerd As Double
        Public Property VerkoopBasis As Double                                  'Offertepost van het soort Regie of Prijs'
        Public Property VerkoopMeerwerk As Double                               'Offertepost van het soort MDW of Opdracht'
        Public Property VerkoopNacalculatie As Double
        ''' <summary>
        ''' Margin, invoicing, work-in-progress and recency checks all read this sum, so they change
        ''' whenever any of its three parts is set.
        ''' </summary>
        Public ReadOnly Property Verkoop As Double
            Get
                Return VerkoopBasis + VerkoopMeerwerk + VerkoopNacalculatie
            End Get
        End Property
        Public Property KostNacalculatie As Double
        Public Property KostArbeid As Double
        Public Property KostTransport As Double
        ''' <summary>
        ''' Feeds OnderhandenWerk; like Verkoop it is never cached.
        ''' </summary>
        Public ReadOnly Property Kost As Double
            Get
                Return KostNacalculatie + KostArbeid + KostTransport
            End Get
        End Property
        Public Property OpenBestellingen As Double
        Public Property Reservatie As Double
        Public Property Gefactureerd As Double                                  'Inclusief raming regieprestaties'
        Public Property GefactureerdExclRegie As Double
        Public Property Gevorderd As Double
        Public Property BedrijfskostPerUur As Double
        Public Property PctLeider As Double?
        'Persoonlijke cijfers'
        Public Property UrenLeider As Double
        'Facturatie'
        Public Property LaatsteActiviteit As Date?
        Public Property LaatsteFactuur As Date?
        Public Property Staten As Integer
        Public Property LaatsteStaat As Date?
        Public Property StatenOpen As Integer
        Public Property BedragStatenOpen As Double
        Public Property OudsteOpenStaat As Date?
        Public Property StatenNietGoedgekeurd As Integer
        Public Property GefactureerdNaStaat As Double
        ''' <summary>
        ''' Starts as an empty list, so Budget and PctUren give 0 or Nothing instead of failing;
        ''' assigning Nothing would make their Sum calls throw.
        ''' </summary>
        Public Property Kostsoorten As New List(Of Kostsoortcijfers)
        'Gezondheid'
        Public Property VerwachteEindkost As Double
        Public Property TaltenixEindkost As Double                                 'Grootste van werkelijke en verwachte kost exclusief overbedeling'
        Public Property Gezondheid As String = ""
        Public Property Reden As String = ""
        Public Property Facturatie As String = ""
        Public Property Voortgang As Double
        Public Property VoortgangBron As String = ""
        Public Property Achterstand As Double
        'Berekende velden'
        Public ReadOnly Property Budget As Double
            Get
                ' An empty list yields 0.
                Return Kostsoorten.Sum(Function(k) k.Budget)
            End Get
        End Property

        Public ReadOnly Property VerwachteMarge As Double
            Get
                ' Uses the expected end cost, not the current Kost, e.g. sales 10000 minus
                ' expected end cost 8500 gives 1500.
                Return Verkoop - VerwachteEindkost
            End Get

        End Property
        Public ReadOnly Property MargePct As Double?
            Get
                ' Rounding to cents treats residues such as 0.004 as zero, so a near-zero divisor
                ' cannot produce a huge percentage. Nothing keeps "no sales" apart from a real 0%
                ' margin. With 1500 on 10000 the result is 15.
                If Math.Round(Verkoop, 2) = 0 Then Return Nothing
                Return VerwachteMarge / Verkoop * 100
            End Get
        End Property
        Public ReadOnly Property PctUren As Double?
            Get
                Dim budgetUren = Kostsoorten.Sum(Function(k) k.BudgetUren)
                ' No budget hours, including an empty list, returns Nothing instead of a Double
                ' division giving Infinity or NaN. Example: 90 worked hours on 120 budgeted give
                ' 75.
                If budgetUren = 0 Then Return Nothing

                Dim gepresteerdUren = Kostsoorten.Sum(Function(k) k.WerkelijkeUren)

                Return gepresteerdUren / budgetUren * 100
            End Get
        End Property

        Public ReadOnly Property NogTeFactureren As Double
            Get
                ' The larger invoiced figure is subtracted, so the result is never above the
                ' Taltenix figure. Example: sales 10000, invoiced 6000 and 5500 excluding regie
                ' give 4000. It can go negative.
                Return Verkoop - Math.Max(Gefactureerd, GefactureerdExclRegie)
            End Get
        End Property
        Public ReadOnly Property NogTeFacturerenTaltenix As Double
            Get
                ' Ignores Gefactureerd, e.g. sales 10000 and 5500 invoiced excluding regie give
                ' 4500.
                Return Verkoop - GefactureerdExclRegie
            End Get
        End Property
        Public ReadOnly Property OnderhandenWerk As Double
            Get
                ' Once invoicing reaches sales to the cent, there is no work in progress.
                ' Otherwise it is cost minus invoiced, which goes negative when invoicing runs
                ' ahead of cost. Example: cost 7000, invoiced 6000, sales 10000 gives 1000.
                If Math.Round(Gefactureerd, 2) >= Math.Round(Verkoop, 2) Then Return 0
                Return Kost - Gefactureerd
            End Get
        End Property
        Public ReadOnly Property IsRecent As Boolean
            Get
                ' Falls back to the creation date when there is no activity. With neither date,
                ' GetValueOrDefault gives Date.MinValue, so the check fails. The two-year window
                ' is measured from today's date on each read.
                Return Actief AndAlso Not Intern AndAlso Math.Round(Verkoop, 2) > 0 AndAlso
                If(LaatsteActiviteit, Aangemaakt).GetValueOrDefault >= Today.AddYears(-2)
            End Get
        End Property
        Public ReadOnly Property IsLopend As Boolean
            Get
                ' Unlike IsRecent there is no fallback to Aangemaakt, so a project without
                ' recorded activity is never running.
                Return Actief AndAlso Not Intern AndAlso LaatsteActiviteit.HasValue AndAlso LaatsteActiviteit.Value >= Today.AddMonths(-6)
            End Get
        End Property
    End Class
End Namespace
