' Shared helpers for the export: the screens that can be exported, the list source behind each
' screen key and the output file name. They also hold the incremental state, where each row is
' fingerprinted from an invariant text form of its values and the key-to-fingerprint map is kept
' gzip-compressed between runs. The semicolon CSV field quoting used by the writers lives here as
' well.
Partial Module WeergaveExport

    ''' <summary>De schermen waarvan een weergave automatisch geëxporteerd kan
    ''' worden: sleutel en benaming.</summary>
    Public ReadOnly Schermen As (sleutel As String, benaming As String)() = {
        ("Relaties", "Klanten en leveranciers"),
        ("Facturen", "Facturen en creditnota's"),
        ("Werkbonnen", "Werkbonnen"),
        ("Offertes", "Offertes"),
        ("Verkoopoffertes", "Verkoopoffertes"),
        ("Orderbevestigingen", "Orderbevestigingen"),
        ("Werkvoorbereidingen", "Werkvoorbereidingen"),
        ("Leveringsbonnen", "Leveringsbonnen"),
        ("Projecten", "Projecten"),
        ("Dossiers", "Dossiers"),
        ("Onderhoud", "Onderhoudscontracten"),
        ("Bestelbonnen", "Bestelbonnen"),
        ("Aankoopfacturen", "Aankoopfacturen")
    }

    ''' <summary>De lijstbron die bij een scherm hoort.</summary>
    Public Function Bron(d As Diensten, scherm As String) As Lijsten.IWeergavebron
        ' The screen key must match one of the cases exactly; an unknown key, or a service that is
        ' not an IWeergavebron, yields Nothing, which MaakAsync turns into an error.
        Dim b As Object
        Select Case scherm
            Case "Werkbonnen" : b = d.Werkbonnen
            Case "Facturen" : b = d.Facturen
            Case "Offertes" : b = d.Offertes
            Case "Verkoopoffertes" : b = d.Verkoopoffertes
            Case "Projecten" : b = d.Projecten
            Case "Bestelbonnen" : b = d.Bestelbonnen
            Case "Aankoopfacturen" : b = d.Aankoopfacturen
            Case "Leveringsbonnen" : b = d.Leveringsbonnen
            Case "Orderbevestigingen" : b = d.Orderbevestigingen
            Case "Werkvoorbereidingen" : b = d.Werkvoorbereidingen
            Case "Dossiers" : b = d.Dossiers
            Case "Onderhoud" : b = d.Onderhoud
            Case "Relaties" : b = d.Relaties
            Case Else : b = Nothing
        End Select
        Return TryCast(b, Lijsten.IWeergavebron)
    End Function

    ''' <summary>De bestandsnaam: de ingestelde naam (of ‘scherm - naam’ bij
    ''' gebrek eraan), {datum} en {tijd} ingevuld, ongeldige tekens weg en de
    ''' juiste extensie erachter.</summary>
    Public Function Bestandsnaam(e As Lijsten.GeplandeExport, nu As Date) As String
        ' Example: with no file name set, screen "Facturen" and name "Week" give "Facturen -
        ' Week".
        Dim naam = If(e.Bestand.Trim <> "", e.Bestand.Trim, $"{e.Scherm} - {e.Naam}")
        ' {datum} becomes year-month-day joined by hyphens and {tijd} four digits of hours and
        ' minutes.
        naam = naam.Replace("{datum}", nu.ToString("yyyy-MM-dd")).
                    Replace("{tijd}", nu.ToString("HHmm"))
        ' Strips characters invalid in a file name, including "/", so the name stays inside the
        ' chosen folder.
        naam = New String(naam.Where(Function(c) Not IO.Path.GetInvalidFileNameChars().Contains(c)).ToArray).Trim
        Dim extensie = Lijsten.Exportformaten.Extensie(e.Formaat)
        ' The extension is appended unless the name already ends with it, ignoring case, so it is
        ' never doubled.
        If Not naam.EndsWith(extensie, StringComparison.OrdinalIgnoreCase) Then naam &= extensie
        Return naam
    End Function

    ''' <summary>Een vingerafdruk van wat in de rij staat: de eerste tien bytes
    ''' van een SHA‑256 in hex. Niet gebruikt om te beveiligen; enkel om te weten
    ''' of de rij veranderd is.</summary>
    Private Function RijHash(waarden As Object(), soorten As Lijsten.WeergaveSoort()) As String
        Dim s As New System.Text.StringBuilder
        ' Each value is followed by the unit separator character, so ("ab","c") and ("a","bc")
        ' hash differently.
        For i = 0 To waarden.Length - 1
            s.Append(Invariant(waarden(i), soorten(i))).Append(ChrW(31))
        Next
        ' Ten bytes give 20 uppercase hex characters. Stored hashes are compared verbatim on the
        ' next run, so changing this form or Invariant marks every row changed once.
        Return Convert.ToHexString(System.Security.Cryptography.SHA256.HashData(
            System.Text.Encoding.UTF8.GetBytes(s.ToString())), 0, 10)
    End Function

    ''' <summary>De vorige toestand: per rij-sleutel de vorige vingerafdruk,
    ''' gecomprimeerd. Geen toestand: Nothing, een eerste keer.</summary>
    Private Function LeesToestand(b() As Byte) As Dictionary(Of String, String)
        ' Nothing or empty bytes mean there is no state, which MaakAsync reports as a first run.
        If b Is Nothing OrElse b.Length = 0 Then Return Nothing
        Dim uit As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Using ms As New IO.MemoryStream(b),
              zip As New IO.Compression.GZipStream(ms, IO.Compression.CompressionMode.Decompress),
              r As New IO.StreamReader(zip, System.Text.Encoding.UTF8)
            Dim lijn = r.ReadLine()
            While lijn IsNot Nothing
                ' Splitting at the last tab takes everything after it as the hash.
                Dim splits = lijn.LastIndexOf(ChrW(9))  ' sleutel, tab, vingerafdruk
                ' Lines without a tab or with an empty key are skipped; a repeated key keeps the
                ' last value.
                If splits > 0 Then uit(lijn.Substring(0, splits)) = lijn.Substring(splits + 1)
                lijn = r.ReadLine()
            End While
        End Using
        Return uit
    End Function

    Private Function SchrijfToestand(nu As Dictionary(Of String, String)) As Byte()
        Using ms As New IO.MemoryStream
            ' Passing True keeps the memory stream open after the gzip stream closes; the inner
            ' Using must end first so the compressed trailer is written before ToArray.
            Using zip As New IO.Compression.GZipStream(ms, IO.Compression.CompressionLevel.Optimal, True),
                  w As New IO.StreamWriter(zip, New System.Text.UTF8Encoding(False))
                For Each r In nu
                    ' Tabs and line feeds in a key become spaces so each entry stays one
                    ' tab-separated line.
                    w.Write(r.Key.Replace(ChrW(9), " ").Replace(ChrW(10), " "))
                    w.Write(ChrW(9))
                    w.Write(r.Value)
                    w.Write(ChrW(10))
                Next
            End Using
            Return ms.ToArray
        End Using
    End Function

    ''' <summary>Een waarde in cultuuronafhankelijke vorm: getallen tot zes
    ''' decimalen, datums in ISO-vorm.</summary>
    Private Function Invariant(v As Object, soort As Lijsten.WeergaveSoort) As String
        ' Null becomes an empty string whatever the type.
        If v Is Nothing Then Return ""
        Select Case soort
            Case Lijsten.WeergaveSoort.Getal, Lijsten.WeergaveSoort.Bedrag
                ' Up to six decimals, rounded, with no grouping: 1234.5 gives "1234.5" and
                ' 0.1234567 gives "0.123457".
                Return Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture).ToString("0.######", Globalization.CultureInfo.InvariantCulture)
            Case Lijsten.WeergaveSoort.Datum
                ' Values that are not Date are converted as they are.
                Return If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
            Case Lijsten.WeergaveSoort.DatumTijd
                Return If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd'T'HH:mm:ss", Globalization.CultureInfo.InvariantCulture), Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
            Case Lijsten.WeergaveSoort.JaNee
                Return If(Convert.ToBoolean(v, Globalization.CultureInfo.InvariantCulture), "true", "false")
            Case Else
                Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
        End Select
    End Function

    ''' <summary>Een puntkomma‑veld, zoals Excel (nl‑BE) het begrijpt.</summary>
    Private Function Csv(t As String) As String
        t = If(t, "")
        ' A field is quoted only when it holds a semicolon, a quote or a line break, and inner
        ' quotes are doubled, so ab"c;d becomes "ab""c;d".
        If t.Contains(";"c) OrElse t.Contains(""""c) OrElse t.Contains(vbLf) OrElse t.Contains(vbCr) Then
            Return """" & t.Replace("""", """""") & """"
        End If
        Return t
    End Function

End Module
