Imports System.Data
Imports System.Globalization
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Dashboards

Namespace Dashboards

    ''' <summary>
    ''' <see cref="IDashboards"/> op SQL Server — de eigen database van het
    ''' project (<c>TaltenixDatabase</c>) in het schema <c>TALTENIX.</c>. Twee delen: de
    ''' dashboards zelf (borden en tegels) en de dataset-catalogus.
    ''' </summary>
    Partial Public Class SqlDashboards
        Implements IDashboards

        Private ReadOnly _db As TaltenixDatabase
        Private ReadOnly _eigen As Global.PrivoNix.Eigen.IEigenTabellen
        Private ReadOnly _projecten As Global.PrivoNix.Projecten.IProjecten
        Private ReadOnly _instellingen As Global.PrivoNix.Beheer.IBedrijfsinstellingen
        Private _bestaat As Boolean

        ''' <summary>Sleutel in <c>Bedrijfsinstellingen</c> voor de koppeling-string
        ''' van de TALTENIX Inzicht-database. Gedeeld met <c>SqlBiCubus</c>; leeg →
        ''' diezelfde database wordt gebruikt (de CUBE).</summary>
        Public Const BiSleutel As String = "Dashboards\BiDatabase"

        Public Sub New(db As TaltenixDatabase, eigen As Global.PrivoNix.Eigen.IEigenTabellen,
                       projecten As Global.PrivoNix.Projecten.IProjecten,
                       instellingen As Global.PrivoNix.Beheer.IBedrijfsinstellingen)
            _db = db
            _eigen = eigen
            _projecten = projecten
            _instellingen = instellingen
        End Sub

        ''' <summary>De wie-naam van de aangemelde gebruiker, begrensd tot 50 tekens.
        ''' Enkel voor schrijven — het BC-koppelnummer is de identiteit, de naam een
        ''' leesbaar etiket.</summary>
        Private ReadOnly Property Wie As String
            Get
                Dim naam$ = If(_db.Gebruiker, "")
                Return If(naam.Length <= 50, naam, naam.Substring(0, 50))
            End Get
        End Property

#Region "Tegel-instelling (de codegrens)"

        Public Shared Function NaarJson(i As TegelInstelling) As String
            Return JsonSerializer.Serialize(Of TegelInstelling)(i, JsonOpties)
        End Function

        Public Shared Function UitJson(json As String) As TegelInstelling
            Try
                Dim inst = JsonSerializer.Deserialize(Of TegelInstelling)(If(json, ""), JsonOpties)
                If inst Is Nothing Then Return New TegelInstelling()
                If inst.Filters Is Nothing Then inst.Filters = New List(Of TegelFilter)()
                Return inst
            Catch ex As JsonException
                Return New TegelInstelling With {.Titel = "(onleesbare tegel)"}
            End Try
        End Function

        Private Shared Function Kort(s As String, max As Integer) As String
            Dim t$ = If(s, "").Trim()
            Return If(t.Length <= max, t, t.Substring(0, max))
        End Function

#End Region

#Region "Schema (idempotent)"


        Friend Const MaakTabellen As String =
            "
IF OBJECT_ID(N'TALTENIX.erp_dash_bord', N'U') IS NULL
CREATE TABLE TALTENIX.erp_dash_bord (
    id int IDENTITY(1, 1) NOT NULL CONSTRAINT PK_erp_dash_bord PRIMARY KEY,
    eigenaar_id int NOT NULL, eigenaar_naam nvarchar(100) NULL, naam nvarchar(100) NOT NULL, volgorde int NOT NULL,
    gedeeld bit NOT NULL, standaard bit NOT NULL, op_start bit NOT NULL,
    ts_crea datetime NULL, user_crea nvarchar(50) NULL, ts_modif datetime NULL, user_modif nvarchar(50) NULL);
IF OBJECT_ID(N'TALTENIX.erp_dash_tegel', N'U') IS NULL
CREATE TABLE TALTENIX.erp_dash_tegel (
    id int IDENTITY(1, 1) NOT NULL CONSTRAINT PK_erp_dash_tegel PRIMARY KEY,
    bord_id int NOT NULL, volgorde int NOT NULL, breedte int NOT NULL, hoogte int NOT NULL, instelling nvarchar(max) NOT NULL);
IF NOT EXISTS (SELECT 1 FROM sys.indexes WHERE name = N'IX_erp_dash_tegel_bord')
    CREATE INDEX IX_erp_dash_tegel_bord ON TALTENIX.erp_dash_tegel (bord_id, volgorde);
IF OBJECT_ID(N'TALTENIX.erp_dash_volg', N'U') IS NULL
CREATE TABLE TALTENIX.erp_dash_volg (
    gebruiker_id int NOT NULL, bord_id int NOT NULL, volgorde int NOT NULL,
    CONSTRAINT PK_erp_dash_volg PRIMARY KEY (gebruiker_id, bord_id));"

#End Region

#Region "Leesmodel"

        ' Een bord is gewoon een rij — gelezen waar ze nodig is; geen aparte petekaart
        ' (project-richtlijn: data leeft als platte views/dapper, in de lijn van de zusters).
        Private Const BordKolommen As String = "b.id AS Id, b.eigenaar_id AS EigenaarId, " &
            "ISNULL(b.eigenaar_naam, N'') AS EigenaarNaam, b.naam AS Naam, b.gedeeld AS Gedeeld, " &
            "b.standaard AS Standaard, b.op_start AS OpStart, b.ts_modif AS Gewijzigd"

#End Region

        Private _bi As BiToestand
        Private _biOp As Date
        Private _erp As List(Of DatasetDef)
        Private _defs As New Dictionary(Of String, DatasetDef)(StringComparer.OrdinalIgnoreCase)
        Private _catalogusOp As Date = Date.MinValue
        Private ReadOnly _catalogusSlot As New Threading.SemaphoreSlim(1, 1)
        Private _biDefs As Dictionary(Of String, DatasetDef)
        Private _biDefsOp As Date
        Private ReadOnly _biSlot As New Threading.SemaphoreSlim(1, 1)
        Private ReadOnly _cache As New Concurrent.ConcurrentDictionary(Of String, CacheItem)()

#Region "Datacube (één hand)"

        Private Function BiVerbinding(database As String) As SqlConnection
            Dim bouwer As New SqlConnectionStringBuilder(_db.ConnectionString) With {.InitialCatalog = database}
            Return New SqlConnection(bouwer.ConnectionString)
        End Function

        Private Shared Function Haakjes(naam As String) As String
            Return "[" & naam.Replace("]", "]]") & "]"
        End Function

#End Region

        Private Shared ReadOnly JsonOpties As New JsonSerializerOptions With {
            .DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull}

#Region "Catalogus — uit eigen en geïndexeerde data"

        Public Shared Function Leesbaar(naam As String) As String
            Dim n$ = If(naam, "")
            Dim achter$ = ""
            If n.StartsWith("feit_", StringComparison.OrdinalIgnoreCase) Then
                n = n.Substring(5)
                achter = " (feiten)"
            End If
            If n.StartsWith("dim_", StringComparison.OrdinalIgnoreCase) Then
                n = n.Substring(4)
                achter = " (dimensie)"
            End If
            Dim sb As New StringBuilder()
            For i = 0 To n.Length - 1
                Dim c = n(i)
                If i > 0 AndAlso Char.IsUpper(c) Then
                    If Char.IsLower(n(i - 1)) OrElse (i + 1 < n.Length AndAlso Char.IsLower(n(i + 1)) AndAlso Char.IsUpper(n(i - 1))) Then
                        sb.Append(" "c)
                        sb.Append(If(i + 1 < n.Length AndAlso Char.IsUpper(n(i + 1)), c, Char.ToLowerInvariant(c)))
                        Continue For
                    End If
                End If
                sb.Append(c)
            Next
            Return sb.ToString().Replace("_", " ").Replace(" pct", " %").Replace("Pct", "%") & achter
        End Function

        Private Shared Function RaadFormaat(kolom As String) As String
            Dim k$ = kolom.ToLowerInvariant()
            If k.Contains("pct") OrElse k.Contains("percentage") OrElse k = "kans" OrElse k.EndsWith("rate") Then
                Return "procent"
            ElseIf k.Contains("uren") OrElse k = "uren" Then
                Return "uren"
            ElseIf k.StartsWith("dagen") OrElse k.Contains("dagen") Then
                Return "dagen"
            Else
                Dim woorden = New String() {"bedrag", "omzet", "kost", "prijs", "marge", "waarde", "openstaand",
                    "verkoop", "budget", "gefactureerd", "besteld", "excl", "incl", "eindkost", "werkelijk",
                    "nogtemaken", "nogtefactureren", "onderhanden", "achterstand", "opbrengst", "verlies",
                    "meerkost", "vervallen"}
                For Each woord In woorden
                    If k.Contains(woord) Then Return "euro"
                Next
                Return "getal"
            End If
        End Function

#End Region

#Region "Tegels"

        Private Shared Function CacheSleutel(i As TegelInstelling, c As TegelContext) As String
            Dim kopie = i.Kopie()
            kopie.Titel = ""
            kopie.Kleur = ""
            kopie.Notitie = ""
            Return String.Format("{0}|{1}|{2}|{3}|{4}|{5}|{6}|{7:yyyy-MM-dd}", NaarJson(kopie), c.GebruikerNaam,
                                 c.GebruikerLogin, c.MagKost, c.KostVerborgen, c.IsBeheerder, c.ForceerMijn, c.Vandaag)
        End Function

        Public Sub WisCache()
            _cache.Clear()
        End Sub

        Private Shared Function MaakPlan(def As DatasetDef, inst As TegelInstelling, ctx As TegelContext) As (Plan, String)
            Dim p As New Plan With {.Def = def, .Inst = inst, .Ctx = ctx}
            Dim ds = def.Info
            If ds.Bron = "bi" AndAlso Not ctx.IsBeheerder Then
                Return (Nothing, "De cijfers van TALTENIX Inzicht zijn enkel voor beheerders.")
            End If
            p.Maat1 = If(ds.Maat(inst.Maat), If(ds.Maat(ds.StandaardMaat), ds.Maten.FirstOrDefault()))
            If p.Maat1 Is Nothing Then
                Return (Nothing, "Deze gegevens hebben geen meetwaarde.")
            End If
            p.Maat2 = If(String.IsNullOrEmpty(inst.Maat2) OrElse inst.Vorm = "kpi" OrElse inst.Vorm = "ring" OrElse inst.Vorm = "balk",
                         Nothing, ds.Maat(inst.Maat2))
            If Not DashboardRechten.MagMaat(p.Maat1, ctx.MagKost, ctx.KostVerborgen) OrElse
               Not DashboardRechten.MagMaat(p.Maat2, ctx.MagKost, ctx.KostVerborgen) Then
                Return (Nothing, DashboardRechten.MaatMelding(ctx.KostVerborgen))
            End If
            If ctx.ForceerMijn AndAlso Not ds.MijnMogelijk Then
                Return (Nothing, "Je mag enkel je eigen documenten zien, en deze gegevens kunnen niet op ""mijn"" filteren.")
            End If
            p.Mijn = ds.MijnMogelijk AndAlso (inst.Mijn OrElse ctx.ForceerMijn)
            Dim datum$ = If(String.IsNullOrEmpty(inst.DatumVeld) OrElse If(ds.Veld(inst.DatumVeld)?.Soort, "") <> "datum",
                            ds.Datum, inst.DatumVeld)
            p.DatumVeld = If(datum <> "" AndAlso ds.Veld(datum) IsNot Nothing, ds.Veld(datum).Sleutel, "")
            Return (p, "")
        End Function

        Private Shared Function Vakken(groep As String, bereik As (Date?, Date?), rijen As List(Of Groepsrij)) As List(Of Date)
            Dim data = rijen.Select(Function(x As Groepsrij) As Date?
                                        Dim gelezen As Date
                                        If Not Date.TryParseExact(x.G1, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, gelezen) Then
                                            Return Nothing
                                        End If
                                        Return gelezen
                                    End Function).
                             Where(Function(x) x.HasValue).
                             Select(Function(x) x.Value).ToList()
            Dim van As Date? = bereik.Item1
            If Not van.HasValue AndAlso data.Count <> 0 Then van = data.Min()
            Dim tot As Date? = bereik.Item2
            If Not tot.HasValue AndAlso data.Count <> 0 Then tot = data.Max()
            Dim lijst As New List(Of Date)()
            If Not van.HasValue OrElse Not tot.HasValue Then Return lijst
            Dim max = If(groep = "tijd:dag", 400, If(groep = "tijd:week", 260, If(groep = "tijd:maand", 240, 100)))
            Dim vak = Tijdgroep.Begin(groep, van.Value)
            While vak <= tot.Value
                lijst.Add(vak)
                vak = Tijdgroep.Volgende(groep, vak)
                If lijst.Count > 5000 Then Exit While
            End While
            If lijst.Count > max Then lijst = lijst.Skip(lijst.Count - max).ToList()
            Return lijst
        End Function

        Private Shared Function Label(ds As DashboardDataset, veld As String, waarde As String) As String
            If waarde = "" Then Return "(leeg)"
            Dim datum As Date
            If If(ds.Veld(veld)?.Soort, "") = "datum" AndAlso
               Date.TryParseExact(waarde, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, datum) Then
                Return datum.ToString("dd/MM/yyyy", CultureInfo.GetCultureInfo("nl-BE"))
            End If
            Return waarde
        End Function

#End Region

        ' De zware views (lange ketens of grote tabellen — duur in SQL).
        Private Shared ReadOnly ZwareViews As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "Datakwaliteit", "Klantgezondheid", "Nacalculatie",
            "Projectleideroverzicht", "Facturatievoortgang",
            "Projectkost", "Projectgezondheid", "Offertekans"
        }

        ' Het (voorlopige) traag-beleid: welke datasets soms na de time-out stilvielen.
        ' Gedeeld over elke instantie tijdens het leven van het proces — niets wordt bewaard.
        Private Shared ReadOnly TraagGebleken As New Concurrent.ConcurrentDictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)

        ' View-tabellen die bij het indexeren worden overgeslagen: lookups,
        ' schema- of databeheer, niet voor analyse bedoeld.
        Private Shared ReadOnly NietTonen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "Info", "Bronstatus", "Opkuismodule", "Opkuisvoorstel", "Opkuisgeschiedenis",
            "Correctiegeschiedenis", "DatakwaliteitActie", "DatakwaliteitControle",
            "Aanmaningsschema", "dim_Kalender"
        }

        ' De kolommen die door TALTENIX's eigen logica op elke view worden gezet — uniform.
        Private Shared ReadOnly EigenVast As String() = {
            "id", "relatie_id", "relatie", "project_id", "project",
            "aangemaakt", "aangemaakt_door", "gewijzigd", "gewijzigd_door"
        }

        ' De types die we als dimensie/maat beschouwen, per soort.
        Private Shared ReadOnly Getaltypes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "int", "bigint", "smallint", "tinyint", "decimal", "numeric", "float", "real", "money", "smallmoney"
        }
        Private Shared ReadOnly Datumtypes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "date", "datetime", "datetime2", "smalldatetime", "datetimeoffset"
        }
        Private Shared ReadOnly Tijdnamen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "Jaar", "Maand", "Kwartaal", "Week", "Weeknummer", "Dag", "Weekdag"
        }
    End Class
End Namespace
