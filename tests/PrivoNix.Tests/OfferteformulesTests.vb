Imports PrivoNix.Offertes

Public Class OfferteformulesTests
    <Fact>
    Public Sub FormuleRekentVoorrangEnHaakjes()
        Dim uitkomst As Double
        Assert.True(Rekenformule.Reken("=2*3+4^2/(1+1)", uitkomst))
        ' 2*3 + 4^2/(1+1) = 6 + 16/2 = 14, which holds only if ^ binds before / and /, * bind
        ' before +.
        Assert.Equal(14.0, uitkomst, 6)
    End Sub

    <Fact>
    Public Sub OnvolledigeFormuleLaatUitkomstOngemoeid()
        Dim uitkomst As Double = 7
        Assert.False(Rekenformule.Reken("=2)", uitkomst))
        Assert.False(Rekenformule.Reken("=1/0", uitkomst))
        ' Neither failed call, the unbalanced bracket or the division by zero, may touch uitkomst,
        ' so it keeps its earlier 7.
        Assert.Equal(7.0, uitkomst)
    End Sub
End Class
