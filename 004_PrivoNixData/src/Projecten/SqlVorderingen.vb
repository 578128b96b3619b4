' Backs the project progress-claim interface with a TaltenixDatabase, read through Dapper. KopRij
' and LijnRij receive header and line rows by column name, and NaarLijn turns a line row into a
' VorderingLijn. StaatTabel, StaatVast and StaatTermen share one integer state-type code, which
' selects the state table, its fixed term and its per-series formula columns. Getal and TekstVan
' read untyped Dapper rows, turning absent or NULL values into 0 or an empty string. The SQL
' constants delete one revision across the state tables, read monthly index values and create the
' index table on demand.
Imports Dapper
Imports System.Globalization
Namespace Projecten
    Partial Public Class SqlVorderingen
        Implements PrivoNix.Projecten.IVorderingen

        ''' <summary>
        ''' Header row. The three dates are nullable, so NULL columns arrive as Nothing instead of
        ''' failing to convert.
        ''' </summary>
        Private Class KopRij
            Public Property Van As Date?
            Public Property Tot As Date?
            Public Property Datum As Date?
            Public Property Werkdagen As Integer
            Public Property Feestdagen As Integer
            Public Property Weerverlet As Integer
            Public Property Schorsing As Integer
            Public Property Verlof As Integer
            Public Property Divers As Integer
            Public Property Goedgekeurd As Boolean
            Public Property Eindstaat As Boolean
            Public Property Gefactureerd As Boolean
            Public Property Afgesloten As Boolean
            Public Property Status As Integer
            ''' <summary>
            ''' Starts as an empty string when nothing is assigned to it.
            ''' </summary>
            Public Property Opmerking As String = ""
            Public Property Herzien As Boolean
        End Class
        ''' <summary>
        ''' Line row. Only NaarLijn consumes it, where PercLevNu and PercLevVorig map to
        ''' PercLeveringNu and PercLeveringVorig.
        ''' </summary>
        Private Class LijnRij
            Public Property SeqNr As Integer
            Public Property OfferteId As String
            Public Property OfferteSeqNr As Integer
            Public Property Positie As String
            Public Property Soort As Integer
            Public Property Titel As String
            Public Property Omschrijving As String
            Public Property Eenheid As String
            Public Property ArtikelId As String
            Public Property Meetcode As Integer
            Public Property Hoeveelheid As Double
            Public Property Eenheidsprijs As Double
            Public Property TotaalPrijs As Double
            Public Property Uitgevoerd As Double
            Public Property Vorig As Double
            Public Property Nu As Double
            Public Property PercLevNu As Integer
            Public Property PercLevVorig As Integer
            Public Property PercProjectleider As Double
            Public Property PercReceptie As Double
            Public Property Herzienbaar As Boolean
            Public Property Afgewerkt As Boolean
        End Class

        ''' <summary>
        ''' Builds a per-project key by appending the id, so project "P1" gives
        ''' "PrivoNix\Vorderingen\Loonindex\P1".
        ''' </summary>
        Private Shared Function LoonindexSleutel(projectId As String) As String
            Return "PrivoNix\Vorderingen\Loonindex\" & projectId
        End Function

        ''' <summary>
        ''' Soort outside 1 to 3, for example 0 or 4, falls back to Aanneming. A Titel of Nothing or
        ''' "" becomes "P", because VB's = treats Nothing as equal to "". Any other Titel is
        ''' upper-cased with invariant culture.
        ''' </summary>
        Private Shared Function NaarLijn(r As LijnRij) As PrivoNix.Projecten.VorderingLijn
            Return New PrivoNix.Projecten.VorderingLijn With {
                .SeqNr = r.SeqNr, .OfferteId = r.OfferteId, .OfferteSeqNr = r.OfferteSeqNr,
                .Positie = r.Positie,
                .Soort = If(r.Soort >= 1 AndAlso r.Soort <= 3, CType(r.Soort, PrivoNix.Projecten.WerkSoort), PrivoNix.Projecten.WerkSoort.Aanneming),
                .Titel = If(r.Titel = "", "P", r.Titel.ToUpperInvariant()),
                .Omschrijving = r.Omschrijving, .Eenheid = r.Eenheid, .ArtikelId = r.ArtikelId, .Meetcode = r.Meetcode,
                .Hoeveelheid = r.Hoeveelheid, .Eenheidsprijs = r.Eenheidsprijs, .TotaalPrijs = r.TotaalPrijs,
                .Vorig = r.Vorig, .Nu = r.Nu, .PercLeveringNu = r.PercLevNu, .PercLeveringVorig = r.PercLevVorig,
                .PercProjectleider = r.PercProjectleider, .PercReceptie = r.PercReceptie,
                .Herzienbaar = r.Herzienbaar, .Afgewerkt = r.Afgewerkt}
        End Function

        ''' <summary>
        ''' Provides Gebruiker, which Wie reads.
        ''' </summary>
        Private ReadOnly _db As TaltenixDatabase

        Private Const WisHerzieningSql As String = vbLf &
            "DELETE FROM TALTENIX.state_p WHERE project_id = @pid AND state_id = @nr;" & vbLf &
            "IF OBJECT_ID(N'TALTENIX.state_Pk', N'U') IS NOT NULL DELETE FROM TALTENIX.state_Pk WHERE project_id = @pid AND state_id = @nr;" & vbLf &
            "IF OBJECT_ID(N'TALTENIX.state_240', N'U') IS NOT NULL DELETE FROM TALTENIX.state_240 WHERE project_id = @pid AND state_id = @nr;" & vbLf &
            "IF OBJECT_ID(N'TALTENIX.state_240isti', N'U') IS NOT NULL DELETE FROM TALTENIX.state_240isti WHERE project_id = @pid AND state_id = @nr;" & vbLf &
            "IF OBJECT_ID(N'TALTENIX.state_ab', N'U') IS NOT NULL DELETE FROM TALTENIX.state_ab WHERE project_id = @pid AND state_id = @nr;" & vbLf &
            "IF OBJECT_ID(N'TALTENIX.state_250', N'U') IS NOT NULL DELETE FROM TALTENIX.state_250 WHERE project_id = @pid AND state_id = @nr;" & vbLf &
            "IF OBJECT_ID(N'TALTENIX.state_250_bx', N'U') IS NOT NULL DELETE FROM TALTENIX.state_250_bx WHERE project_id = @pid AND state_id = @nr;"

        ''' <summary>
        ''' NULLIF turns stored zeros into NULL, so a month with value 0 reads as having no value.
        ''' </summary>
        Private Const IndexSelect As String = vbLf &
            "SELECT [Year] AS Jaar, [month] AS Maand, NULLIF(S, 0) AS S, NULLIF(I, 0) AS I, NULLIF(i2021, 0) AS I2021 FROM TALTENIX.revision_values"

        ''' <summary>
        ''' Creates the table only when it is absent, so repeated runs are harmless. The key (reeks,
        ''' jaar, maand) allows one value per series per month, and the user columns hold at most 15
        ''' characters.
        ''' </summary>
        Private Const MaakIndexTabel As String = vbLf &
            "IF OBJECT_ID(N'TALTENIX.erp_indexwaarde', N'U') IS NULL" & vbLf &
            "CREATE TABLE TALTENIX.erp_indexwaarde (" & vbLf &
            "    reeks nvarchar(40) NOT NULL, jaar int NOT NULL, maand int NOT NULL, waarde float NOT NULL, bron nvarchar(200) NULL," & vbLf &
            "    ts_crea datetime NULL, user_crea nvarchar(15) NULL, ts_modif datetime NULL, user_modif nvarchar(15) NULL," & vbLf &
            "    CONSTRAINT PK_erp_indexwaarde PRIMARY KEY (reeks, jaar, maand));"

        ''' <summary>
        ''' Fixed keys, unlike the per-project key built by LoonindexSleutel.
        ''' </summary>
        Private Const ElekSleutel As String = "PrivoNix\Vorderingen\Elektriciens"
        Private Const LoonSleutel As String = "PrivoNix\Vorderingen\Loonreeks"

        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub

        ''' <summary>
        ''' Current user with Nothing read as "", cut to 15 characters to fit the nvarchar(15) user
        ''' columns. A 20-character name keeps its first 15.
        ''' </summary>
        Private ReadOnly Property Wie As String
            Get
                Dim w = If(_db.Gebruiker, "")
                Return If(w.Length <= 15, w, w.Substring(0, 15))
            End Get
        End Property

        ' ---------- Staat-types ----------
        Private Shared Function StaatTabel(code As Integer) As String
            Select Case code
                Case 1 : Return "state_240"
                Case 2 : Return "state_Pk"
                Case 3 : Return "state_p"
                Case 4 : Return "state_ab"
                Case 5 : Return "state_240isti"
                Case 6 : Return "state_250"
                Case Else : Return ""
            End Select
        End Function

        ''' <summary>
        ''' Code 4 depends on the phase: "ac" in phase A, "bf" otherwise. Code 2 and unknown codes
        ''' return "".
        ''' </summary>
        Private Shared Function StaatVast(code As Integer, faseA As Boolean) As String
            Select Case code
                Case 1 : Return "d"
                Case 3, 5, 6 : Return "c"
                Case 4 : Return If(faseA, "ac", "bf")
                Case Else : Return ""
            End Select
        End Function

        ''' <summary>
        ''' Each entry maps a series key to its coefficient, base and current column names. The
        ''' lookup ignores case, so "S" and "s" reach the same term.
        ''' </summary>
        Private Shared Function StaatTermen(code As Integer, faseA As Boolean) _
            As Dictionary(Of String, StaatTerm)
            Dim t As New Dictionary(Of String, StaatTerm)(StringComparer.OrdinalIgnoreCase)
            ' Assigns through the indexer, so a repeated key replaces the earlier term instead of
            ' throwing.
            Dim Voeg As Action(Of String, String, String, String) =
                Sub(sleutel, coef, basis, huidig)
                    t(sleutel) = New StaatTerm With {.Coef = coef, .Basis = basis, .Huidig = huidig}
                End Sub
            Select Case code
                Case 3
                    Voeg("s", "a", "prj_s", "s")
                    Voeg("i2021", "b", "i2021_prj", "i2021")
                    ' The i2021 term also carries a second base and current column pair, i_prj and
                    ' i.
                    t("i2021").ExtraBasis = "i_prj" : t("i2021").ExtraHuidig = "i"
                Case 1 ' Staat 240
                    Voeg("s", "a", "prj_s", "s")
                    Voeg("e310", "b", "e310_prj", "e310")
                    Voeg("e340", "c", "e340_prj", "e340")
                Case 5 ' Staat 240 ISTI
                    Voeg("s", "a", "prj_s", "s")
                    ' Adds six terms. For n = 3 this gives key isti3, coefficient b3, base
                    ' isti3_prj, current isti3 and name column label3.
                    For n = 1 To 6
                        Voeg($"isti{n}", $"b{n}", $"isti{n}_prj", $"isti{n}")
                        t($"isti{n}").Naam = $"label{n}"
                    Next
                Case 6
                    Voeg("s", "a", "prj_s", "s")
                Case 4 ' Staat Ab
                    ' Phase A has two terms and the other phase five. Their column names use the a
                    ' and b prefixes respectively.
                    If faseA Then
                        Voeg("s", "aa", "as", "state_as")
                        Voeg("pl", "ab", "apl", "state_apl")
                    Else
                        Voeg("s", "ba", "bs", "state_bs")
                        Voeg("fp", "bb", "bfp", "state_bfp")
                        Voeg("cu", "bc", "bcu", "state_bcu")
                        Voeg("al", "bd", "bal", "state_bal")
                        Voeg("pl", "be", "bpl", "state_bpl")
                    End If
                Case 2 ' Staat Pk
                    Voeg("s", "As", "s0", "s")
                ' An unknown code yields an empty dictionary.
                Case Else
            End Select
            Return t
        End Function

        ''' <summary>
        ''' Column names for one term. An empty string means the term has no such column.
        ''' </summary>
        Private Class StaatTerm
            Public Coef As String = ""
            Public Basis As String = ""
            Public Huidig As String = ""
            Public ExtraBasis As String = ""
            Public ExtraHuidig As String = ""
            Public Naam As String = ""
        End Class

        ' ---------- Dapper-veld lezen ----------
        Private Shared Function Getal(rij As Dictionary(Of String, Object), kolom As String) As Double
            Dim v As Object = Nothing
            If kolom = "" OrElse Not rij.TryGetValue(kolom, v) OrElse v Is Nothing OrElse TypeOf v Is System.DBNull _
                Then Return 0
            Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Same absent and NULL handling as Getal but returns "", and the result is trimmed, so "
        ''' ab " becomes "ab".
        ''' </summary>
        Private Shared Function TekstVan(rij As Dictionary(Of String, Object), kolom As String) As String
            Dim v As Object = Nothing
            If Not rij.TryGetValue(kolom, v) OrElse v Is Nothing OrElse TypeOf v Is System.DBNull _
                Then Return ""
            Return Convert.ToString(v, CultureInfo.InvariantCulture).Trim
        End Function

        ''' <summary>TALTENIX-kolom per reeks.</summary>
        Private Shared Function TaltenixKolom(reeks As String) As String
            Select Case reeks
                Case "S_BOUW" : Return "S"
                Case "I2021" : Return "i2021"
                Case "I_OUD" : Return "I"
                Case "E310" : Return "e310"
                Case "E340" : Return "e340"
                Case "PL" : Return "Pl"
                Case "FP" : Return "Fp"
                Case "CU" : Return "Cu"
                Case "AL" : Return "Al"
                Case Else : Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Nothing counts as "", and longer text is cut to n characters, so ("abcdef", 4) gives
        ''' "abcd". A negative n makes Substring throw.
        ''' </summary>
        Private Shared Function Kort(s As String, n As Integer) As String
            s = If(s, "")
            Return If(s.Length <= n, s, s.Substring(0, n))
        End Function
    End Class

End Namespace
