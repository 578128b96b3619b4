' Computes one dashboard tile's result from a dataset definition and the tile's settings.
' RekenVeiligAsync wraps RekenAsync to time it and stamp the result, and turns exceptions into a
' result carrying a message. RekenAsync builds a plan and resolves the period first. A kpi tile
' then gets one total, an optional comparison and a time trend; any other tile gets a resolved
' grouping and optional second series, and the grouped rows go to Opbouwen. OpenVoorAsync opens
' the default connection or a per-database one.
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Dashboards
Imports Dapper

Namespace Dashboards
  Partial Public Class SqlDashboards
    Implements IDashboards

    Private Async Function RekenVeiligAsync(def As DatasetDef, inst As TegelInstelling,
                                            ctx As TegelContext) As Task(Of TegelResultaat)
      Dim sw = Stopwatch.StartNew
      Try
        Dim res = Await RekenAsync(def, inst, ctx)
        res.Ms = sw.ElapsedMilliseconds
        res.Bijgewerkt = DateTime.Now
        ' Only datasets with their own database are flagged as slow, and only after a run over
        ' 2500 ms; the flag is keyed by the dataset key without its first three characters.
        If def.Database <> "" AndAlso res.Ms > 2500 Then
          TraagGebleken(def.Info.Sleutel.Substring(3)) = True
        End If
        Return res
      Catch ex As SqlException
        Return New TegelResultaat() With {.Melding = Vt("De gegevens lezen lukte niet: ") & ex.Message,
          .Ms = sw.ElapsedMilliseconds}
      Catch ex As Exception
        Return New TegelResultaat() With {.Melding = ex.Message,
          .Ms = sw.ElapsedMilliseconds}
      End Try
    End Function

    Private Async Function RekenAsync(def As DatasetDef, inst As TegelInstelling,
                                      ctx As TegelContext) As Task(Of TegelResultaat)
      Dim planUit = MaakPlan(def, inst, ctx)
      ' A plan that could not be built carries its reason in the second item.
      If planUit.Item1 Is Nothing Then Return New TegelResultaat() With {.Melding = planUit.Item2}
      Dim pl As Plan = planUit.Item1

      Dim info = def.Info

      ' Periode
      Dim periode As (Van As Date?, Tot As Date?) = If(pl.DatumVeld <> "", Periodes.Bereik(inst.Periode, inst.Van, inst.Tot, ctx.Vandaag),
        (Nothing, Nothing))

      Dim res As New TegelResultaat() With {.Formaat = pl.Maat1.Formaat,
        .Formaat2 = If(pl.Maat2?.Formaat, "getal"),
        .Van = periode.Item1, .Tot = periode.Item2, .PeriodeTekst = Periodes.Tekst(periode)}

      ' Kpi's halen we in 1x op
      If inst.Vorm = "kpi" Then
        Dim groepen = Await GroeperenAsync(pl, "", "", periode)
        ' With no grouped rows, the total falls back to 0.
        res.Totaal = If(groepen.FirstOrDefault()?.M1, 0)

        If inst.Vergelijk = "doel" Then
          res.Vergelijking = inst.Doel
          res.VergelijkNaam = "het doel"
        ElseIf (inst.Vergelijk = "vorige" OrElse inst.Vergelijk = "vorigjaar") AndAlso
        pl.DatumVeld <> "" Then
          Dim periodeV = Periodes.Vergelijk(inst.Periode, periode, inst.Vergelijk, ctx.Vandaag)
          ' A comparison figure is only set when the comparison period has a start date; otherwise
          ' Vergelijking stays unset.
          If periodeV.Item1.HasValue Then
            groepen = Await GroeperenAsync(pl, "", "", periodeV)
            res.Vergelijking = If(groepen.FirstOrDefault()?.M1, 0)
            res.VergelijkNaam = $"{If(inst.Vergelijk = "vorigjaar", "vorig jaar", "de vorige periode")} " &
              $"({Periodes.Tekst(periodeV)})"
          End If
        End If

        ' Voer het verloop uit
        If pl.DatumVeld <> "" AndAlso periode.Item1.HasValue AndAlso
        periode.Item2.HasValue AndAlso Not info.Zwaar Then
          Dim groepTijd As String
          Dim duurDagen As Double = (periode.Item2.Value - periode.Item1.Value).TotalDays
          ' Bucket size follows the period length, for example a 90-day period is over 31 but at
          ' most 120, so it is grouped by week.
          Select Case duurDagen
            Case <= 31
              groepTijd = "tijd:dag"
            Case <= 120
              groepTijd = "tijd:week"
            Case <= 1100
              groepTijd = "tijd:maand"
            Case Else
              groepTijd = "tijd:jaar"
          End Select
          Dim groepenTijd = Await GroeperenAsync(pl, groepTijd, "", periode)
          Dim dagen = Vakken(groepTijd, periode, groepenTijd)
          Dim waarden = groepenTijd.ToDictionary(Function(x) x.G1, Function(x) x.M1)
          ' One value per bucket from Vakken, so buckets without rows show 0 instead of being left
          ' out.
          res.Verloop = (From v In dagen Select If(waarden.GetValueOrDefault(Tijdgroep.AfKey(v)), 0)).ToList()
        End If

        Return res
      End If
      ' Altijd een groepering nodig
      Dim groep = If(String.IsNullOrEmpty(inst.Groep), info.StandaardGroep, inst.Groep)
      ' A time grouping is dropped when there is no date field or it is not one of the known time
      ' groupings.
      If Tijdgroep.IsTijd(groep) AndAlso (pl.DatumVeld = "" OrElse Not Tijdgroep.Alle.Any(Function(v) groep = v.Item1)) Then groep = ""
      ' An unknown field falls back to the first non-date field, then to monthly time grouping,
      ' then to none.
      If Not Tijdgroep.IsTijd(groep) AndAlso info.Veld(groep) Is Nothing Then
        groep = info.Velden.FirstOrDefault(Function(v) v.Soort <> "datum")?.Sleutel
        If groep Is Nothing Then groep = If(pl.DatumVeld <> "", "tijd:maand", "")
      End If
      If groep = "" Then Return New TegelResultaat() With {.Melding = "Kies waarop je groepeert."}

      ' Maak eventuele tweede groepering
      Dim reeks As String
      ' Ring, bar and table forms never get a second series, nor does a series equal to the
      ' grouping.
      If String.IsNullOrEmpty(inst.Reeks) OrElse info.Veld(inst.Reeks) Is Nothing OrElse
      inst.Reeks = groep OrElse inst.Vorm = "ring" OrElse inst.Vorm = "balk" OrElse inst.Vorm = "tabel" Then
        reeks = ""
      Else
        reeks = info.Veld(inst.Reeks).Sleutel
      End If

      ' A second series and a second measure are not combined.
      If reeks <> "" Then pl.Maat2 = Nothing ' geen stapelstaven dus

      ' Haal de data op
      Dim groepenAlle = Await GroeperenAsync(pl, groep, reeks, periode)
      Opbouwen(res, pl, groep, reeks, periode, groepenAlle)
      Return res
    End Function

    Private Async Function OpenVoorAsync(def As DatasetDef) As Task(Of SqlConnection)
      If def.Database = "" Then
        Return Await _db.OpenAsync()
      End If
      Dim conn As SqlConnection = BiVerbinding(def.Database)
      Try
        Await conn.OpenAsync()
      Catch
        conn.Dispose()
        Throw
      End Try
      Return conn
    End Function

  End Class
End Namespace
