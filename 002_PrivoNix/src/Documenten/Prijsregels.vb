Namespace Documenten

#Region " Prijzen "

''' <summary>
''' Regels die de verkoopprijs en standaardprijs (adviesprijs bruto)
''' van een artikel bepalen, op basis van instellingen bij klant,
''' project en/of artikelrij.
''' </summary>
Public Module Prijsregels

  ''' <summary>
  ''' Rounds to 4 decimals with halves going away from zero instead of to even. Every price in
  ''' Bereken goes through this.
  ''' </summary>
  Private Function R4(x As Double) As Double
    Return Math.Round(x, 4, MidpointRounding.AwayFromZero)
  End Function


  ''' <summary>
  ''' <para>
  ''' Uitkomst van de prijsbepaling voor één artikel.
  ''' De gebruiker kan in het regieproces aanleiding hebben om
  ''' te kiezen tussen de eventuele klantgebonden prijs uit de
  ''' artikelrij, en een prijs uit de prijslijst.
  ''' Een standaardprijs is er altijd. Een klantspecifieke
  ''' prijs is optioneel, en mogelijk ingesteld op de artikelrij,
  ''' of op klant- of projectniveau, tenzij niet gebruikt door 
  ''' de klant (zie Prijsbepaling.AfspraakGeldt).
  ''' Korting kan ingesteld zijn op project- of klantniveau.
  ''' </para>
  ''' <seealso cref="Prijsbepaling.AfspraakGeldt"/>
  ''' </summary>
  Public Class Uitkomst
    Public Property Prijs As Double
    Public Property Standaardprijs As Double
    Public Property Korting As Double
    Public Property Uitleg As String = ""
  End Class


  ''' <summary>
  ''' Bereken de prijs en standaardprijs
  ''' op basis van de prijswijze en parameters in <paramref name="p"/> en <paramref name="a"/>.
  ''' </summary>
  Public Function Bereken(p As Prijsbepaling, a As ArtikelPrijzen) As Uitkomst
    ' A missing Prijsbepaling is treated as default settings, not as an error.
    If p Is Nothing Then p = New Prijsbepaling
    Dim u As New Uitkomst
    Dim c = Globalization.CultureInfo.CurrentCulture

    ' An applicable agreed price wins outright. It returns early with no discount, so Prijs always
    ' equals Standaardprijs here.
    If p.AfspraakGeldt AndAlso a IsNot Nothing AndAlso a.Afspraakprijs IsNot Nothing Then
      u.Standaardprijs = R4(a.Afspraakprijs.Value)
      u.Prijs = u.Standaardprijs
      u.Uitleg = $"prijsafspraak {p.Afspraak.Trim}"
      Return u
    End If

    ' Without article prices there is nothing to price; the result stays at zero.
    If a Is Nothing Then Return u

    Select Case p.Wijze
      Case PrijsWijze.KostprijsPlusMarge
        ' Example: Kostprijs 10 with FactorMateriaal 25 gives 10 × 1.25 = 12.5.
        u.Standaardprijs = R4(a.Kostprijs * (1 + p.FactorMateriaal / 100))
        u.Uitleg = $"kostprijs {a.Kostprijs.ToString("0.00##", c)} + {p.FactorMateriaal.ToString("0.##", c)} %"

      Case PrijsWijze.Groepstoeslag
        u.Standaardprijs = R4(a.Kostprijs * (1 + a.GroepToeslag / 100))
        u.Uitleg = $"kostprijs {a.Kostprijs.ToString("0.00##", c)} + {a.GroepToeslag.ToString("0.##", c)} % (groep)"

      Case PrijsWijze.Verkoopprijs
        ' Prijstype 2, 3 and 4 select Verkoopprijs1, 2 and 3. Any other value falls back to
        ' Catalogusprijs.
        Dim v = (If(p.Prijstype = 2, a.Verkoopprijs1,
                  If(p.Prijstype = 3, a.Verkoopprijs2,
                    If(p.Prijstype = 4, a.Verkoopprijs3, a.Catalogusprijs))))
        Dim prijsUitleg = If(p.Prijstype >= 2 AndAlso p.Prijstype <= 4,
          Prijsbepaling.Prijstypes(p.Prijstype).ToLowerInvariant, "adviesprijs")

        ' A zero sales price for types 2 and up falls back to the list price. This only happens
        ' when that list price is non-zero, and the explanation text says so.
        If v = 0 AndAlso p.Prijstype >= 2 AndAlso a.Catalogusprijs <> 0 Then
          v = a.Catalogusprijs
          prijsUitleg &= " niet ingevuld: adviesprijs"
        End If
        u.Standaardprijs = R4(v)

        ' groepskorting
        u.Korting = If(p.Kortingsgroep > 0, a.GroepKorting(p.Kortingsgroep), 0)
        u.Uitleg = prijsUitleg & If(u.Korting = 0, "", $" − {u.Korting.ToString("0.##", c)} % (kortingsgroep {p.Kortingsgroep})")

      ' Korting stays 0 in this branch and the cost-based branches, so Prijs equals
      ' Standaardprijs.
      Case Else ' geen, of onbekende prijs, bruto catalogusprijs
        u.Standaardprijs = R4(a.Catalogusprijs)
        u.Uitleg = "adviesprijs (bruto)"
    End Select
    ' Example: Standaardprijs 100 with Korting 15 gives 100 × 0.85 = 85.
    u.Prijs = R4(u.Standaardprijs * (1 - u.Korting / 100))
    Return u
  End Function

End Module

#End Region ' Prijzen

End Namespace
