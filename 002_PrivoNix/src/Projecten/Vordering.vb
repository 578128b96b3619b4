' Holds one periodic project claim with its lines and derives totals per work type. Totalen groups
' post lines into Basis, Meerwerk and Extra, adds earlier amounts and the dossier's deduction
' percentage, and Totaal sums their Excl values. HerrekenHerziening reuses Totalen to feed the
' revision object, and for Pk revisions it also copies earlier-claim figures from PkVorig before
' calculating.
Namespace Projecten

''' <summary>
''' Eén periodieke vordering van een project, met haar lijnen.
''' </summary>
Public Class Vordering
    Public Property ProjectId As String = ""
    ''' <summary>Volgnummer, 0 = nieuw</summary>
    Public Property Nr As Integer
    Public Property Van As Date = Date.Today
    Public Property Tot As Date = Date.Today
    Public Property Datum As Date = Date.Today
    Public Property Werkdagen As Integer
    Public Property Feestdagen As Integer
    Public Property Weerverlet As Integer
    Public Property Schorsing As Integer
    Public Property Verlof As Integer
    Public Property Divers As Integer
    Public Property Goedgekeurd As Boolean
    Public Property Eindstaat As Boolean
    Public Property Gefactureerd As Boolean
    Public Property Afgesloten As Boolean
    Public Property Status As Integer
    Public Property Opmerking As String = ""
    Public Property Lijnen As New List(Of VorderingLijn)

    ''' <summary>Herzieningsbedragen die de gebruiker wil vastleggen</summary>
    Public Property Herziening As Herziening

    ''' <summary>Bedragen van de vorige vorderingen per werksoort</summary>
    Public Property VorigBasis As Double
    Public Property VorigMeerwerk As Double
    Public Property VorigExtra As Double
    Public Property PkVorig As New PkVoorgaand
    Public Property VorigeFaseA As Boolean = True

    Public ReadOnly Property Nieuw As Boolean
        Get
            Return Nr = 0
        End Get
    End Property
    Public ReadOnly Property Totaaldagen As Integer
        Get
            ' Subtracts without a floor: 22 workdays minus 1 holiday and 2 weather days gives 19.
            ' Larger deductions give a negative count.
            Return Werkdagen - Feestdagen - Weerverlet - Schorsing - Verlof - Divers
        End Get
    End Property

    ''' <summary>
    ''' Rounds to cents with midpoints away from zero, so 0.125 becomes 0.13, where Math.Round's
    ''' default would give 0.12.
    ''' </summary>
    Public Shared Function Rond(x As Double) As Double
        Return Math.Round(x, 2, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>Aanneming en aftrekken per werksoort</summary>
    Public Function Totalen(dossier As Vorderingsdossier) As List(Of VorderingSoortTotaal)
        Dim l As New List(Of VorderingSoortTotaal)
        ' This order fixes list positions 0, 1 and 2, which HerrekenHerziening reads by index.
        For Each soort In {WerkSoort.Basis, WerkSoort.Meerwerk, WerkSoort.Extra}
            Dim lijn = Lijnen.Where(Function(x) x.IsPost AndAlso x.Soort = soort).ToList
            Dim t As New VorderingSoortTotaal With {
                .Soort = soort,
                .Aanneming = Rond(lijn.Sum(Function(x) x.Hoeveelheid * x.Eenheidsprijs))}

            t.Vorig = If(soort = WerkSoort.Basis, VorigBasis,
                      If(soort = WerkSoort.Meerwerk, VorigMeerwerk, VorigExtra))

            ' Het aftrekpercentage uit het dossier is leidend.
            t.AftrekPerc = If(dossier Is Nothing, 0, dossier.Aftrek(soort))

            ' Extra lines count as non-revisable whatever their Herzienbaar flag, so the two sums
            ' together cover every post line of the type.
            t.NuHerzienbaar = Rond(lijn.Where(Function(x) x.Herzienbaar AndAlso soort <> WerkSoort.Extra).Sum(Function(x) x.Bedrag))
            t.NuNietHerzienbaar = Rond(lijn.Where(Function(x) Not x.Herzienbaar OrElse soort = WerkSoort.Extra).Sum(Function(x) x.Bedrag))

            If Herziening IsNot Nothing Then
                ' Extra gets a revision amount of 0. Without a Herziening object the field keeps
                ' its default.
                t.Herziening = If(soort = WerkSoort.Basis, Herziening.BedragBasis, If(soort = WerkSoort.Meerwerk, Herziening.BedragMeerwerk, 0))
            End If

            l.Add(t)
        Next

        Return l
    End Function

    Public Function Totaal(dossier As Vorderingsdossier) As Double
        Return Rond(Totalen(dossier).Sum(Function(t) t.Excl))
    End Function

    ''' <summary>Herberekent de herziening op basis van de huidige lijnen.</summary>
    Public Sub HerrekenHerziening()
        If Herziening Is Nothing Then Exit Sub
        ' Without a dossier only AftrekPerc stays 0; the line sums equal those used by Totaal.
        Dim soortTotalen = Totalen(Nothing)

        Dim h As Herziening = Herziening
        h.PBasis = soortTotalen(0).NuHerzienbaar
        h.PMeerwerk = soortTotalen(1).NuHerzienbaar

        If h.IsPk Then
            h.NuTotaalBasis = soortTotalen(0).Nu

            h.Dagen = Totaaldagen
            h.VorigeDagen = PkVorig.VorigeDagen
            h.VorigeDagenS = PkVorig.VorigeDagenS
            h.VorigHerzienbaarBasis = PkVorig.VorigHerzienbaarBasis
            h.VorigHerzienbaarMeerwerk = PkVorig.VorigHerzienbaarMeerwerk
            h.MkVorigBasis = PkVorig.MkVorigBasis
            h.MkVorigMeerwerk = PkVorig.MkVorigMeerwerk

            h.AftrekBasis = PkVorig.AftrekBasis
            h.AftrekMeerwerk = PkVorig.AftrekMeerwerk

            ' Cleared first so that an earlier error does not remain after a successful
            ' calculation.
            h.Fout = ""

            Try
                h.Reken()
            Catch ex As InvalidOperationException
                h.Fout = ex.Message
                h.WisPkUitkomst()
            End Try
        End If
    End Sub

    ''' <summary>De maand waarvoor de index wordt toegepast</summary>
    Public ReadOnly Property IndexMaand As Date
        Get
            ' Any Van within a month maps to the first day of that month; Tot plays no part.
            Return New Date(Van.Year, Van.Month, 1)
        End Get
    End Property

    ''' <summary>Telt het aantal weekdagen (maandag tot vrijdag) tussen twee data.</summary>
    Public Shared Function TelWerkdagen(van As Date, tot As Date) As Integer
        ' Both ends are inclusive and time parts are ignored, so Friday to the next Monday gives
        ' 2. A Tot before Van gives 0. Holidays are still counted.
        Dim t As Integer
        Dim d As Date = van.Date
        While d <= tot.Date
            If d.DayOfWeek <> DayOfWeek.Saturday AndAlso d.DayOfWeek <> DayOfWeek.Sunday Then t += 1
            d = d.AddDays(1)
        End While

        Return t
    End Function

End Class

End Namespace
