Imports System.Globalization

Namespace Beheer
    ''' <summary>Eén invoerveld in een beheerfiche.</summary>
    Public Class BeheerVeld
        Public Property Kolom As String = ""
        Public Property Label As String = ""
        Public Property Soort As VeldSoort
        ''' <summary>Naam van een keuzelijst uit BeheerKeuzelijsten.</summary>
        Public Property Lijst As String = ""
        Public Property Verplicht As Boolean
        Public Property AlleenLezen As Boolean
        Public Property Hoofdletters As Boolean
        ''' <summary>Een korte contextuele uitleg bij dit veld (verschijnt als tooltip in
        ''' de wijzigingsvensters). Leeg laten voor velden die voor zich spreken.</summary>
        Public Property Uitleg As String = ""
        ''' <summary>De sectie (kader) waartoe dit veld in het wijzigingsvenster behoort.
        ''' Leeg laten voor geen kader.</summary>
        Public Property Sectie As String = ""
        ''' <summary>Voor welke items (BeheerSoort) dit veld verschijnt. Leeg (standaard)
        ''' voor alle items.</summary>
        Public Property VoorTypes As Integer() = {}
        Public Property Breed As Boolean
        Public Property Kost As Boolean
        ''' <summary>Enkel voor beheerders (zie GebruikerssessieBeheerder).</summary>
        Public Property AdminVereist As Boolean
        Public Property SuperGebruikerVereist As Boolean
    End Class

    ''' <summary>Eén kolom in de gegevenstabel van een beheerpagina.</summary>
    Public Class BeheerLijstKolom
        Public Property Label As String = ""
        ''' <summary>SQL-uitdrukking, eventueel met alias meegegeven door de vraag.</summary>
        Public Property Sql As String = ""
        ''' <summary>Toon met 2 cijfers na de komma.</summary>
        Public Property Bedrag As Boolean
        ''' <summary>Maak de kolom beschikbaar in de pagina "Kosten".</summary>
        Public Property Kost As Boolean
    End Class

    ''' <summary>Programmatische definitie van een beheerpagina; bevat alles wat nodig is
    ''' om vanuit de ERP-kern de lijst, het zoekvenster en het wijzigingsvenster te vullen.</summary>
    Public Class BeheerDefinitie
        Public Property Soort As BeheerSoort
        Public Property Titel As String = ""
        Public Property Enkelvoud As String = ""
        Public Property Uitleg As String = ""
        Public Property Tabel As String = ""
        Public Property MenuId As Integer
        ''' <summary>De bediener kan een ordeningslijn ingeven.</summary>
        Public Property MetGroep As Boolean
        ''' <summary>Er zijn katalogusitems per leverancier.</summary>
        Public Property MetCatalogus As Boolean
        ''' <summary>Toon de lijst voluit in het hoofdvenster.</summary>
        Public Property GroteTabel As Boolean
        ''' <summary>Maak het wijzigingsvenster breed genoeg voor tekst.</summary>
        Public Property BredeFiche As Boolean
        Public Property Kolommen As New List(Of BeheerLijstKolom)
        Public Property Velden As New List(Of BeheerVeld)
        ''' <summary>De secties (kaders) van dit beheerscherm, in volgorde.</summary>
        Public Property Secties As New List(Of String)

        ''' <summary>Het veld met de gegeven kolomnaam, of Nothing als het niet bestaat.</summary>
        Public Function Veld(kolom As String) As BeheerVeld
            ' The comparison ignores case, like the keys of BeheerFiche.Waarden. If two fields
            ' share a column name, the first one in Velden wins.
            Return Velden.FirstOrDefault(Function(v) String.Equals(v.Kolom, kolom, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    ''' <summary>Naam van een bekende keuzelijst, gebruikt door BeheerVeld.Lijst.</summary>
    Public NotInheritable Class BeheerLijst
        Public Const Btw = "btw"
        Public Const Eenheid = "eenheid"
        Public Const RekeningVerkoop = "rek_verkoop"
        Public Const RekeningAankoop = "rek_aankoop"
        Public Const Fase = "fase"
        Public Const Leverancier = "leverancier"
        Public Const Arbeid = "arbeid"
        Public Const Fabrikant = "fabrikant"
        Public Const Werknemer = "werknemer"
        Public Const Catalogus = "catalogus"
        Public Const ArtikelType = "arttype"
        Public Const Groep = "groep"

        ''' <summary>
        ''' The private constructor prevents instances, because the class only groups list-name
        ''' constants.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class

    ''' <summary>De waarden voor de keuzelijstvelden, en de vooraf gekozen btw-aanslag.</summary>
    Public Class BeheerKeuzelijsten
        ''' <summary>Opzoektabellen per listtype (zie BeheerLijst voor de veelgebruikte lijsten).</summary>
        Public Property Lijsten As New Dictionary(Of String, List(Of PrivoNix.Relaties.Keuze))(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Vooraf gekozen btw-code bij een nieuw item.</summary>
        Public Property StandaardBtw As Integer = 1

        ''' <summary>De keuzelijst met de gegeven naam, leeg indien onbekend.</summary>
        Public Function Van(naam As String) As List(Of PrivoNix.Relaties.Keuze)
            Dim l As List(Of PrivoNix.Relaties.Keuze) = Nothing
            ' An unknown name gives a new empty list on every call, and that list is not stored in
            ' Lijsten. Adding items to it therefore registers no list. A naam of Nothing makes
            ' TryGetValue throw ArgumentNullException.
            If Not Lijsten.TryGetValue(naam, l) Then l = New List(Of PrivoNix.Relaties.Keuze)
            Return l
        End Function
    End Class

    ''' <summary>Eén rij in de lijst van een beheerpagina.</summary>
    Public Class BeheerRij
        Public Property Id As Integer
        Public Property Code As String = ""
        Public Property Omschrijving As String = ""
        Public Property Extra1 As String = ""
        Public Property Extra2 As String = ""
        Public Property Extra3 As String = ""
    End Class

    ''' <summary>Filter om de lijst bij te snoeien.</summary>
    Public Class BeheerFilter
        ''' <summary>Toon enkel de rijen met de gegeven tekst in de code of de omschrijving.</summary>
        Public Property Tekst As String = ""
        ''' <summary>Toon enkel de catalogusitems van de gegeven leverancier; geldt enkel
        ''' voor catalogustabellen.</summary>
        Public Property GroepId As Integer
        ''' <summary>Toon enkel de items van de gegeven catalogus; geldt enkel
        ''' voor catalogusitems.</summary>
        Public Property CatalogusId As Integer
        ''' <summary>Toon enkel de rijen van type: 1=standaard, 2=inactief, 3=orde.</summary>
        Public Property GroepType As Integer = 1
        ''' <summary>Toon maximaal zoveel rijen.</summary>
        Public Property Maximum As Integer = 500
    End Class

    ''' <summary>Een enkel item van een beheertabel, ongeacht de soort; de ERP-code toont
    ''' de controls en leest/schrijft de waarden via de kolomnaam.</summary>
    Public Class BeheerFiche
        Public Property Id As Integer
        ''' <summary>Waarden per feitelijke SQL-kolom.</summary>
        Public Property Waarden As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public Property AangemaaktOp As Date?
        Public Property AangemaaktDoor As String = ""
        Public Property GewijzigdOp As Date?
        Public Property GewijzigdDoor As String = ""

        Public Function Tekst(kolom As String) As String
            Dim waarde As Object = Nothing
            ' A missing column and a Nothing value both read as "". This lets callers fill text
            ' boxes without null checks.
            If Not Waarden.TryGetValue(kolom, waarde) OrElse waarde Is Nothing Then Return ""
            ' The invariant culture keeps the result independent of the machine locale: a Double
            ' 1.5 always becomes "1.5" and never "1,5".
            Return Convert.ToString(waarde, CultureInfo.InvariantCulture)
        End Function

        Public Function Getal(kolom As String) As Double
            Dim waarde As Object = Nothing
            ' Returns 0 when the column is missing, holds Nothing or holds an empty string.
            ' Otherwise a string is parsed with the invariant culture, so "12.5" gives 12.5 on
            ' every machine. A non-numeric string such as "abc" throws FormatException instead of
            ' giving 0.
            If Not Waarden.TryGetValue(kolom, waarde) OrElse waarde Is Nothing OrElse (TypeOf waarde Is String AndAlso CStr(waarde) = "") Then Return 0
            ' True gives 1 and False gives 0, so checkbox columns can be read as numbers.
            If TypeOf waarde Is Boolean Then Return If(CBool(waarde), 1, 0)
            Return Convert.ToDouble(waarde, CultureInfo.InvariantCulture)
        End Function

        Public Function Geheel(kolom As String) As Integer
            ' CInt rounds to the nearest even integer, so 2.5 gives 2 and 3.5 gives 4. A value
            ' outside the Integer range throws OverflowException.
            Return CInt(Getal(kolom))
        End Function
    End Class

    ''' <summary>Een module/artikel in bestelling; zie Bestelling.ElementLijn.</summary>
    Public Class ElementLijn
        Public Property Type As Integer
        Public Property TypeNaam As String = ""
        Public Property Id As Integer
        Public Property Code As String = ""
        Public Property Omschrijving As String = ""
        Public Property Eenheid As String = ""
        Public Property Aantal As Double
        Public Property Norm As Double
        Public Property Loonkost As Double
        Public Property Tp As Boolean
        Public Property Kostprijs As Double
        Public Property Totaal As Double
    End Class

    ''' <summary>Artikel om toe te voegen; zie Bestelling.ElementKandidaat.</summary>
    Public Class ElementKandidaat
        Public Property Type As Integer
        Public Property TypeNaam As String = ""
        Public Property Id As Integer
        Public Property Code As String = ""
        Public Property Omschrijving As String = ""
        Public Property Eenheid As String = ""
        Public Property Kostprijs As Double
    End Class
End Namespace
