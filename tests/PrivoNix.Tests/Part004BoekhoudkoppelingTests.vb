Imports PrivoNix.Data.Boekhouding

''' <summary>The rules the accounting connectors post by (issue 26).</summary>
Public Class Part004BoekhoudkoppelingTests

    <Fact>
    Public Sub ExactNummercontroleVolgtDeLaatsteVierCijfersVanEenFactuurEnHetHeleNummerVanEenCreditnota()
        ' An invoice follows on the last four digits, also across a year: 260001 after 259999.
        Assert.True(ExactStekker.NummerSluitAan(1, 2026002, 2026001))
        Assert.True(ExactStekker.NummerSluitAan(1, 260001, 250000))
        Assert.False(ExactStekker.NummerSluitAan(1, 2026003, 2026001))
        ' A credit note follows on its whole number.
        Assert.True(ExactStekker.NummerSluitAan(2, 2026002, 2026001))
        Assert.False(ExactStekker.NummerSluitAan(2, 260001, 250000))
    End Sub

End Class
