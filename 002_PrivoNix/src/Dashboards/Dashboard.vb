' Holds the access rules for dashboard data and the default dashboard. DashboardRechten checks
' whether a dataset key is an insight dataset, which only administrators may see. It also checks
' whether a measure may be shown, given the user's cost right and the user's own setting that
' hides costs, and it supplies the message that explains a refusal. DashboardVoorbeelden builds
' the "Mijn overzicht" board from short tile specs through its helper T. Both classes have private
' constructors, so only their shared members are used.
Namespace Dashboards

    Public NotInheritable Class DashboardRechten
        ' De inzichtgegevens zijn enkel voor beheerders; kostcijfers volgen
        ' het recht op kost en de instelling van de gebruiker.
        Public Const InzichtMelding As String = "De cijfers van TALTENIX Inzicht zijn enkel voor beheerders."

        Public Const KostMelding As String = "Kostprijzen en marges zie je enkel met het recht ""Resultaat projecten"" in TALTENIX."

        Private Sub New()
        End Sub

        Public Shared Function IsInzicht(datasetSleutel As String) As Boolean
            ' A Nothing key counts as an empty string, so it is never an insight key. The prefix
            ' test ignores case, so "BI:omzet" counts as insight.
            Return (If(datasetSleutel, "")).StartsWith("bi:", StringComparison.OrdinalIgnoreCase)
        End Function

        Public Shared Function MagInzicht(datasetSleutel As String, isBeheerder As Boolean) As Boolean
            ' Administrators may see every dataset. Everyone else sees only datasets without the
            ' "bi:" prefix.
            Return isBeheerder OrElse Not IsInzicht(datasetSleutel)
        End Function

        ''' <summary>
        ''' A Nothing measure is allowed. The user's hiding setting is stricter than a missing
        ''' right. With kostVerborgen set, both cost and purchase-value measures are refused.
        ''' Without it, only Kost measures are refused, and only when magKost is False. Example:
        ''' Aankoopwaarde=True, Kost=False, magKost=False, kostVerborgen=False gives True.
        ''' </summary>
        Public Shared Function MagMaat(m As DatasetMaat, magKost As Boolean, kostVerborgen As Boolean) As Boolean
            If m Is Nothing Then Return True
            If kostVerborgen AndAlso (m.Kost OrElse m.Aankoopwaarde) Then Return False
            Return magKost OrElse Not m.Kost
        End Function

        ''' <summary>
        ''' The message matches the rule in MagMaat that refused the measure: the user's own
        ''' setting, or the missing right.
        ''' </summary>
        Public Shared Function MaatMelding(kostVerborgen As Boolean) As String
            If Not kostVerborgen Then Return KostMelding
            Return "Kostprijzen en marges zijn voor jou verborgen (instelling van je gebruiker in TALTENIX)."
        End Function
    End Class

    Public NotInheritable Class DashboardVoorbeelden
        Private Sub New()
        End Sub

        ' Bord "Mijn overzicht": tegels voor facturen, werkbonnen, offertes,
        ' uren en projecten.
        Public Shared Function Standaard() As DashboardBord
            ' ---- KPI-statkaarten (top-tegelreeks) ------------------------
            Return New DashboardBord With {
                .Naam = "Mijn overzicht",
                .Tegels = New List(Of DashboardTegel) From {
                    T(1, 1, "erp:facturen", "kpi", "omzet", periode:="maand", vergelijk:="vorigjaar", titel:="Omzet deze maand"),
                    T(1, 1, "erp:facturen", "kpi", "openstaand", periode:="altijd", titel:="Openstaand bij klanten", kleur:="#E3A21A"),
                    T(1, 1, "erp:facturen", "kpi", "vervallen", periode:="altijd", titel:="Vervallen facturen", kleur:="#D64545"),
                    T(1, 1, "erp:werkbonnen", "kpi", "waarde", periode:="altijd", titel:="Werkbonnen te factureren", kleur:="#81C019", filter:=("toestand", "Afgewerkt")),
                    T(2, 2, "erp:facturen", "staaf", "omzet", groep:="tijd:maand", titel:="Omzet per maand"),
                    T(2, 2, "erp:facturen", "balk", "omzet", groep:="klant", titel:="Grootste klanten (12 maanden)", top:=8),
                    T(2, 2, "erp:offertes", "ring", "waarde", groep:="uitkomst", titel:="Grote offertes: uitkomst (12 maanden)"),
                    T(2, 2, "erp:uren", "lijn", "uren", groep:="tijd:maand", titel:="Uren per maand"),
                    T(2, 2, "erp:projecten", "ring", "aantal", groep:="gezondheid", periode:="altijd", titel:="Lopende projecten: gezondheid", filter:=("lopend", "Ja")),
                    T(2, 2, "erp:projecten", "tabel", "nogtefactureren", groep:="projectleider", periode:="altijd", titel:="Nog te factureren per projectleider", filter:=("lopend", "Ja"), maat2:="aantal")
                }
            }
        End Function

        ''' <summary>
        ''' b and h become the tile's width and height. The period "12maanden" and a top of 10 apply
        ''' unless a named argument overrides them, as "Grootste klanten" does with top:=8.
        ''' </summary>
        Private Shared Function T(b As Integer, h As Integer, dataset As String, vorm As String, maat As String, Optional groep As String = "", Optional periode As String = "12maanden", Optional titel As String = "", Optional vergelijk As String = "", Optional kleur As String = "", Optional filter As (Veld As String, Waarde As String) = Nothing, Optional maat2 As String = "", Optional top As Integer = 10, Optional reeks As String = "") As DashboardTegel
            Dim ti As New TegelInstelling With {.Dataset = dataset, .Vorm = vorm, .Maat = maat, .Maat2 = maat2, .Groep = groep, .Periode = periode, .Titel = titel, .Vergelijk = vergelijk, .Kleur = kleur, .Top = top, .Reeks = reeks}
            ' An omitted filter is the default tuple, whose Veld is Nothing, so no filter is
            ' added. A given filter becomes one filter with a single value.
            If filter.Veld IsNot Nothing Then ti.Filters.Add(New TegelFilter With {.Veld = filter.Veld, .Waarden = New System.Collections.Generic.List(Of String) From {filter.Waarde}})
            Return New DashboardTegel With {.Breedte = b, .Hoogte = h, .Instelling = ti}
        End Function
    End Class
End Namespace
