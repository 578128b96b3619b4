Imports PrivoNix.Projecten

Public Class Part002VorderingTests

    Private Shared Function Lijn(soort As WerkSoort, hoeveelheid As Double, prijs As Double, nu As Double, Optional herzienbaar As Boolean = True) As VorderingLijn
        Return New VorderingLijn With {.Soort = soort, .Hoeveelheid = hoeveelheid, .Eenheidsprijs = prijs, .Nu = nu, .Herzienbaar = herzienbaar}
    End Function

    <Fact>
    Public Sub VorderingMetPFormuleRekentHerzieningEnAftrek()
        ' p = P × (0,4 · s/S + 0,4 · i/I + 0,2)
        Dim formule As New Herzieningsformule With {.Code = Herzieningsformule.P}
        ' BasisS is S, the base wage index, so the current s of 39,055 gives s/S = 39,055 / 36,588
        ' = 1,067426…
        formule.BasisS = 36.588
        ' I, the base value of the i2021 term, is 141,64, so a current 143,83 gives i/I =
        ' 1,015461…
        formule.ZetWaarde("i2021", 141.64)
        Dim h = formule.NieuweHerziening()
        h.Term("s").Huidig = 39.055
        h.Term("i2021").Huidig = 143.83

        Dim v As New Vordering With {.Herziening = h}
        v.Lijnen.AddRange({Lijn(WerkSoort.Basis, 100, 25, 40),
                           Lijn(WerkSoort.Basis, 10, 20, 10, herzienbaar:=False),
                           Lijn(WerkSoort.Meerwerk, 10, 40, 5),
                           Lijn(WerkSoort.Extra, 1, 50, 1)})
        ' Both steps run before the assertions: HC is read from the herziening, while PBasis and
        ' the amounts come from the claim's lines.
        h.Reken()
        v.HerrekenHerziening()

        ' s/S = 1,067426… → 1,06743 → × 0,4 = 0,42697; i/I = 1,015461… → 1,01546 → × 0,4 = 0,40618;
        ' HC = 0,42697 + 0,40618 + 0,2 (zonder de afronding per term werd het 1,03316)
        Assert.Equal(1.03315, h.HC, 5)
        ' PBasis holds only the revisable basis line, Nu 40 × 25 = 1000; the non-revisable line
        ' (10 × 20 = 200) stays out.
        Assert.Equal(1000.0, h.PBasis, 2)
        Assert.Equal(33.15, h.BedragBasis, 2)    ' 1000 × 1,03315 − 1000
        ' The meerwerk line gives Nu 5 × 40 = 200, and the extra line (1 × 50) is never revised.
        Assert.Equal(6.63, h.BedragMeerwerk, 2)  ' 200 × 1,03315 − 200

        ' AftrekBasis 5 takes 5 % off the basis total.
        Dim dossier As New Vorderingsdossier With {.AftrekBasis = 5}
        ' The first entry of Totalen is the basis work here.
        Dim basis = v.Totalen(dossier)(0)
        ' (1000 + 200 niet herzienbaar + 33,15) × 0,95
        Assert.Equal(1171.49, basis.Excl, 2)
        ' 1233,15 × 5 % = 61,66, which is the difference from the 1171,49 above.
        Assert.Equal(61.66, basis.Aftrek, 2)
        ' + meerwerk 206,63 + extra 50 (zonder herziening)
        Assert.Equal(1428.12, v.Totaal(dossier), 2)
    End Sub

    Private Shared Function PkVordering(loonindex As Double) As Vordering
        ' As 0,4, J0 100 werkdagen, S0 30
        Dim formule As New Herzieningsformule With {.Code = Herzieningsformule.Pk}
        ' "as" is the weight of the wage part: HC = 1 − as + as × the wage ratio.
        formule.ZetWaarde("as", 0.4)
        formule.ZetWaarde("j0", 100)
        formule.ZetWaarde("s0", 30)
        Dim h = formule.NieuweHerziening()
        ' The current wage index s is the only input that changes between the Pk tests.
        h.Term("s").Huidig = loonindex
        ' 22 working days less 2 holidays count as 20; VorigeDagenS = 30 days × index 31 = 930.
        Dim v As New Vordering With {.Herziening = h, .Werkdagen = 22, .Feestdagen = 2,
            .PkVorig = New PkVoorgaand With {.VorigeDagen = 30, .VorigeDagenS = 30 * 31, .VorigHerzienbaarBasis = 3000, .MkVorigBasis = 3050}}
        ' This period executes 100 × 20 = 2000 of revisable basis work.
        v.Lijnen.Add(Lijn(WerkSoort.Basis, 100, 20, 100))
        Return v
    End Function

    <Fact>
    Public Sub PkHerzieningRekentCumulatiefOverDeWerkdagen()
        Dim v = PkVordering(33)
        v.HerrekenHerziening()
        Dim h = v.Herziening

        Assert.Equal("", h.Fout)
        Assert.Equal(50.0, h.J0k)                 ' 30 vorige + 20 werkdagen
        ' HC = 1 − 0,4 + 0,4 × (930 + 20 × 33) / (50 × 30)
        Assert.Equal(1.024, h.HC, 5)
        Assert.Equal(5000.0, h.Mk0Basis, 2)       ' 3000 vorig + 2000 nu
        ' 5000 × 1,024, where HC = 0,6 + 0,4 × 1590 / 1500.
        Assert.Equal(5120.0, h.MkBasis, 2)
        Assert.Equal(2070.0, h.PkBasis, 2)        ' Mk − Mk-1 (3050)
        Assert.Equal(70.0, h.BedragBasis, 2)      ' Pk − 2000 nu herzienbaar
        ' The basis row of Totalen carries the same 70 as its Herziening, with no dossier given.
        Assert.Equal(70.0, v.Totalen(Nothing)(0).Herziening, 2)
    End Sub

    <Fact>
    Public Sub PkZonderLoonindexGeeftFoutEnWistDeUitkomst()
        Dim v = PkVordering(33)
        v.HerrekenHerziening()
        ' The first run fills the results, so the second run shows that a failing index clears
        ' them rather than keeping the old values.
        v.Herziening.Term("s").Huidig = 0
        v.HerrekenHerziening()

        Assert.Contains("s", v.Herziening.Fout)
        Assert.Equal(0.0, v.Herziening.HC)
        Assert.Equal(0.0, v.Herziening.BedragBasis)
    End Sub

End Class
