' Pairs one TALTENIX sales document with its accounting-package counterpart and the comparison
' outcome. Derived properties turn the type code into text, compute the amount difference, and
' leave the verdict to Vergelijking.
Namespace Boekhouding
    ''' <summary>
    ''' Eén rij uit de vergelijking van TALTENIX-verkopen met de verkopen in
    ''' het boekhoudpakket. Dit is een plat overzichtsrecord.
    ''' </summary>
    Public Class VergelijkRij
        Public Property Uitkomst As String = ""
        Public Property Uitleg As String = ""
        Public Property Soort As Integer = 1
        Public Property Nummer As String = ""
        Public Property InTaltenix As Boolean
        Public Property Datum As Date?
        Public Property Klant As String = ""
        Public Property Klantnummer As String = ""
        Public Property TaltenixIncl As Double?
        Public Property TaltenixBtw As Double?
        Public Property Doorgeboekt As Boolean
        Public Property InPakket As Boolean
        Public Property PakketNummer As String = ""
        Public Property PakketDatum As Date?
        Public Property PakketKlant As String = ""
        Public Property PakketKlantCode As String = ""
        Public Property PakketIncl As Double?
        Public Property PakketBtw As Double?
        Public Property PakketStatus As String = ""
        Public Property Aantal As Integer

        Public ReadOnly Property SoortTekst As String
            Get
                ' Only 2 gives Creditnota; any other value, including the default 1 or 0, reads as
                ' Factuur.
                Return If(Soort = 2, "Creditnota", "Factuur")
            End Get
        End Property

        Public ReadOnly Property Verschil As Double?
            Get
                ' Nothing when either side lacks an amount, so a one-sided row shows no difference
                ' rather than the full amount.
                If TaltenixIncl Is Nothing OrElse PakketIncl Is Nothing Then Return Nothing
                ' Absolute values ignore the sign of credit notes: TALTENIX -121.00 against
                ' package 100.00 gives 21.00.
                Return Math.Round(Math.Abs(TaltenixIncl.Value) - Math.Abs(PakketIncl.Value), 2)
            End Get
        End Property

        Public ReadOnly Property IsInOrde As Boolean
            Get
                Return Vergelijking.IsInOrde(Uitkomst)
            End Get
        End Property
    End Class
End Namespace
