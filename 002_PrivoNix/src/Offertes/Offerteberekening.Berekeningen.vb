' Prices offer lines and aggregates them. BerekenAlles sends each post line either to
' HerrekenElement (element lines with composition members) or to BerekenPost (plain lines). Both
' end in the private Totalen overload, and BerekenAlles then runs ZetTitels, so line totals exist
' before titles sum them. Nummering builds position strings, which Hernummer stores and
' VolgtNummering checks. KopieerLijnen deep-copies lines with their members, and Totalen(lijnen)
' scales every counted line by its title factor to build offer-wide sums.
Option Explicit On
Option Strict On

Imports System.Text.Json

Namespace Offertes
Public Module Offerteberekening

	''' <summary>
	''' Rounds half away from zero rather than the banker's rounding that Math.Round uses by
	''' default, so R(2.5, 0) = 3 and R(-2.5, 0) = -3 where the default gives 2 and -2. Every
	''' intermediate rounding in this module relies on it.
	''' </summary>
	Public Function R(x As Double, decimalen As Integer) As Double
		Return Math.Round(x, decimalen, MidpointRounding.AwayFromZero)
	End Function

	''' <summary>
	''' Turns a percentage markup into a multiplier: 25 gives 1.25, 0 gives 1 and -10 gives 0.9.
	''' </summary>
	Private Function F(factor As Double) As Double
		Return 1 + (factor / 100)
	End Function

	''' <summary>
	''' Sets the unit price as the sum of each cost category times its markup multiplier, each term
	''' rounded to 6 decimals and the sum to 4. ExtraKost is added without markup. Example: material
	''' 10 at 20% gives 12, labour 5 at 0% gives 5, extra 1, so the price is 18. A locked line keeps
	''' its price, but its totals are still recomputed.
	''' </summary>
	Public Sub BerekenPost(l As OfferteLijn)
		' On a plain post, labour cost per unit is taken directly from KostArbeid and is not
		' derived from Norm and Uurkost.
		Dim kl As Double = l.KostArbeid

		If Not l.Vergrendeld Then _
			l.Eenheidsprijs = R(R(l.KostMateriaal * F(l.FactorMateriaal), 6) +
							  R(kl * F(l.FactorArbeid), 6) +
							  R(l.KostMaterieel * F(l.FactorMaterieel), 6) +
							  R(l.KostOnderaanneming * F(l.FactorOnderaanneming), 6) +
							  R(l.ExtraKost, 6), 4)
		Totalen(l, l.KostMateriaal, kl, l.KostMaterieel, l.KostOnderaanneming)
	End Sub

	''' <summary>
	''' Fills the line totals from the per-unit costs passed in, which callers may give unrounded. A
	''' zero quantity zeroes every total. A locked line keeps its Totaal but still gets new cost
	''' totals. The labour total uses the line's Norm × Uurkost, not kl; kl only feeds TotaalKost.
	''' </summary>
	Private Sub Totalen(l As OfferteLijn, km As Double, kl As Double, ke As Double, ks As Double)

		If l.Aantal = 0 Then
			l.Totaal = 0
			l.TotaalKost = 0
			l.TotaalKostMateriaal = 0
			l.TotaalKostArbeid = 0
			l.TotaalKostMaterieel = 0
			l.TotaalKostOnderaanneming = 0
		Else
			If Not l.Vergrendeld Then l.Totaal = l.Aantal * l.Eenheidsprijs
			' TotaalKost includes ExtraKost without markup. Example: Aantal 3 with costs 2 + 1 + 0
			' + 0 and extra 0.5 gives 10.5.
			l.TotaalKost = l.Aantal * (km + kl + ke + ks + l.ExtraKost)
			l.TotaalKostMateriaal = l.Aantal * km
			l.TotaalKostArbeid = l.Aantal * l.Norm * l.Uurkost
			l.TotaalKostMaterieel = l.Aantal * ke
			l.TotaalKostOnderaanneming = l.Aantal * ks
		End If

		' Computed in both branches, so a zero quantity yields 0 hours.
		l.TotaalUren = R(l.Aantal * l.Norm, 3)

	End Sub

	''' <summary>
	''' Flattens the composition into element/member pairs. Level-1 entries are elements in SeqNr
	''' order, and level-2 entries attach to the element whose SeqNr equals their ParentSeqNr. An
	''' element with three members yields three pairs. An element without members yields one pair
	''' whose S is Nothing. Level-2 entries with no matching parent, and entries on other levels,
	''' are dropped.
	''' </summary>
	Private Function Paren(middelen As IEnumerable(Of ElementMiddel)) As List(Of Paar)
		' Koppelt elk element (niveau 1) aan zijn onderdelen (niveau 2) via ParentSeqNr
		Dim lijst = middelen.ToList
		' A lookup gives an empty sequence for a missing key, so elements without members need no
		' special check.
		Dim onderdelenDoorElement = lijst.Where(Function(m) m.Niveau = 2).ToLookup(Function(m) m.ParentSeqNr)
		Dim resultaat As New List(Of Paar)

		For Each e In lijst.Where(Function(m) m.Niveau = 1).OrderBy(Function(m) m.SeqNr)
			Dim onderdelen = onderdelenDoorElement(e.SeqNr).ToList

			If onderdelen.Count = 0 Then
				resultaat.Add(New Paar With {.E = e, .S = Nothing})
			Else
				For Each o In onderdelen
					resultaat.Add(New Paar With {.E = e, .S = o})
				Next
			End If
		Next

		Return resultaat
	End Function

	''' <summary>
	''' Derives the line's per-unit costs, norm, hourly cost and markup percentages from its
	''' composition, then its price and totals. Costs marked Vast are spread over |Aantal|, while
	''' other costs are already per unit and are scaled by the element quantity. A locked line only
	''' gets its totals refreshed from its current fields.
	''' </summary>
	Public Sub BerekenElement(l As OfferteLijn, middelen As IEnumerable(Of ElementMiddel))
		If l.Vergrendeld Then
			Totalen(l, l.KostMateriaal, l.KostArbeid, l.KostMaterieel, l.KostOnderaanneming)
			Return
		End If

		' 1) Paren element-onderdeel
		Dim paren = Offerteberekening.Paren(middelen)

		' 2) Posten tellen
		Dim aantal As Double = l.Aantal
		' A nonzero price type picks each entry's own markup for that type. Zero falls back to the
		' line's factor, and a zero line factor means a multiplier of 1.
		Dim prijstype = l.Prijstype

		Dim factorMateriaal = Function(m As ElementMiddel, kind As Boolean) If(prijstype <> 0, F(m.FctMateriaal(prijstype)), If(l.FactorMateriaal <> 0, F(l.FactorMateriaal), 1))
		Dim factorMaterieel = Function(m As ElementMiddel, kind As Boolean) If(prijstype <> 0, F(m.FctMaterieel(prijstype)), If(l.FactorMaterieel <> 0, F(l.FactorMaterieel), 1))
		Dim factorOnderaanneming = Function(m As ElementMiddel, kind As Boolean) If(prijstype <> 0, F(m.FctOnderaanneming(prijstype)), If(l.FactorOnderaanneming <> 0, F(l.FactorOnderaanneming), 1))

		' True when the element has at least one member pair. It rescans all pairs on each call.
		Dim kostisVast = Function(element As ElementMiddel) paren.Any(Function(x) x.E Is element AndAlso x.S IsNot Nothing)

		Dim basisMateriaal As Double = 0
		Dim basisMaterieel As Double = 0
		Dim basisOnderaanneming As Double = 0
		Dim verkoopMateriaal As Double = 0
		Dim verkoopMaterieel As Double = 0
		Dim verkoopOnderaanneming As Double = 0

		Dim overigBasisMateriaal As Double = 0
		Dim overigBasisMaterieel As Double = 0
		Dim overigBasisOnderaanneming As Double = 0
		Dim overigVerkoopMateriaal As Double = 0
		Dim overigVerkoopMaterieel As Double = 0
		Dim overigVerkoopOnderaanneming As Double = 0

		Dim normArbeid As Double = 0
		Dim normMachine As Double = 0

		Dim kostNormArbeid As Double = 0
		Dim kostNormMachine As Double = 0

		' First pass, over material, equipment and subcontracting only. Each pair lands in one
		' case: fixed member, fixed element, Leiding element with members, or anything else. The
		' basis sums hold cost and the verkoop sums hold cost × markup.
		For Each p In paren
			Dim e As ElementMiddel = p.E
			Dim m As ElementMiddel = p.S

			Dim elementAantal = e.Aantal.GetValueOrDefault()
			' A missing member quantity counts as 1, and a pair without a member uses 1. A missing
			' element quantity counts as 0.
			Dim middelAantal = If(m Is Nothing, 1, m.Aantal.GetValueOrDefault(1))
			' For a fixed member, the element quantity is only checked for nonzero and is not
			' multiplied in. Example: member cost 100, member quantity 2, line Aantal -4 gives 200
			' / 4 = 50 per unit.
			If m IsNot Nothing AndAlso m.Vast Then
				If aantal <> 0 AndAlso elementAantal <> 0 Then
					' Kostnorm materiaal, materieel en onderaanneming per eenheid
					basisMateriaal += Offerteberekening.R(middelAantal * m.KostMateriaal.GetValueOrDefault() / Math.Abs(aantal), 4)
					basisMaterieel += Offerteberekening.R(middelAantal * m.KostMaterieel.GetValueOrDefault() / Math.Abs(aantal), 4)
					basisOnderaanneming += Offerteberekening.R(middelAantal * m.KostOnderaanneming.GetValueOrDefault() / Math.Abs(aantal), 4)

					verkoopMateriaal += Offerteberekening.R(middelAantal * m.KostMateriaal.GetValueOrDefault() / Math.Abs(aantal) * factorMateriaal(m, True), 6)
					verkoopMaterieel += Offerteberekening.R(middelAantal * m.KostMaterieel.GetValueOrDefault() / Math.Abs(aantal) * factorMaterieel(m, True), 6)
					verkoopOnderaanneming += Offerteberekening.R(middelAantal * m.KostOnderaanneming.GetValueOrDefault() / Math.Abs(aantal) * factorOnderaanneming(m, True), 6)
				End If

			ElseIf e.Vast Then
				' For a fixed element, each category uses the member's value when present and
				' otherwise the element's. Rounding is to 6 decimals for a member value and 4 for
				' an element value, and the sales figure gets two more decimals.
				If aantal <> 0 Then
					' Verdeel de middelkosten over het aantal eenheden in de post
					Dim divisor = Math.Abs(aantal)

					Dim stukBasisMateriaal = If(m IsNot Nothing AndAlso m.KostMateriaal IsNot Nothing, _
						   middelAantal * m.KostMateriaal.Value * elementAantal, _
						   e.KostMateriaal.GetValueOrDefault() * elementAantal)
					Dim stukBasisMaterieel = If(m IsNot Nothing AndAlso m.KostMaterieel IsNot Nothing, _
						   middelAantal * m.KostMaterieel.Value * elementAantal, _
						   e.KostMaterieel.GetValueOrDefault() * elementAantal)
					Dim stukBasisOnderaanneming = If(m IsNot Nothing AndAlso m.KostOnderaanneming IsNot Nothing, _
						   middelAantal * m.KostOnderaanneming.Value * elementAantal, _
						   e.KostOnderaanneming.GetValueOrDefault() * elementAantal)

					Dim afrMateriaal = If(m IsNot Nothing AndAlso m.KostMateriaal IsNot Nothing, 6, 4)
					Dim afrMaterieel = If(m IsNot Nothing AndAlso m.KostMaterieel IsNot Nothing, 6, 4)
					Dim afrOnderaanneming = If(m IsNot Nothing AndAlso m.KostOnderaanneming IsNot Nothing, 6, 4)

					basisMateriaal += R(stukBasisMateriaal / divisor, afrMateriaal)
					basisMaterieel += R(stukBasisMaterieel / divisor, afrMaterieel)
					basisOnderaanneming += R(stukBasisOnderaanneming / divisor, afrOnderaanneming)

					verkoopMateriaal += R((stukBasisMateriaal / divisor) * factorMateriaal(e, False), If(afrMateriaal = 4, 6, 8))
					verkoopMaterieel += R(stukBasisMaterieel / divisor * factorMaterieel(e, False), If(afrMaterieel = 4, 6, 8))
					verkoopOnderaanneming += R((stukBasisOnderaanneming / divisor) * factorOnderaanneming(e, False), If(afrOnderaanneming = 4, 6, 8))
				End If

			ElseIf e.ArtType = ArtType.Leiding AndAlso kostisVast(e) Then
				overigBasisMateriaal += R(middelAantal * m.KostMateriaal.GetValueOrDefault() * elementAantal, 8)
				overigBasisMaterieel += R(middelAantal * m.KostMaterieel.GetValueOrDefault() * elementAantal, 8)
				overigBasisOnderaanneming += R(middelAantal * m.KostOnderaanneming.GetValueOrDefault() * elementAantal, 8)

				overigVerkoopMateriaal += R(middelAantal * m.KostMateriaal.GetValueOrDefault() * elementAantal * factorMateriaal(m, True), 10)
				overigVerkoopMaterieel += R(middelAantal * m.KostMaterieel.GetValueOrDefault() * elementAantal * factorMaterieel(m, True), 10)
				overigVerkoopOnderaanneming += R(middelAantal * m.KostOnderaanneming.GetValueOrDefault() * elementAantal * factorOnderaanneming(m, True), 10)

			Else
				overigBasisMateriaal += Offerteberekening.R(elementAantal * e.KostMateriaal.GetValueOrDefault(), 6)
				overigBasisMaterieel += Offerteberekening.R(elementAantal * e.KostMaterieel.GetValueOrDefault(), 6)
				overigBasisOnderaanneming += Offerteberekening.R(elementAantal * e.KostOnderaanneming.GetValueOrDefault(), 6)

				overigVerkoopMateriaal += Offerteberekening.R(elementAantal * e.KostMateriaal.GetValueOrDefault() * factorMateriaal(e, False), 8)
				overigVerkoopMaterieel += Offerteberekening.R(elementAantal * e.KostMaterieel.GetValueOrDefault() * factorMaterieel(e, False), 8)
				overigVerkoopOnderaanneming += Offerteberekening.R(elementAantal * e.KostOnderaanneming.GetValueOrDefault() * factorOnderaanneming(e, False), 8)

			End If
		Next

		' Second pass, for hours. Fixed pairs add to the labour norm spread over |Aantal|, and the
		' rest add to the machine norm. The kostNorm sums weight each hour by its hourly cost.
		For Each p In paren
			Dim e As ElementMiddel = p.E
			Dim m As ElementMiddel = p.S

			Dim elementAantal = e.Aantal.GetValueOrDefault()
			Dim middelAantal = If(m Is Nothing, 1, m.Aantal.GetValueOrDefault(1))
			If m IsNot Nothing AndAlso m.Vast Then
				If aantal <> 0 Then
					' kostnorm tijd per middel
					normArbeid += m.Norm.GetValueOrDefault() * middelAantal / Math.Abs(aantal)
					kostNormArbeid += m.Norm.GetValueOrDefault() * middelAantal * m.Uurkost / Math.Abs(aantal)
				End If

			ElseIf e.Vast Then
				If aantal <> 0 Then
					Dim stukNormArbeid = If(m IsNot Nothing AndAlso m.Norm IsNot Nothing, m.Norm.Value, e.Norm.GetValueOrDefault())

					normArbeid += middelAantal * stukNormArbeid * elementAantal / Math.Abs(aantal)
					kostNormArbeid += stukNormArbeid * middelAantal * elementAantal * e.Uurkost / Math.Abs(aantal)
				End If

			ElseIf e.ArtType = ArtType.Leiding AndAlso kostisVast(e) Then
				normMachine += m.Norm.GetValueOrDefault() * middelAantal * elementAantal
				kostNormMachine += m.Norm.GetValueOrDefault() * middelAantal * m.Uurkost * elementAantal

			Else
				normMachine += elementAantal * e.Norm.GetValueOrDefault()
				kostNormMachine += elementAantal * e.Norm.GetValueOrDefault() * e.Uurkost
			End If
		Next

		' The hourly cost is a weighted average. Example: 2 h at 40 plus 1 h at 70 gives Norm 3
		' and Uurkost 150 / 3 = 50. A zero norm gives 0.
		l.Norm = R(normArbeid + normMachine, 6)
		Dim uurkost = If(l.Norm <> 0, (kostNormArbeid + kostNormMachine) / l.Norm, 0)
		l.Uurkost = R(uurkost, 4)

		l.KostMateriaal = R(basisMateriaal + overigBasisMateriaal, 4)
		l.KostMaterieel = R(basisMaterieel + overigBasisMaterieel, 4)
		l.KostOnderaanneming = R(basisOnderaanneming + overigBasisOnderaanneming, 4)

		' factoren stemmen overeen met kosten
		l.FactorMateriaal = If(basisMateriaal + overigBasisMateriaal <> 0, _
			   R((R(verkoopMateriaal + overigVerkoopMateriaal, 4) - (basisMateriaal + overigBasisMateriaal)) / (basisMateriaal + overigBasisMateriaal) * 100, 2), _
			   0)
		l.FactorMaterieel = If(basisMaterieel + overigBasisMaterieel <> 0, _
			   R((R(verkoopMaterieel + overigVerkoopMaterieel, 4) - (basisMaterieel + overigBasisMaterieel)) / (basisMaterieel + overigBasisMaterieel) * 100, 2), _
			   0)
		l.FactorOnderaanneming = If(basisOnderaanneming + overigBasisOnderaanneming <> 0, _
			   R((R(verkoopOnderaanneming + overigVerkoopOnderaanneming, 4) - (basisOnderaanneming + overigBasisOnderaanneming)) / (basisOnderaanneming + overigBasisOnderaanneming) * 100, 2), _
			   0)

		' Uses the unrounded hourly cost times the rounded Norm.
		Dim kostArbeid = R(uurkost * l.Norm, 4)
		l.Eenheidsprijs = R(R(l.KostMateriaal * F(l.FactorMateriaal), 6) +
							R(kostArbeid * F(l.FactorArbeid), 6) +
							R(l.KostMaterieel * F(l.FactorMaterieel), 6) +
							R(l.KostOnderaanneming * F(l.FactorOnderaanneming), 6) +
							R(l.ExtraKost, 6), 4)
		' Totals get the unrounded cost sums rather than the line fields rounded to 4 decimals.
		Totalen(l, overigBasisMateriaal + basisMateriaal, kostArbeid, overigBasisMaterieel + basisMaterieel, overigBasisOnderaanneming + basisOnderaanneming)
	End Sub

	''' <summary>
	''' Same goal as BerekenElement, but fixed material amounts stay whole until the end and are
	''' divided once. Fixed labour is spread over |Aantal| as it is summed. FactorArbeid is also
	''' derived from the labour costs. The prijs sums hold per-unit amounts from non-fixed pairs.
	''' </summary>
	Public Sub HerrekenElement(l As OfferteLijn, middelen As IEnumerable(Of ElementMiddel))
		If l.Vergrendeld Then
			Totalen(l, l.KostMateriaal, l.KostArbeid, l.KostMaterieel, l.KostOnderaanneming)
			Return
		End If

		' 1) Paren element-onderdeel
		Dim paren = Offerteberekening.Paren(middelen)

		' 2) Posten tellen
		Dim aantal = Math.Abs(l.Aantal)
		Dim noemer = If(l.Aantal = 0, 1, l.Aantal)

		Dim prijstype = l.Prijstype

		Dim factorMateriaal = Function(m As ElementMiddel) If(prijstype <> 0, F(m.FctMateriaal(prijstype)), If(l.FactorMateriaal <> 0, F(l.FactorMateriaal), 1))
		Dim factorMaterieel = Function(m As ElementMiddel) If(prijstype <> 0, F(m.FctMaterieel(prijstype)), If(l.FactorMaterieel <> 0, F(l.FactorMaterieel), 1))
		Dim factorOnderaanneming = Function(m As ElementMiddel) If(prijstype <> 0, F(m.FctOnderaanneming(prijstype)), If(l.FactorOnderaanneming <> 0, F(l.FactorOnderaanneming), 1))

		' The labour multiplier always comes from the line and never from a member or price type.
		Dim factorArbeid As Double = If(l.FactorArbeid <> 0, F(l.FactorArbeid), 1)

		Dim kostisVast = Function(element As ElementMiddel) paren.Any(Function(x) x.E Is element AndAlso x.S IsNot Nothing)

		Dim basisMateriaal As Double = 0
		Dim basisMaterieel As Double = 0
		Dim basisOnderaanneming As Double = 0
		Dim kostNormArbeid As Double = 0

		Dim verkoopMateriaal As Double = 0
		Dim verkoopMaterieel As Double = 0
		Dim verkoopOnderaanneming As Double = 0
		Dim kostArbeid As Double = 0

		Dim prijsMateriaal As Double = 0
		Dim prijsMaterieel As Double = 0
		Dim prijsOnderaanneming As Double = 0
		Dim prijsNormArbeid As Double = 0

		Dim prijsVerkoopMateriaal As Double = 0
		Dim prijsVerkoopMaterieel As Double = 0
		Dim prijsVerkoopOnderaanneming As Double = 0
		Dim prijsArbeid As Double = 0

		For Each p In paren
			Dim e As ElementMiddel = p.E
			Dim m As ElementMiddel = p.S

			Dim elementAantal = e.Aantal.GetValueOrDefault()
			Dim middelAantal = If(m Is Nothing, 1, m.Aantal.GetValueOrDefault(1))
			' Fixed member amounts are kept as whole amounts here and are divided by divisor only
			' when the line fields are set.
			If m IsNot Nothing AndAlso m.Vast Then
				If aantal <> 0 AndAlso elementAantal <> 0 Then
					' middelen tellen
					Dim middelKostMateriaal = m.KostMateriaal.GetValueOrDefault()
					Dim middelKostMaterieel = m.KostMaterieel.GetValueOrDefault()
					Dim middelKostOnderaanneming = m.KostOnderaanneming.GetValueOrDefault()

					Dim middelArbeid = m.Norm.GetValueOrDefault() * middelAantal * m.Uurkost

					basisMateriaal += Offerteberekening.R(middelAantal * middelKostMateriaal, 6)
					basisMaterieel += Offerteberekening.R(middelAantal * middelKostMaterieel, 6)
					basisOnderaanneming += Offerteberekening.R(middelAantal * middelKostOnderaanneming, 6)
					kostNormArbeid += Offerteberekening.R(middelArbeid / aantal, 4)

					verkoopMateriaal += Offerteberekening.R(middelAantal * middelKostMateriaal * factorMateriaal(m), 6)
					verkoopMaterieel += Offerteberekening.R(middelAantal * middelKostMaterieel * factorMaterieel(m), 6)
					verkoopOnderaanneming += Offerteberekening.R(middelAantal * middelKostOnderaanneming * factorOnderaanneming(m), 6)
					kostArbeid += Offerteberekening.R((middelArbeid / aantal) * factorArbeid, 10)
				End If

			ElseIf e.Vast Then
				If aantal <> 0 Then
					' middelen herkennen
					Dim mKostMateriaalOntbreekt = m Is Nothing OrElse m.KostMateriaal Is Nothing
					Dim mKostMaterieelOntbreekt = m Is Nothing OrElse m.KostMaterieel Is Nothing
					Dim mKostOnderaannemingOntbreekt = m Is Nothing OrElse m.KostOnderaanneming Is Nothing

					' For each category, a value on the member wins; otherwise the element's own
					' cost is used.
					Dim kostMateriaal = If(Not mKostMateriaalOntbreekt, middelAantal * m.KostMateriaal.Value * elementAantal, e.KostMateriaal.GetValueOrDefault() * elementAantal)
					Dim kostMaterieel = If(Not mKostMaterieelOntbreekt, middelAantal * m.KostMaterieel.Value * elementAantal, e.KostMaterieel.GetValueOrDefault() * elementAantal)
					Dim kostOnderaanneming = If(Not mKostOnderaannemingOntbreekt, middelAantal * m.KostOnderaanneming.Value * elementAantal, e.KostOnderaanneming.GetValueOrDefault() * elementAantal)

					' Rounds to 8 decimals when the member supplied the value and 6 when the
					' element did.
					basisMateriaal += Offerteberekening.R(kostMateriaal, If(mKostMateriaalOntbreekt, 6, 8))
					basisMaterieel += Offerteberekening.R(kostMaterieel, If(mKostMaterieelOntbreekt, 6, 8))
					basisOnderaanneming += Offerteberekening.R(kostOnderaanneming, If(mKostOnderaannemingOntbreekt, 6, 8))

					' Uses the member's norm when present, otherwise the element's, always priced
					' at the element's Uurkost and spread over the line quantity.
					Dim kostNormArbeidVastPerMiddel = If(m IsNot Nothing AndAlso m.Norm IsNot Nothing, m.Norm.Value, e.Norm.GetValueOrDefault()) * middelAantal * elementAantal * e.Uurkost / aantal

					kostNormArbeid += R(kostNormArbeidVastPerMiddel, 10)

					verkoopMateriaal += Offerteberekening.R(kostMateriaal * factorMateriaal(e), If(mKostMateriaalOntbreekt, 6, 8))
					verkoopMaterieel += Offerteberekening.R(kostMaterieel * factorMaterieel(e), If(mKostMaterieelOntbreekt, 6, 8))
					verkoopOnderaanneming += Offerteberekening.R(kostOnderaanneming * factorOnderaanneming(e), If(mKostOnderaannemingOntbreekt, 6, 8))
					kostArbeid += Offerteberekening.R(kostNormArbeidVastPerMiddel * factorArbeid, 12)
				End If

			ElseIf e.ArtType = ArtType.Leiding AndAlso kostisVast(e) Then
				Dim basisKm = m.KostMateriaal.GetValueOrDefault()
				Dim basisKma = m.KostMaterieel.GetValueOrDefault()
				Dim basisKo = m.KostOnderaanneming.GetValueOrDefault()
				Dim arbeid = m.Norm.GetValueOrDefault() * middelAantal * m.Uurkost * elementAantal

				prijsMateriaal += Offerteberekening.R(middelAantal * basisKm * elementAantal, 8)
				prijsMaterieel += Offerteberekening.R(middelAantal * basisKma * elementAantal, 8)
				prijsOnderaanneming += Offerteberekening.R(middelAantal * basisKo * elementAantal, 8)
				prijsNormArbeid += Offerteberekening.R(arbeid, 12)

				prijsVerkoopMateriaal += Offerteberekening.R(middelAantal * basisKm * elementAantal * factorMateriaal(m), 10)
				prijsVerkoopMaterieel += Offerteberekening.R(middelAantal * basisKma * elementAantal * factorMaterieel(m), 10)
				prijsVerkoopOnderaanneming += Offerteberekening.R(middelAantal * basisKo * elementAantal * factorOnderaanneming(m), 10)
				prijsArbeid += Offerteberekening.R(arbeid * factorArbeid, 14)

			Else
				Dim basisKm = e.KostMateriaal.GetValueOrDefault()
				Dim basisKma = e.KostMaterieel.GetValueOrDefault()
				Dim basisKo = e.KostOnderaanneming.GetValueOrDefault()
				Dim arbeid = elementAantal * e.Norm.GetValueOrDefault() * e.Uurkost

				prijsMateriaal += Offerteberekening.R(elementAantal * basisKm, 6)
				prijsMaterieel += Offerteberekening.R(elementAantal * basisKma, 6)
				prijsOnderaanneming += Offerteberekening.R(elementAantal * basisKo, 6)
				prijsNormArbeid += Offerteberekening.R(arbeid, 10)

				' Leiding elements without members round sales to 10 decimals and others to 8.
				Dim afronding = If(e.ArtType = ArtType.Leiding, 10, 8)
				prijsVerkoopMateriaal += Offerteberekening.R(elementAantal * basisKm * factorMateriaal(e), afronding)
				prijsVerkoopMaterieel += Offerteberekening.R(elementAantal * basisKma * factorMaterieel(e), afronding)
				prijsVerkoopOnderaanneming += Offerteberekening.R(elementAantal * basisKo * factorOnderaanneming(e), afronding)
				prijsArbeid += Offerteberekening.R(arbeid * factorArbeid, 12)
			End If
		Next

		Dim normArbeid As Double = 0
		Dim kostUrenArbeid As Double = 0
		Dim normMachine As Double = 0
		Dim kostUrenMachine As Double = 0

		' Same hours pass as in BerekenElement, with aantal already positive.
		For Each p In paren
			Dim e As ElementMiddel = p.E
			Dim m As ElementMiddel = p.S

			Dim elementAantal = e.Aantal.GetValueOrDefault()
			Dim middelAantal = If(m Is Nothing, 1, m.Aantal.GetValueOrDefault(1))
			If m IsNot Nothing AndAlso m.Vast Then
				If aantal <> 0 Then
					normArbeid += m.Norm.GetValueOrDefault() * middelAantal / aantal
					kostUrenArbeid += m.Norm.GetValueOrDefault() * middelAantal * m.Uurkost / aantal
				End If

			ElseIf e.Vast Then
				If aantal <> 0 Then
					Dim stukNormArbeid = If(m IsNot Nothing AndAlso m.Norm IsNot Nothing, m.Norm.Value, e.Norm.GetValueOrDefault())

					normArbeid += middelAantal * stukNormArbeid * elementAantal / aantal
					kostUrenArbeid += stukNormArbeid * middelAantal * elementAantal * e.Uurkost / aantal
				End If

			ElseIf e.ArtType = ArtType.Leiding AndAlso kostisVast(e) Then
				normMachine += m.Norm.GetValueOrDefault() * middelAantal * elementAantal
				kostUrenMachine += m.Norm.GetValueOrDefault() * middelAantal * m.Uurkost * elementAantal

			Else
				normMachine += elementAantal * e.Norm.GetValueOrDefault()
				kostUrenMachine += elementAantal * e.Norm.GetValueOrDefault() * e.Uurkost
			End If
		Next

		' Example: a fixed material basis of 120 with Aantal -3 gives 40 per unit, which is added
		' to prijsMateriaal.
		Dim divisor = Math.Abs(noemer)

		l.KostMateriaal = R(basisMateriaal / divisor + prijsMateriaal, 4)
		l.KostMaterieel = R(basisMaterieel / divisor + prijsMaterieel, 4)
		l.KostOnderaanneming = R(basisOnderaanneming / divisor + prijsOnderaanneming, 4)

		' Waarden in eenheid, nodig voor consistente berekeningen.
		l.Norm = R(normArbeid + normMachine, 6)

		Dim uurkost = If(l.Norm <> 0, (kostUrenArbeid + kostUrenMachine) / l.Norm, 0)
		l.Uurkost = R(uurkost, 4)

		' factoren stemmen overeen met kosten
		Dim factor = Function(nieuw As Double, vroeger As Double) If(vroeger <> 0, R((R(nieuw, 4) - R(vroeger, 4)) / R(vroeger, 4) * 100, 2), 0)

		l.FactorMateriaal = factor(verkoopMateriaal / divisor + prijsVerkoopMateriaal, basisMateriaal / divisor + prijsMateriaal)
		l.FactorMaterieel = factor(verkoopMaterieel / divisor + prijsVerkoopMaterieel, basisMaterieel / divisor + prijsMaterieel)
		l.FactorOnderaanneming = factor(verkoopOnderaanneming / divisor + prijsVerkoopOnderaanneming, basisOnderaanneming / divisor + prijsOnderaanneming)

		' Labour markup compares marked-up labour with plain labour, both per unit. Zero labour
		' cost gives 0.
		l.FactorArbeid = If(kostNormArbeid + prijsNormArbeid <> 0, _
		   R((kostArbeid + prijsArbeid - (kostNormArbeid + prijsNormArbeid)) / (kostNormArbeid + prijsNormArbeid) * 100, 2), _
		   0)

		Dim kostArbeid2 = R(R(uurkost * l.Norm, 4), 4)
		l.Eenheidsprijs = R(R(l.KostMateriaal * F(l.FactorMateriaal), 6) +
							R(kostArbeid2 * F(l.FactorArbeid), 6) +
							R(l.KostMaterieel * F(l.FactorMaterieel), 6) +
							R(l.KostOnderaanneming * F(l.FactorOnderaanneming), 6) +
							R(l.ExtraKost, 6), 4)

		' lijntotaal herrekenen
		Dim factorVoorTotalen = If(aantal = 0, 0, 1 / aantal)
		Totalen(l, _
		  prijsMateriaal + basisMateriaal * factorVoorTotalen, _
		  kostArbeid2, _
		  prijsMaterieel + basisMaterieel * factorVoorTotalen, _
		  prijsOnderaanneming + basisOnderaanneming * factorVoorTotalen)

		' Overwrites the TotaalKost that Totalen just set, using the summed labour costs instead
		' of Uurkost × Norm.
		If l.Aantal <> 0 Then
			l.TotaalKost = l.Aantal * (prijsMateriaal + basisMateriaal * factorVoorTotalen + _
			   prijsNormArbeid + kostNormArbeid + _
			   prijsMaterieel + basisMaterieel * factorVoorTotalen + _
			   prijsOnderaanneming + basisOnderaanneming * factorVoorTotalen + _
			   l.ExtraKost)
		End If

	End Sub

	''' <summary>
	''' Only post lines are priced. An element line is recomputed only when it has a nonzero
	''' CompositionId with at least one member; otherwise it is left as is. Title sums come last
	''' because they read each line's Totaal.
	''' </summary>
	Public Sub BerekenAlles(lijnen As IList(Of OfferteLijn), middelen As ILookup(Of Integer, ElementMiddel))

		For Each l In lijnen.Where(Function(x) x.IsPost)
			If l.IsElement AndAlso l.CompositionId <> 0 AndAlso middelen(l.CompositionId).Any Then
				HerrekenElement(l, middelen(l.CompositionId))
			ElseIf Not l.IsElement Then
				BerekenPost(l)
			End If
		Next

		' Titelsommaties
		ZetTitels(lijnen)

	End Sub

	''' <summary>
	''' Builds position strings. T starts a new main number and resets the others. S gives
	''' "main.spart". P gives "main.post", or "main.spart.post" when any S exists anywhere in the
	''' list. Example: T, P, S, P gives "1", "1.0.1", "1.1", "1.1.1". Other codes get "". Posts
	''' before any title start from main number 0.
	''' </summary>
	Public Function Nummering(lijnen As IList(Of OfferteLijn)) As String()

		Dim resultaat(0 To lijnen.Count - 1) As String

		Dim heeftSparts As Boolean = lijnen.Any(Function(l) l.Titel = "S")

		Dim hoofdnummer% = 0
		Dim spartnummer% = 0
		Dim postnummer% = 0

		For i = 0 To lijnen.Count - 1
			Select Case lijnen(i).Titel

				Case "T" ' Titel
					hoofdnummer += 1
					spartnummer = 0
					postnummer = 0
					resultaat(i) = CStr(hoofdnummer)

				Case "S" ' Spart
					spartnummer += 1
					postnummer = 0
					resultaat(i) = String.Format("{0}.{1}", hoofdnummer, spartnummer)

				Case "P" ' post
					postnummer += 1

					resultaat(i) = String.Format("{0}.", hoofdnummer) +
						If(heeftSparts, String.Format("{0}.", spartnummer), "") +
						CStr(postnummer)

				Case Else ' Regel of iets anders
					resultaat(i) = ""

			End Select
		Next

		Return resultaat

	End Function

	''' <summary>
	''' Deep-copies lines and members by a JSON round trip, so only what System.Text.Json serialises
	''' is copied. Every copied line gets SeqNr -1. Each element gets a fresh negative temporary
	''' composition id taken from voorlopig. Example: voorlopig 5 gives -1, then -2; voorlopig -3
	''' gives -4. Only members of copied elements are returned, each marked new.
	''' </summary>
	Public Function KopieerLijnen(lijnen As IEnumerable(Of OfferteLijn), middelen As IEnumerable(Of ElementMiddel), ByRef voorlopig As Integer) _
		As (List(Of OfferteLijn), List(Of ElementMiddel))

		Dim lijnLijst As List(Of OfferteLijn) = JsonSerializer.Deserialize(Of List(Of OfferteLijn))(JsonSerializer.Serialize(lijnen.ToList))
		' A Nothing member list is treated as empty.
		Dim middelLijst As List(Of ElementMiddel) = JsonSerializer.Deserialize(Of List(Of ElementMiddel))(JsonSerializer.Serialize(If(middelen, Enumerable.Empty(Of ElementMiddel)).ToList))
		Dim nieuweMiddelen As New List(Of ElementMiddel)

		For Each l In lijnLijst
			l.SeqNr = -1	' SeqNr van nieuw element
			If l.IsElement Then
				' Vervang composition ID
				Dim oudId = l.CompositionId
				voorlopig = Math.Min(voorlopig, 0) - 1
				l.CompositionId = voorlopig

				For Each middel In middelLijst.Where(Function(x) x.CompositionId = oudId)
					' Kopie van het middel
					Dim nieuwMiddel As ElementMiddel = JsonSerializer.Deserialize(Of ElementMiddel)(JsonSerializer.Serialize(middel))
					nieuwMiddel.CompositionId = voorlopig
					nieuwMiddel.IsNieuw = True

					nieuweMiddelen.Add(nieuwMiddel)
				Next
			Else
				' Non-element lines lose any composition link.
				l.CompositionId = 0
			End If
		Next

		Return (lijnLijst, nieuweMiddelen)
	End Function

	''' <summary>
	''' Stores the computed numbering in each line's Positie.
	''' </summary>
	Public Sub Hernummer(lijnen As IList(Of OfferteLijn))
		Dim nr = Nummering(lijnen)

		For i = 0 To lijnen.Count - 1
			lijnen(i).Positie = nr(i)
		Next
	End Sub

	''' <summary>
	''' A blank or missing Positie is ignored. Any other trimmed value that differs from the
	''' computed number fails the check.
	''' </summary>
	Public Function VolgtNummering(lijnen As IList(Of OfferteLijn)) As Boolean
		Dim nr = Nummering(lijnen)

		For i = 0 To lijnen.Count - 1
			Dim p As String = If(lijnen(i).Positie, "").Trim

			If p <> "" AndAlso p <> nr(i) Then Return False
		Next

		Return True
	End Function

	''' <summary>
	''' Each title's Totaal is reset and then summed from the counted lines that follow, up to the
	''' next title. Lines before the first title are not summed anywhere.
	''' </summary>
	Public Sub ZetTitels(lijnen As IList(Of OfferteLijn))
		Dim titel As OfferteLijn = Nothing

		For Each l In lijnen
			If l.IsTitel Then
				titel = l
				titel.Totaal = 0
			ElseIf titel IsNot Nothing AndAlso l.TeltMee Then
				titel.Totaal += l.Totaal
			End If
		Next
	End Sub

	''' <summary>
	''' Each line gets the Aantal of its most recent title, including the title itself. Lines before
	''' the first title get 0.
	''' </summary>
	Public Function Titelfactoren(lijnen As IList(Of OfferteLijn)) As Double()
		' Geef factoren voor de lijnen om de aantallen en totalen per lijn relatief te maken.
		' Goedgekeurde titels zonder aantal worden op factor 1 gezet.

		Dim resultaat(0 To lijnen.Count - 1) As Double
		Dim factor As Double = 0

		For i = 0 To lijnen.Count - 1

			Dim l = lijnen(i)

			If l.IsTitel Then
				factor = l.Aantal
				If factor = 0 AndAlso l.Goedgekeurd Then factor = 1
			End If
			resultaat(i) = factor

		Next

		Return resultaat

	End Function

	''' <summary>
	''' Builds offer-wide sums where each counted line is scaled by its quantity times its title
	''' factor. Example: title Aantal 2, line Aantal 3 and KostMateriaal 5 add 30 to KostMateriaal.
	''' Lines before any title add 0.
	''' </summary>
	Public Function Totalen(lijnen As IList(Of OfferteLijn)) As OfferteTotalen
		Dim factoren = Titelfactoren(lijnen)
		Dim resultaat As New OfferteTotalen

		For i = 0 To lijnen.Count - 1
			Dim l As OfferteLijn = lijnen(i)
			If l.TeltMee Then
				Dim factor = factoren(i)

				Dim echtAantal = l.Aantal

				' Total cost uses Uurkost × Norm for labour, while the KostArbeid sum below uses
				' the stored KostArbeid field.
				resultaat.Kost += R(factor * (echtAantal * (R(l.KostMateriaal, 4) + R(l.Uurkost * R(l.Norm, 6), 4) + R(l.KostMaterieel, 4) + R(l.KostOnderaanneming, 4) + R(l.ExtraKost, 6))), 4)
				resultaat.KostMateriaal += R(R(l.KostMateriaal, 4) * echtAantal * factor, 4)
				resultaat.KostArbeid += R(l.KostArbeid * echtAantal * factor, 4)
				resultaat.KostMaterieel += R(R(l.KostMaterieel, 4) * echtAantal * factor, 4)
				resultaat.KostOnderaanneming += R(R(l.KostOnderaanneming, 4) * echtAantal * factor, 4)

				' A locked line contributes its stored Totaal instead of a price rebuilt from
				' costs and markups.
				resultaat.Verkoop += If(l.Vergrendeld,
									factor * (l.Totaal),
									factor * (echtAantal * (R(R(l.KostMateriaal, 4) * F(l.FactorMateriaal), 6) +
										 R(R(l.Uurkost * R(l.Norm, 6), 4) * F(l.FactorArbeid), 6) +
										 R(R(l.KostMaterieel, 4) * F(l.FactorMaterieel), 6) +
										 R(R(l.KostOnderaanneming, 4) * F(l.FactorOnderaanneming), 6) +
										 R(l.ExtraKost, 6))))
				resultaat.VerkoopMateriaal += R(R(l.KostMateriaal * F(l.FactorMateriaal), 6) * echtAantal * factor, 4)
				resultaat.VerkoopArbeid += R(R(l.KostArbeid * F(l.FactorArbeid), 6) * echtAantal * factor, 4)
				resultaat.VerkoopMaterieel += R(R(l.KostMaterieel * F(l.FactorMaterieel), 6) * echtAantal * factor, 4)
				resultaat.VerkoopOnderaanneming += R(R(l.KostOnderaanneming * F(l.FactorOnderaanneming), 6) * echtAantal * factor, 4)
				resultaat.ExtraKost += R(R(l.ExtraKost, 6) * echtAantal * factor, 4)

				resultaat.Uren += R(factor * echtAantal * l.Norm, 6)
			End If
		Next

		Return resultaat
	End Function

	''' <summary>
	''' E is a level-1 element and S is one of its level-2 members, or Nothing when the element has
	''' none.
	''' </summary>
	Private Structure Paar
		Public E As ElementMiddel
		Public S As ElementMiddel
	End Structure

End Module
End Namespace
