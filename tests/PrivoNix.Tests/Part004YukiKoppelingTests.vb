Imports PrivoNix.Boekhouding
Imports PrivoNix.Data.Boekhouding

''' <summary>What the screen offers for Yuki rests on its abilities (issue 26: relations are read and linked).</summary>
Public Class Part004YukiKoppelingTests

    <Fact>
    Public Sub YukiBiedtRelatiesEnBinnenhalenMaarGeenOpenstaandeAan()
        Dim kan = YukiStekker.Info().Kan
        ' The Relaties tab and 'Binnenhalen in TALTENIX' show on these flags.
        Assert.True(kan.HasFlag(Mogelijkheden.Relaties))
        Assert.True(kan.HasFlag(Mogelijkheden.AankoopVaPakket))
        Assert.True(kan.HasFlag(Mogelijkheden.Verkoop) AndAlso kan.HasFlag(Mogelijkheden.Aankopen))
        ' "Openstaande posten leest Yuki niet."
        Assert.False(kan.HasFlag(Mogelijkheden.Openstaand))
    End Sub

End Class
