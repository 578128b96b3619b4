' Computes document totals. Lines are filtered and grouped per VAT code in ascending order, and
' each group gets a rounded base and VAT amount. The excl, VAT and incl totals are sums over those
' per-rate lines. Lijntotaal gives the rounded amount of a single line.
Namespace Documenten

Public Class DocumentTotalen
    Public Property Excl As Double
    Public Property PerTarief As New List(Of BtwRegel)
    Public Property Btw As Double
    Public Property Incl As Double
End Class

Public Module Rekenen

    Public Function Lijntotaal(l As DocumentLijn) As Double
        Return Math.Round(l.Aantal * l.Eenheidsprijs, 2, MidpointRounding.AwayFromZero) + l.Vervoerskost
    End Function

    Public Function Totalen(lijnen As IEnumerable(Of DocumentLijn), btwCodes As IEnumerable(Of BtwCode),
                            Optional klantkortingPct As Double = 0) As DocumentTotalen
        ' A 5 % customer discount gives factor 0.95. It applies only to unit-price amounts, not to
        ' levies or travel cost.
        Dim klantFactor = 1 - klantkortingPct / 100
        ' Duplicate codes in btwCodes make ToDictionary throw.
        Dim btwPct = btwCodes.ToDictionary(Function(b) b.Code, Function(b) b.Percentage)
        Dim t As New DocumentTotalen
        ' Keeps lines that have a quantity and a price or levy, or that have travel cost, so
        ' zero-amount text lines drop out.
        For Each g In lijnen.Where(Function(l) (l.Aantal <> 0 AndAlso (l.Eenheidsprijs <> 0 OrElse l.Bijdragen <> 0)) OrElse l.Vervoerskost <> 0).GroupBy(Function(l) l.BtwCode).OrderBy(Function(grp) grp.Key)
            ' Rounding is applied to each group sum, not to each line. For example, 3 × 1.333 =
            ' 3.999, and with a 10 % discount this becomes 3.5991, which rounds to 3.60.
            Dim basis = Math.Round(g.Sum(Function(l) l.Aantal * l.Eenheidsprijs) * klantFactor, 2, MidpointRounding.AwayFromZero) _
                      + Math.Round(g.Sum(Function(l) l.Aantal * l.Bijdragen), 2, MidpointRounding.AwayFromZero) _
                      + g.Sum(Function(l) l.Vervoerskost)
            Dim pct As Double
            ' A code missing from btwCodes leaves pct at 0, so that group carries no VAT.
            btwPct.TryGetValue(g.Key, pct)
            t.PerTarief.Add(New BtwRegel With {.BtwCode = g.Key, .Percentage = pct, .Basis = basis, .Btw = Math.Round(basis * pct / 100, 2, MidpointRounding.AwayFromZero)})
        Next
        ' The totals add the already rounded per-rate amounts, so Incl is exactly Excl plus the
        ' sum of the rounded VAT lines.
        t.Excl = t.PerTarief.Sum(Function(r) r.Basis)
        t.Btw = t.PerTarief.Sum(Function(r) r.Btw)
        t.Incl = t.Excl + t.Btw
        Return t
    End Function

End Module

End Namespace
