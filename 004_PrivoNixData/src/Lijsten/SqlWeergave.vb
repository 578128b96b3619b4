' Builds SQL column expressions for configurable list views and runs the query that fills them.
' WeergaveSql pairs a display column definition with the SQL expression that produces it, and
' flags columns that expose cost or purchase prices. Zichtbaar drops flagged columns according to
' the database's hidden-price settings. LaadAsync then selects the requested catalogue expressions
' under positional aliases and reads at most a given number of rows. ProvincieSql yields a CASE
' expression that turns a postal code into a region name, in Dutch or French depending on
' Vertaling.IsFrans.
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Lijsten

Namespace Lijsten

    Public Class WeergaveSql
        Public Property Kolom As WeergaveKolom
        Public Property Sql As String = ""
        Public Property Kost As Boolean
        Public Property Aankoop As Boolean
        ''' <summary>
        ''' sleutel becomes the key LaadAsync matches requested columns against, and sql is pasted
        ''' verbatim into the SELECT list.
        ''' </summary>
        Public Sub New(sleutel As String, titel As String, soort As WeergaveSoort, sql As String, Optional standaard As Boolean = False,
                       Optional breedte As Double = 120, Optional uitleg As String = "", Optional kost As Boolean = False,
                       Optional aankoop As Boolean = False)
            Me.Kolom = New WeergaveKolom() With {
                .Sleutel = sleutel, .Titel = titel, .Soort = soort, .Standaard = standaard, .Breedte = breedte, .Uitleg = uitleg}
            Me.Sql = sql
            Me.Kost = kost
            Me.Aankoop = aankoop
        End Sub
    End Class

    Public Module SqlWeergave

        Public Const ProvincieUitleg As String =
            "Uit de postcode: de provincie in België (Brussel apart), anders het land (Nederland, Frankrijk, Duitsland, Groothertogdom Luxemburg) of Buitenland."

        Public Function ProvincieSql(kolom As String) As String
            ' Trims, uppercases and maps NULL to empty, so every later LIKE test is
            ' case-insensitive and NULL-free.
            Dim s As String = $"UPPER(LTRIM(RTRIM(ISNULL({kolom}, N''))))"
            ' Extracts four Belgian digits from a bare code or from a "BE", "B-" or "BE-" prefix,
            ' and gives NULL otherwise. For example "be-9000 gent" becomes "BE-9000 GENT", and
            ' SUBSTRING(s, 4, 4) gives "9000".
            Dim numeriek As String = $"(CASE WHEN {s} LIKE N'[0-9][0-9][0-9][0-9]' THEN {s} " &
                $"WHEN {s} LIKE N'BE[0-9][0-9][0-9][0-9]%' OR {s} LIKE N'B-[0-9][0-9][0-9][0-9]%' THEN SUBSTRING({s}, 3, 4) " &
                $"WHEN {s} LIKE N'BE-[0-9][0-9][0-9][0-9]%' THEN SUBSTRING({s}, 4, 4) END)"
            Dim code As String = $"CAST({numeriek} AS int)"
            ' Turns a label into an N'...' literal, translating it first when French is active and
            ' doubling single quotes so the literal stays valid.
            Dim p = Function(nl As String) "N'" & (If(Vertaling.IsFrans, ProvincieFrans(nl), nl)).Replace("'", "''") & "'"
            ' The IS NOT NULL test guards the int cast. Ranges are checked in ascending order, so
            ' 3600 fails "< 3500", hits "< 4000" and gives Limburg. Codes below 1000 give an empty
            ' name, and 9000 and above give Oost-Vlaanderen.
            Return $"(CASE WHEN {numeriek} IS NOT NULL THEN (CASE WHEN {code} < 1000 THEN N'' WHEN {code} < 1300 THEN {p("Brussel")} WHEN {code} < 1500 THEN {p("Waals-Brabant")} " &
                $"WHEN {code} < 2000 THEN {p("Vlaams-Brabant")} WHEN {code} < 3000 THEN {p("Antwerpen")} WHEN {code} < 3500 THEN {p("Vlaams-Brabant")} " &
                $"WHEN {code} < 4000 THEN {p("Limburg")} WHEN {code} < 5000 THEN {p("Luik")} WHEN {code} < 6000 THEN {p("Namen")} WHEN {code} < 6600 THEN {p("Henegouwen")} " &
                $"WHEN {code} < 7000 THEN {p("Luxemburg")} WHEN {code} < 8000 THEN {p("Henegouwen")} WHEN {code} < 9000 THEN {p("West-Vlaanderen")} ELSE {p("Oost-Vlaanderen")} END) " &
                $"WHEN {s} LIKE N'[0-9][0-9][0-9][0-9] [A-Z][A-Z]' OR {s} LIKE N'[0-9][0-9][0-9][0-9][A-Z][A-Z]' THEN {p("Nederland")} " &
                $"WHEN {s} = N'' OR {s} LIKE N'BE%' OR {s} LIKE N'[0-9]%' THEN N'' WHEN {s} LIKE N'NL%' THEN {p("Nederland")} WHEN {s} LIKE N'FR%' THEN {p("Frankrijk")} " &
                $"WHEN {s} LIKE N'DE%' THEN {p("Duitsland")} WHEN {s} LIKE N'LU%' OR {s} LIKE N'L-%' THEN {p("Groothertogdom Luxemburg")} " &
                $"ELSE {p("Buitenland")} END)"
        End Function

        ''' <summary>
        ''' Maps the Dutch labels used in ProvincieSql to French, and passes unknown labels through
        ''' unchanged.
        ''' </summary>
        Private Function ProvincieFrans(nl As String) As String
            Select Case nl
                Case "Brussel" : Return "Bruxelles"
                Case "Waals-Brabant" : Return "Brabant wallon"
                Case "Vlaams-Brabant" : Return "Brabant flamand"
                Case "Antwerpen" : Return "Anvers"
                Case "Limburg" : Return "Limbourg"
                Case "Luik" : Return "Liège"
                Case "Namen" : Return "Namur"
                Case "Henegouwen" : Return "Hainaut"
                Case "Luxemburg" : Return "Luxembourg"
                Case "West-Vlaanderen" : Return "Flandre-Occidentale"
                Case "Oost-Vlaanderen" : Return "Flandre-Orientale"
                Case "Nederland" : Return "Pays-Bas"
                Case "Frankrijk" : Return "France"
                Case "Duitsland" : Return "Allemagne"
                Case "Groothertogdom Luxemburg" : Return "Grand-Duché de Luxembourg"
                Case "Buitenland" : Return "Étranger"
                Case Else : Return nl
            End Select
        End Function

        Public Function Zichtbaar(catalogus As List(Of WeergaveSql), db As TaltenixDatabase) As List(Of WeergaveSql)
            ' With no database or nothing hidden, the same list instance is returned rather than a
            ' copy.
            If db Is Nothing OrElse (Not db.KostprijzenVerborgen AndAlso Not db.AankoopprijzenVerborgen) Then Return catalogus
            ' A column survives unless one of its price flags matches a hidden setting. For
            ' example, Kost = True is removed when KostprijzenVerborgen is set.
            Return catalogus.Where(Function(c) (Not c.Kost OrElse Not db.KostprijzenVerborgen) AndAlso (Not c.Aankoop OrElse Not db.AankoopprijzenVerborgen)).ToList()
        End Function

        Public Async Function LaadAsync(conn As SqlConnection, catalogus As IList(Of WeergaveSql), kolommen As IList(Of String),
                sleutelSql As String, vanSql As String, waarSql As String, datumSql As String, volgordeSql As String,
                vanaf As Date?, maximum As Integer, annuleer As System.Threading.CancellationToken) As Task(Of WeergaveData)
            ' ToDictionary throws if two catalogue entries share a key that differs only in case.
            Dim c = catalogus.ToDictionary(Function(k) k.Kolom.Sleutel, StringComparer.OrdinalIgnoreCase)
            ' Unknown keys are dropped and case-insensitive duplicates removed, with first-seen
            ' order kept. A Nothing list yields no data columns.
            Dim hoofden As List(Of String) = If(kolommen, New List(Of String)()).Where(Function(v) c.ContainsKey(v)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
            Dim antwoord As New WeergaveData() With {.Kolommen = hoofden}
            ' The key is cast to nvarchar(100) at ordinal 0, so the reader returns it as a string.
            Dim selectie As New List(Of String) From {$"CAST({sleutelSql} AS nvarchar(100)) AS [__sleutel]"}
            For i = 0 To hoofden.Count - 1
                ' Aliases k0, k1, … follow hoofden's order, which is why values are read back at
                ' ordinal i + 1.
                selectie.Add($"{c(hoofden(i)).Sql} AS [k{i}]")
            Next
            ' The "1 = 1" placeholder lets the date condition always be appended with AND.
            Dim waar As String = If(String.IsNullOrWhiteSpace(waarSql), "1 = 1", waarSql)
            If vanaf IsNot Nothing Then waar &= $" AND {datumSql} >= @vanaf"
            ' vanSql goes straight after the select list, so it must supply the FROM clause
            ' itself.
            Dim sql As String = $"SELECT TOP (@aantal) {String.Join(", ", selectie)} {vanSql} WHERE {waar} ORDER BY {volgordeSql}"
            Using opdracht As New SqlCommand(sql, conn)
                opdracht.CommandTimeout = 120
                ' One extra row is requested to detect truncation. With maximum 500 the query asks
                ' for 501, and the 501st row sets Afgekapt instead of being added.
                opdracht.Parameters.AddWithValue("@aantal", maximum + 1)
                ' Only the date part is sent, so the filter starts at midnight of that day.
                If vanaf IsNot Nothing Then opdracht.Parameters.AddWithValue("@vanaf", vanaf.Value.Date)
                Using leeslus = Await opdracht.ExecuteReaderAsync(annuleer)
                    While Await leeslus.ReadAsync(annuleer)
                        If antwoord.Rijen.Count >= maximum Then
                            antwoord.Afgekapt = True
                            Exit While
                        End If
                        Dim waarden(hoofden.Count - 1) As Object
                        For i = 0 To hoofden.Count - 1
                            Dim waarde = leeslus.GetValue(i + 1)
                            ' DBNull is converted to Nothing, so callers see plain nulls.
                            waarden(i) = If(TypeOf waarde Is DBNull, Nothing, waarde)
                        Next
                        antwoord.Rijen.Add(New WeergaveRij() With {
                            .Sleutel = If(TryCast(leeslus.GetValue(0), String), ""),
                            .Waarden = waarden
                        })
                    End While
                End Using
            End Using
            Return antwoord
        End Function

    End Module

End Namespace
