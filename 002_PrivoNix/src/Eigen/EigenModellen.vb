Namespace Eigen

    ' Constanten voor de veldsoorten die de module ondersteunt, met een
    ' leesbare omschrijving ernaast.
    Public NotInheritable Class VeldSoort
        Public Const Tekst As String = "tekst"
        Public Const LangeTekst As String = "lang"
        Public Const Getal As String = "getal"
        Public Const Bedrag As String = "bedrag"
        Public Const Datum As String = "datum"
        Public Const JaNee As String = "janee"
        Public Const Keuze As String = "keuze"

        ' `klant` verwijst naar een relatie — een klant of leverancier —;
        ' `project` naar een project.
        Public Const Klant As String = "klant"
        Public Const Project As String = "project"
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Adding a constant above also needs an entry here. Without one, Label returns the bare
        ''' key and the new kind is missing from Alle.
        ''' </summary>
        Private Shared _Alle As IReadOnlyList(Of (Sleutel As String, Label As String)) =
                    New List(Of (Sleutel As String, Label As String))() From {
                        (Tekst, "Tekst"),
                        (LangeTekst, "Lange tekst"),
                        (Getal, "Getal"),
                        (Bedrag, "Bedrag"),
                        (Datum, "Datum"),
                        (JaNee, "Ja/nee"),
                        (Keuze, "Keuzelijst"),
                        (Klant, "Klant of leverancier"),
                        (Project, "Project")
                    }

        ' De beschikbare veldsoorten, in volgorde, elk met hun omschrijving.
        Public Shared ReadOnly Property Alle As IReadOnlyList(Of (Sleutel As String, Label As String))
            Get
                Return _Alle
            End Get
        End Property

        ' De leesbare omschrijving van een veldsoort, of de sleutel zelf wanneer
        ' die onbekend is.
        Public Shared Function Label(soort As String) As String
            ' For example, Label("keuze") gives "Keuzelijst" and Label("onbekend") gives
            ' "onbekend". When soort is Nothing, the result is Nothing.
            Return Alle.Where(Function(s) s.Sleutel = soort).
               Select(Function(s) s.Label).DefaultIfEmpty(soort).First()
        End Function

    End Class


    ' Waaraan een eigen tabel gekoppeld kan zijn: aan niets, aan een relatie of
    ' aan een project.
    Public NotInheritable Class Koppeling
        Public Const Geen As String = ""
        Public Const Relatie As String = "relatie"
        Public Const Project As String = "project"
        Private Sub New()
        End Sub

    End Class


    Public Class EigenVeld

        Property Id As Integer
        Property Sleutel As String = ""
        Property Label As String = ""

        ' Een sleutel die de soort van het veld bepaalt; de waarden staan in de
        ' constanten van `VeldSoort`.
        Property Soort As String = VeldSoort.Tekst

        ' De keuzen van een keuzelijst, een per regel, of gescheiden door `;`.
        Property Keuzes As String = ""

        Property Verplicht As Boolean
        Property InLijst As Boolean = True
        Property Volgorde As Integer

        ' De keuzen uitgesplitst, in volgorde en zonder dubbele of lege regels.
        Public ReadOnly Property KeuzeLijst As List(Of String)
            Get
                ' A Nothing Keuzes is treated as empty. vbCrLf is listed before vbLf so that a
                ' Windows line break splits as one separator.
                Dim delen = If(Keuzes, "").
                            Split({vbCrLf, vbLf, ";"}, StringSplitOptions.RemoveEmptyEntries)
                ' Trim and the empty check are needed because RemoveEmptyEntries keeps
                ' whitespace-only parts such as " ". Distinct compares case-sensitively, so "Rood"
                ' and "rood" both stay. For example, "rood; blauw" & vbCrLf & "rood" & vbCrLf &
                ' vbCrLf & "groen" gives rood, blauw, groen.
                Return delen.Select(Function(k) k.Trim()).
                             Where(Function(k) k <> "").
                             Distinct().ToList()
            End Get
        End Property
    End Class

    Public Class EigenTabel

        Property Id As Integer
        Property Sleutel As String = ""
        Property Naam As String = ""
        Property Enkelvoud As String = ""
        Property Omschrijving As String = ""
        Property Groep As String = "EIGEN"
        Property Icoon As String = "codes"

        ' Waaraan de tabel gekoppeld is: de constanten in `Koppeling`. Leeg voor
        ' een tabel zonder koppeling.
        Property Koppeling As String = ""
        Property InMenu As Boolean = True
        Property EnkelBeheerders As Boolean
        Property Volgorde As Integer
        Property Actief As Boolean = True

        ''' <summary>
        ''' Velden starts as an empty list, so a new table can add fields without a Nothing check.
        ''' </summary>
        Property Velden As List(Of EigenVeld) = New List(Of EigenVeld)

        ' Het aantal rijen in de tabel.
        Property AantalRijen As Integer

    End Class

    Public Class EigenRij

        Property Id As Long
        Property TabelId As Integer

        ' Verwijzingen naar een relatie of een project, afhankelijk van de
        ' koppeling van de tabel.
        Property RelatieId As Integer?
        Property ProjectId As String = ""

        ' Elke waarde als tekst, op de sleutel van het veld, zonder onderscheid
        ' tussen hoofdletters en kleine letters.
        Property Waarden As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ' De naam van de gekoppelde relatie en van het gekoppelde project.
        Property RelatieNaam As String = ""
        Property ProjectNaam As String = ""

        ' De naam achter elke relatie‑ of projectwaarde, op de sleutel van het
        ' veld.
        Property Namen As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Property Aangemaakt As DateTime?
        Property AangemaaktDoor As String = ""
        Property Gewijzigd As DateTime?
        Property GewijzigdDoor As String = ""

        ' De waarde van een veld, of een lege tekst wanneer ze afwezig is.
        Public Function Waarde(sleutel As String) As String
            Dim waardeOpgeslagen As String = Nothing
            ' sleutel must not be Nothing, because TryGetValue throws on a Nothing key.
            If Not Waarden.TryGetValue(sleutel, waardeOpgeslagen) Then
                Return ""
            End If
            ' A key that is present but holds Nothing also yields "", so callers cannot tell it
            ' apart from an absent key.
            Return If(waardeOpgeslagen, "")
        End Function

    End Class

End Namespace
