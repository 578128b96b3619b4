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

    <Fact>
    Public Sub BillitAankoopKrijgtHetVolgendeJournaalAlsGetal()
        ' The first purchase follows ISNULL(MAX(acc_journal), N'0'); the highest is text, its digits count as a number.
        Assert.Equal("1", BillitStekker.VolgendJournaal("0"))
        Assert.Equal("10", BillitStekker.VolgendJournaal("9"))
        Assert.Equal("AK100", BillitStekker.VolgendJournaal("AK99"))
        Assert.Throws(Of InvalidOperationException)(Function() BillitStekker.VolgendJournaal("AK"))
    End Sub

End Class
