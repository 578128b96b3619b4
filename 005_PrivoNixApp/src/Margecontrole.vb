' Builds a margin audit for lines with a quantity, unit cost and unit sale price, and shows it in
' a dialog. Rij works out totals, flags and display texts for each line. ToonAsync sums the lines
' that have a cost and counts flagged lines, reusing the shared OnderKostprijs count. It then
' builds a four-figure summary bar, a message and a read-only table, and awaits the dialog. The
' table columns bind to Rij properties by name as strings, so renaming a property leaves its
' column empty without any compile error.
Imports Avalonia.Controls
Imports Avalonia.Media

''' <summary>
''' Analyse en weergave van winstmarge-problemen.
''' <see cref="OnderKostprijs"/> telt de lijnen waar de verkoopprijs
''' lager ligt dan de kostprijs.
''' </summary>
Public NotInheritable Class Margecontrole

    ''' <summary>
    ''' The private constructor prevents instances, so the class is used only through its shared
    ''' members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Eén regel uit de marge-audit.</summary>
    Public NotInheritable Class Rij
        Public Property Code As String = ""
        Public Property Omschrijving As String = ""
        Public Property Aantal As Double
        ''' <summary>Kostprijs per eenheid.</summary>
        Public Property Kost As Double
        ''' <summary>Verkoopprijs per eenheid.</summary>
        Public Property Verkoop As Double

        Public ReadOnly Property KostTotaal As Double
            Get
                Return Aantal * Kost
            End Get
        End Property

        Public ReadOnly Property VerkoopTotaal As Double
            Get
                Return Aantal * Verkoop
            End Get
        End Property

        ''' <summary>True als de verkoopprijs de kostprijs onderschrijdt.
        ''' Lijnen zonder aantal of zonder kostprijs tellen niet.</summary>
        Public ReadOnly Property OnderKostprijs As Boolean
            Get
                ' The 0.005 tolerance ignores rounding noise below half a cent: with Kost 10, a
                ' Verkoop of 9.996 is not flagged, but 9.99 is. This flag needs Kost > 0 and
                ' ZonderKostprijs needs Kost = 0, so the two can never both be true.
                Return Aantal <> 0 AndAlso Kost > 0 AndAlso Verkoop < Kost - 0.005
            End Get
        End Property

        ''' <summary>True als er geen kostprijs bekend is terwijl er wel een
        ''' aantal en een verkoopprijs is: de lijn valt buiten de marge-berekening.</summary>
        Public ReadOnly Property ZonderKostprijs As Boolean
            Get
                Return Aantal <> 0 AndAlso Kost = 0 AndAlso Verkoop <> 0
            End Get
        End Property

        Public ReadOnly Property AantalTekst As String
            Get
                ' Shows at most three decimals and drops trailing zeros, so 2.5 appears as "2.5"
                ' and 3 as "3".
                Return Aantal.ToString("0.###")
            End Get
        End Property

        Public ReadOnly Property KostTekst As String
            Get
                ' A cost of zero shows a dash, so an unknown cost looks different from a real
                ' price.
                Return If(Kost <> 0, Fmt.Prijs(Kost), "–")
            End Get
        End Property

        Public ReadOnly Property VerkoopTekst As String
            Get
                Return Fmt.Prijs(Verkoop)
            End Get
        End Property

        Public ReadOnly Property MargeTekst As String
            Get
                ' Left empty when there is no cost, because a margin against an unknown cost would
                ' just equal the full sale.
                Return If(Kost = 0, "", Fmt.Prijs(VerkoopTotaal - KostTotaal))
            End Get
        End Property

        Public ReadOnly Property MargePctTekst As String
            Get
                If Kost = 0 Then Return ""
                If Verkoop = 0 Then Return "–"
                ' This is the margin on the sale price, not the markup on cost: Kost 8 and Verkoop
                ' 10 give (10 - 8) / 10 * 100 = "20.0 %". The check above prevents division by
                ' zero.
                Return $"{(Verkoop - Kost) / Verkoop * 100:0.0} %"
            End Get
        End Property

        Public ReadOnly Property LetOp As String
            Get
                ' The two flags exclude each other, so the order of these checks does not change
                ' the result.
                If OnderKostprijs Then Return Vt("⚠ onder kostprijs")
                If ZonderKostprijs Then Return Vt("geen kostprijs")
                Return ""
            End Get
        End Property
    End Class

    ''' <summary>Aantal lijnen onder de kostprijs.</summary>
    Public Shared Function OnderKostprijs(rijen As IEnumerable(Of Rij)) As Integer
        ' Uses the per-line flag, so its tolerance and the rule about quantity and cost apply here
        ' too.
        Return rijen.Where(Function(r) r.OnderKostprijs).Count
    End Function

    ''' <summary>Toont <paramref name="rijen"/> in een overzicht: omzet,
    ''' kostprijs, marge en de lijnen onder de kostprijs.</summary>
    Public Shared Async Function ToonAsync(vanaf As Control,
                                            titel As String,
                                            rijen As IList(Of Rij),
                                            Optional uitleg As String = "") As Task
        ' Alleen lijnen met kostprijs tellen in de marge: de overige (geen
        ' kostprijs bekend) vallen buiten de som.
        Dim meteKost = rijen.Where(Function(r) r.Kost <> 0 AndAlso r.Aantal <> 0).ToList()
        ' Revenue and cost are summed only over lines with both a quantity and a cost. Lines with
        ' a negative cost are included here, even though OnderKostprijs only flags lines with a
        ' positive cost.
        Dim omzet = meteKost.Sum(Function(r) r.VerkoopTotaal)
        Dim kost = meteKost.Sum(Function(r) r.KostTotaal)
        Dim marge = omzet - kost
        Dim onder = OnderKostprijs(rijen)
        Dim zonderKost = rijen.Where(Function(r) r.ZonderKostprijs).Count

        Dim inhoud As New StackPanel With {.Spacing = 12}

        ' Cijferbalk.
        Dim balk As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,*,*,*")}
        ' Places one label and value pair in the given grid column. An empty kleur falls back to
        ' the default text colour.
        Dim cijfer = Sub(plaats As Integer, label As String, waarde As String, kleur As String)
                         Dim vak As New StackPanel With {.Spacing = 2}
                         vak.Children.Add(New TextBlock With {
                             .Text = label,
                             .Foreground = Thema.Borstel("#5F6773"),
                             .FontSize = 12})
                         vak.Children.Add(New TextBlock With {
                             .Text = waarde,
                             .FontSize = 20,
                             .FontWeight = FontWeight.SemiBold,
                             .Foreground = If(kleur = "", Thema.Borstel("#1F2933"), Thema.Borstel(kleur))})
                         Grid.SetColumn(vak, plaats)
                         balk.Children.Add(vak)
                     End Sub
        cijfer(0, "Verkoop (lijnen met kostprijs)", Fmt.Prijs(omzet), "")
        cijfer(1, "Kost", Fmt.Prijs(kost), "")
        cijfer(2, "Marge", Fmt.Prijs(marge), If(marge < 0, "#C62828", ""))
        ' Margin percentage of the summed sales: marge 50 on omzet 200 gives "25.0 %". When omzet
        ' is zero it shows a dash instead of dividing by zero.
        cijfer(3, "Marge op verkoop",
               If(omzet = 0, "–", $"{marge / omzet * 100:0.0} %"),
               If(marge < 0, "#C62828", ""))
        inhoud.Children.Add(balk)

        ' Oordeel.
        Dim oordeel = If(onder = 0,
                         Vt("Geen lijnen onder de kostprijs."),
                         VtF($"{onder} lijn{VerkoopTaal.PluralSuffix(onder, "en")} onder de kostprijs.")) &
                      If(zonderKost > 0,
                         VtF($" {zonderKost} lijn{VerkoopTaal.PluralSuffix(zonderKost, "en")} zonder kostprijs (niet in de marge)."),
                         "") &
                      If(uitleg <> "", " " & uitleg, "")
        ' The message combines the under-cost count, an optional count of lines without a cost,
        ' and the caller's uitleg. It uses the highlight colour whenever any line is below cost.
        inhoud.Children.Add(New TextBlock With {
            .Text = oordeel,
            .TextWrapping = TextWrapping.Wrap,
            .Foreground = Thema.Borstel(If(onder > 0, "#C62828", "#5F6773"))})

        ' Detailtabel: eerst de lijnen onder de kostprijs.
        Dim tabel As New DataGrid With {
            .AutoGenerateColumns = False,
            .IsReadOnly = True,
            .CanUserSortColumns = True,
            .Height = 380,
            .HeadersVisibility = DataGridHeadersVisibility.Column}
        tabel.Classes.Add("EigenBreedte")
        Dim kolom = Sub(kop As String, pad As String, breedte As Double, rechts As Boolean)
                        Dim k As New DataGridTextColumn With {
                            .Header = kop, .Binding = New Avalonia.Data.Binding(pad)}
                        ' A width of 0 gives the column a star width, so it fills the remaining
                        ' space. Other values are fixed pixel widths.
                        k.Width = If(breedte = 0, New DataGridLength(1, DataGridLengthUnitType.Star),
                                     New DataGridLength(breedte))
                        tabel.Columns.Add(k)
                    End Sub
        kolom("Code", "Code", 120, False)
        kolom("Omschrijving", "Omschrijving", 0, False)
        kolom("Aantal", "AantalTekst", 85, True)
        kolom("Kost/eenh.", "KostTekst", 115, True)
        kolom("Verkoop/eenh.", "VerkoopTekst", 130, True)
        kolom("Marge", "MargeTekst", 125, True)
        kolom("Marge %", "MargePctTekst", 95, True)
        kolom("Let op", "LetOp", 165, False)
        ' Lines with zero quantity are left out. Sorting the True flags first lists the under-cost
        ' lines, then the lines without a cost. OrderBy is stable, so the original order is kept
        ' within each group.
        tabel.ItemsSource = rijen.Where(Function(r) r.Aantal <> 0) _
            .OrderByDescending(Function(r) r.OnderKostprijs).ThenByDescending(Function(r) r.ZonderKostprijs).ToList()
        AddHandler tabel.LoadingRow, Sub(s, e)
                                         Dim r = TryCast(e.Row.DataContext, Rij)
                                         ' The foreground is set back to Nothing for other items
                                         ' because DataGrid rows can be reused for different items
                                         ' as the table scrolls.
                                         e.Row.Foreground = If(r IsNot Nothing AndAlso r.OnderKostprijs,
                                                               Thema.Borstel("#C62828"), Nothing)
                                     End Sub
        inhoud.Children.Add(tabel)

        ' The returned task completes only when the dialog's own task completes.
        Await Dialoog.ToonAsync(vanaf, titel, inhoud, 1160, "Sluiten")
    End Function

End Class
