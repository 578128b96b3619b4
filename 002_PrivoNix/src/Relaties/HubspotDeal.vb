' Models deals and a per-company collection of them, deriving status and totals from the stored
' fields on each read. The date-based properties compare against Date.Today, so the same deal can
' change category as days pass. The collection's sums work either on the open subset or on the
' closing-date year, and treat a missing amount or probability as zero.
Namespace Relaties
    Public Class HubspotDeal
        Public Property Id As String = ""

        Public Property Naam As String = ""
        Public Property Bedrag As Double?
        Public Property Munt As String = ""

        Public Property Fase As String = ""
        Public Property FaseId As String = ""
        Public Property Pipeline As String = ""

        Public Property Kans As Double?
        Public Property IsGesloten As Boolean
        Public Property IsGewonnen As Boolean

        Public Property Sluitdatum As Date?
        Public Property Aangemaakt As Date?
        Public Property Gewijzigd As Date?

        Public Property Eigenaar As String = ""
        Public Property EigenaarId As String = ""

        Public Property Soort As String = ""
        Public Property VolgendeStap As String = ""
        Public Property Omschrijving As String = ""
        Public Property RedenVerloren As String = ""

        Public Property Url As String = ""

        Public Property Klant As String = ""

        Public Property KlantRelatieId As Integer

        Public ReadOnly Property Toestand As String
            Get
                ' Closed deals are labelled won or lost from IsGewonnen alone; open deals also get
                ' the overdue label when IsTeLaat holds.
                If IsGesloten Then
                    Return If(IsGewonnen, "Gewonnen", "Verloren")
                End If

                Return If(IsTeLaat, "Open · te laat", "Open")
            End Get
        End Property

        ''' <summary>Nog niet gesloten, maar de sluitdatum is voorbij.</summary>
        Public ReadOnly Property IsTeLaat As Boolean
            Get
                ' Only dates are compared, so a deal closing today is not yet late; an open deal
                ' without a closing date is never late.
                Return Not IsGesloten AndAlso Sluitdatum.HasValue AndAlso Sluitdatum.Value.Date < Date.Today
            End Get
        End Property

        ''' <summary>Open deal zonder sluitdatum, of waarvan de sluitdatum
        ''' dichtbij is: tot een maand achter de rug, twee weken vooruit.</summary>
        Public ReadOnly Property IsOpTeVolgen As Boolean
            Get
                If IsGesloten Then Return False
                If Not Sluitdatum.HasValue Then Return True
                Dim d = Sluitdatum.Value.Date
                ' Both bounds are inclusive: a date exactly 30 days back or 14 days ahead still
                ' qualifies, and one day beyond either bound does not.
                Return d >= Date.Today.AddDays(-30) AndAlso d <= Date.Today.AddDays(14)
            End Get
        End Property

        ''' <summary>Te lang open zonder sluitdatum-update — niet op te volgen,
        ''' eerder opschonen of stilzetten.</summary>
        Public ReadOnly Property IsVergeten As Boolean
            Get
                ' This is strictly below the lower bound of IsOpTeVolgen, so a dated open deal is
                ' either to follow up, forgotten, or more than 14 days ahead, and never two of
                ' these at once.
                Return Not IsGesloten AndAlso Sluitdatum.HasValue AndAlso Sluitdatum.Value.Date < Date.Today.AddDays(-30)
            End Get
        End Property
    End Class

    Public Class HubspotDeals
        Public Property BedrijfId As String = ""

        Public Property BedrijfNaam As String = ""

        Public Property BedrijfUrl As String = ""

        Public Property GevondenOp As String = ""

        ''' <summary>
        ''' Starts as an empty list, so the aggregates on a fresh instance return 0.
        ''' </summary>
        Public Property Deals As New List(Of HubspotDeal)

        Public Property Melding As String = ""

        Public ReadOnly Property Open As IEnumerable(Of HubspotDeal)
            Get
                ' A lazy query, re-evaluated on each enumeration, so OpenBedrag and Gewogen
                ' reflect the current list contents.
                Return Deals.Where(Function(d) Not d.IsGesloten)
            End Get
        End Property

        Public ReadOnly Property OpenBedrag As Double
            Get
                Return Open.Sum(Function(d) d.Bedrag.GetValueOrDefault())
            End Get
        End Property

        Public ReadOnly Property Gewogen As Double
            Get
                ' Kans is read as a percentage: an amount of 1000 at Kans 40 adds 400, and a deal
                ' without Kans adds nothing.
                Return Open.Sum(Function(d) d.Bedrag.GetValueOrDefault() * d.Kans.GetValueOrDefault() / 100)
            End Get
        End Property

        Public Function GewonnenIn(jaar As Integer) As Double
            ' Counts won deals with a closing date in the given calendar year; the result is 0
            ' when none match.
            Return Deals.Where(Function(d) d.IsGewonnen AndAlso d.Sluitdatum.HasValue AndAlso d.Sluitdatum.Value.Year = jaar) _
                        .Sum(Function(d) d.Bedrag.GetValueOrDefault())
        End Function

        Public Function VerlorenIn(jaar As Integer) As Double
            ' A lost deal is one that is closed and not won, with a closing date in the given
            ' year.
            Return Deals.Where(Function(d) d.IsGesloten AndAlso Not d.IsGewonnen AndAlso d.Sluitdatum.HasValue AndAlso d.Sluitdatum.Value.Year = jaar) _
                        .Sum(Function(d) d.Bedrag.GetValueOrDefault())
        End Function
    End Class
End Namespace
