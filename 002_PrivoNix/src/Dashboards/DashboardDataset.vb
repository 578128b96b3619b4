Namespace Dashboards

    ''' <summary>
    ''' Beschrijft één bron in het dashboard-register: welke velden
    ''' beschikbaar zijn voor tegels (<see cref="Velden"/>) en welke maten
    ''' de gebruiker kan kiezen (<see cref="Maten"/>).
    ''' 
    ''' De tegel zelf verwijst via <c>Instelling.Dataset</c> naar de
    ''' Sleutel. Zie ook <see cref="DashboardTegel"/>.
    ''' </summary>
    Public Class DashboardDataset

        ''' <summary>Unieke naam, gebruikt als verwijzing. Bv. "facturen".</summary>
        Public Property Sleutel As String = ""

        ''' <summary>Weergavenaam in de catalogus-dialoog. Bv. "Facturen".</summary>
        Public Property Naam As String = ""

        ''' <summary>
        ''' Weergavegroep in de catalogus-dialoog. Voorbeelden: "Financien",
        ''' "Personeel", "Artikelen", "Betrekkingen".
        ''' </summary>
        Public Property Groep As String = ""

        ''' <summary>Korte omschrijving voor de gebruiker.</summary>
        Public Property Uitleg As String = ""

        ''' <summary>
        ''' Welke data-bron deze dataset raadpleegt. Standaard <c>"erp"</c>.
        ''' </summary>
        Public Property Bron As String = "erp"

        ''' <summary>
        ''' Menu-Ids die bij deze dataset horen.
        ''' </summary>
        Public Property MenuIds As New List(Of Integer)

        ''' <summary>
        ''' Naam van het datumveld dat periode-filtering ondersteunt.
        ''' Leeg betekent "geen datum-filtering mogelijk". Bijv. "Boekdatum"
        ''' voor Facturen, "Einddatum" voor Betrekkingen.
        ''' </summary>
        Public Property Datum As String = ""

        ''' <summary>
        ''' Mag de 'Mijn'-variant voor deze dataset gebruikt worden?
        ''' Zie ook <see cref="MijnTekst"/>.
        ''' </summary>
        Public Property MijnMogelijk As Boolean

        ''' <summary>
        ''' Tekst die hoort bij de 'Mijn'-variant (<see cref="MijnMogelijk"/>).
        ''' </summary>
        Public Property MijnTekst As String = ""

        ''' <summary>
        ''' True bij datasets waarvan het laden een merkbare belasting vormt.
        ''' </summary>
        Public Property Zwaar As Boolean

        ''' <summary>
        ''' Velden die deze dataset aan een tegel kan aanleveren. De
        ''' Sleutel van elk veld is uniek binnen de dataset; tegels
        ''' refereren via de naam-string.
        ''' </summary>
        Public Property Velden As New List(Of DatasetVeld)

        ''' <summary>
        ''' Maten die deze dataset aan een tegel kan aanleveren.
        ''' </summary>
        Public Property Maten As New List(Of DatasetMaat)

        ''' <summary>
        ''' Optionele manier om deze dataset rechtstreeks te openen.
        ''' </summary>
        Public Property Openen As DatasetOpenen

        ''' <summary>
        ''' Voorgekozen maat voor deze dataset (bv. "Bruto" bij Facturen).
        ''' </summary>
        Public Property StandaardMaat As String = ""

        ''' <summary>
        ''' Voorgekozen groep voor deze dataset (bv. "Relatiegroep" bij
        ''' Facturen).
        ''' </summary>
        Public Property StandaardGroep As String = ""

        ''' <summary>
        ''' Standaard gekozen periode voor deze dataset. Zie
        ''' <see cref="TegelInstelling.Periode"/>.
        ''' </summary>
        Public Property StandaardPeriode As String = "12maanden"

        ''' <summary>
        ''' Zoek het veld op zijn naam-string (Sleutel). Geeft Nothing
        ''' als het niet bestaat.
        ''' </summary>
        Public Function Veld(sleutel As String) As DatasetVeld
            ' Matching ignores case, so "Boekdatum" and "boekdatum" find the same field; if two
            ' fields differ only in case, the first in list order wins. An empty Velden list or an
            ' unknown key gives Nothing.
            Return Velden.
                FirstOrDefault(Function(v) String.Equals(v.Sleutel, sleutel, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Zoek de maat op zijn naam-string (Sleutel).</summary>
        Public Function Maat(sleutel As String) As DatasetMaat
            ' Uses the same case-insensitive rule as Veld: the first match in list order wins.
            ' Nothing comes back when no measure matches, including when Maten is empty.
            Return Maten.
                FirstOrDefault(Function(m) String.Equals(m.Sleutel, sleutel, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' Alle velden waarvan <see cref="DatasetVeld.Soort"/> = "datum" is.
        ''' </summary>
        Public ReadOnly Property Datumvelden As List(Of DatasetVeld)
            Get
                ' Unlike the lookups above, this comparison is exact and case-sensitive under the
                ' default Option Compare Binary, so a Soort of "Datum" is left out. Each call
                ' builds a new list. Adding to it or removing from it leaves Velden unchanged, but
                ' the field objects in it are the same instances.
                Return Velden.Where(Function(v) v.Soort = "datum").ToList()
            End Get
        End Property
    End Class

End Namespace
