' Describes how a document's sale prices are determined. It stores a mode, the price type,
' discount group and cost factors that the mode uses, and an optional price agreement.
' Omschrijving turns this into a readable label, and Kopie gives an independent copy.
Imports System.Globalization

Namespace Documenten

Public Class Prijsbepaling

    ''' <summary>
    ''' Index 0 is empty so that each index matches price types 1–4.
    ''' </summary>
    Public Shared ReadOnly Prijstypes() As String = {"", "Adviesprijs (bruto)", "Verkoopprijs 1", "Verkoopprijs 2", "Verkoopprijs 3"}

    Public Sub New()
        Me.Wijze = PrijsWijze.Adviesprijs
        Me.Bron = ""
        Me.Afspraak = ""
    End Sub

    Public Property Wijze As PrijsWijze
    Public Property Prijstype As Integer
    Public Property Kortingsgroep As Integer
    Public Property FactorMateriaal As Double
    Public Property FactorArbeid As Double
    Public Property FactorMaterieel As Double
    Public Property FactorOnderaanneming As Double

    Public Property Bron As String

    Public Property Afspraak As String

    Public ReadOnly Property AfspraakGeldt As Boolean
        Get
            ' An agreement counts only in Verkoopprijs mode and only when Afspraak is not blank.
            Return Me.Wijze = PrijsWijze.Verkoopprijs AndAlso Not String.IsNullOrWhiteSpace(Me.Afspraak)
        End Get
    End Property

    Public Function Omschrijving() As String
        Select Case Me.Wijze
            Case PrijsWijze.KostprijsPlusMarge
                ' Margin mode shows only FactorMateriaal as the percentage, e.g. 25 gives
                ' "Kostprijs + 25 %".
                Return $"Kostprijs + {Me.FactorMateriaal.ToString("0.##", CultureInfo.CurrentCulture)} %"
            Case PrijsWijze.Groepstoeslag
                Return "Kostprijs + toeslag van de artikelgroep"
            Case PrijsWijze.Verkoopprijs
                ' A type outside 1–4 falls back to the catalogue label. For example, type 3 with
                ' group 2 and an agreement gives "Verkoopprijs 2 − korting groep 2 +
                ' prijsafspraak".
                Return If(Me.Prijstype >= 1 AndAlso Me.Prijstype <= 4, Prijstypes(Me.Prijstype), "Adviesprijs (bruto)") & If(Me.Kortingsgroep > 0, $" − korting groep {Me.Kortingsgroep}", "") & If(Me.AfspraakGeldt, " + prijsafspraak", "")
            Case Else
                Return "Adviesprijs (bruto)"
        End Select
    End Function

    Public Function Kopie() As Prijsbepaling
        ' The copy is shallow, but every property is a value type or a string, so changing the
        ' copy leaves the original as it was.
        Return DirectCast(Me.MemberwiseClone, Prijsbepaling)
    End Function

End Class

End Namespace
