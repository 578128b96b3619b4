' Imports index-series values from Agoria Excel files and saves chosen values to the database.
' LeesAgoriaBestandAsync turns parsed tuples into GevondenIndex items and then uses VulHuidigAsync
' to attach the value already stored for the same series, year and month. BewaarReeksWaardenAsync
' writes a list of such items in one transaction. It sends each item either to its own
' revision_values column or to the generic erp_indexwaarde table.
Imports Dapper
Imports PrivoNix.Projecten

Namespace Projecten

    Partial Public Class SqlVorderingen
        Implements IVorderingen

        Private Async Function VulHuidigAsync(waarden As IEnumerable(Of GevondenIndex)) As Task
            ' Each series is queried once over its whole year span, and the lookup then picks the
            ' matching months. Items for 2022 and 2024 fetch 2022 through 2024. ToDictionary
            ' throws if the stored values repeat a year-month pair.
            For Each reeks In waarden.ToList().GroupBy(Function(g) g.Reeks)
                Dim jaren = reeks.Select(Function(g) g.Jaar).ToList()
                If jaren.Count = 0 Then Continue For
                Dim index = (Await ReeksWaardenAsync(reeks.Key, jaren.Min(), jaren.Max())) _
                    .ToDictionary(Function(g) (g.Jaar, g.Maand), Function(g) g.Waarde)
                For Each g In reeks
                    Dim huidige As Double
                    ' Months with no stored value get Nothing, which keeps a missing value apart
                    ' from zero.
                    g.Huidig = If(index.TryGetValue((g.Jaar, g.Maand), huidige), huidige, CType(Nothing, Double?))
                Next
            Next
        End Function

        Public Async Function BewaarReeksWaardenAsync(waarden As IEnumerable(Of GevondenIndex)) As Task Implements IVorderingen.BewaarReeksWaardenAsync
            Dim lijst = waarden.ToList()
            If lijst.Count = 0 Then Return

            Using con = Await _db.OpenAsync()
                ' MaakIndexTabel runs outside the transaction, and only when at least one series
                ' has no dedicated column.
                If lijst.Any(Function(g) TaltenixKolom(g.Reeks) Is Nothing) _
                    Then Await con.ExecuteAsync(MaakIndexTabel)

                Using tx = con.BeginTransaction()
                    For Each w In lijst
                        ' A NaN value marks a deletion and is sent as a null parameter.
                        Dim verwijderen = Double.IsNaN(w.Waarde)
                        Dim kolom = TaltenixKolom(w.Reeks)
                        Dim p As New With {
                        w.Reeks,
                        w.Jaar,
                        w.Maand,
                        .waarde = If(Not verwijderen, CType(w.Waarde, Double?), CType(Nothing, Double?)),
                        .bron = Kort(w.Bron, 200),
                        .wie = Wie
                        }

                        If kolom IsNot Nothing Then
                            ' An existing row gets its column overwritten, and null clears it. A
                            ' new row is inserted only for a real value, so deleting a missing
                            ' month does nothing. Bron is not stored in this table.
                            Await con.ExecuteAsync($"
IF EXISTS (SELECT 1 FROM TALTENIX.revision_values WHERE [Year] = @Jaar AND [month] = @Maand)
    UPDATE TALTENIX.revision_values SET {kolom} = @waarde, ts_modif = GETDATE(), user_modif = @wie WHERE [Year] = @Jaar AND [month] = @Maand
ELSE IF @waarde IS NOT NULL
    INSERT INTO TALTENIX.revision_values ([Year], [month], {kolom}, ts_crea, user_crea, ts_modif, user_modif) VALUES (@Jaar, @Maand, @waarde, GETDATE(), @wie, GETDATE(), @wie)", p, tx)
                        ElseIf verwijderen Then
                            Await con.ExecuteAsync("DELETE FROM TALTENIX.erp_indexwaarde WHERE reeks = @Reeks AND jaar = @Jaar AND maand = @Maand", p, tx)
                        Else
                            Await con.ExecuteAsync("
IF EXISTS (SELECT 1 FROM TALTENIX.erp_indexwaarde WHERE reeks = @Reeks AND jaar = @Jaar AND maand = @Maand)
    UPDATE TALTENIX.erp_indexwaarde SET waarde = @waarde, bron = @bron, ts_modif = GETDATE(), user_modif = @wie WHERE reeks = @Reeks AND jaar = @Jaar AND maand = @Maand
ELSE
    INSERT INTO TALTENIX.erp_indexwaarde (reeks, jaar, maand, waarde, bron, ts_crea, user_crea, ts_modif, user_modif) VALUES (@Reeks, @Jaar, @Maand, @waarde, @bron, GETDATE(), @wie, GETDATE(), @wie)", p, tx)
                        End If
                    Next
                    ' The commit comes only after every item was written. An exception leaves the
                    ' Using block with the transaction uncommitted.
                    tx.Commit()
                End Using
            End Using
        End Function

        Public Async Function LeesAgoriaBestandAsync(inhoud As Byte(), bestandsnaam As String) As Task(Of IndexOphaling) Implements IVorderingen.LeesAgoriaBestandAsync
            Dim ophaling As New IndexOphaling()
            Try
                For Each w In IndexBronnen.LeesAgoria(inhoud, bestandsnaam)
                    ophaling.Gevonden.Add(New GevondenIndex With {
                    .Reeks = w.Item1,
                    .Jaar = w.Item2.Year,
                    .Maand = w.Item2.Month,
                    .Waarde = w.Item3,
                    .Bron = "Agoria, " & bestandsnaam
                })
                Next
            Catch ex As Exception
                ' On a read error the method returns early. Items gathered before the failure stay
                ' in Gevonden, but their Huidig is not filled.
                ophaling.Meldingen.Add($"{bestandsnaam} lezen lukte niet: {ex.Message}")
                Return ophaling
            End Try
            If ophaling.Gevonden.Count = 0 Then
                ophaling.Meldingen.Add($"{bestandsnaam}: geen Agoria-reeks herkend. Gebruik de Excel-bestanden van de referteloonkosten (Manufacturing, Digital, landsgemiddelde of montage en kranen).")
            End If
            ' This runs last so each found value can be compared with the stored one.
            Await VulHuidigAsync(ophaling.Gevonden)
            Return ophaling
        End Function

    End Class

End Namespace
