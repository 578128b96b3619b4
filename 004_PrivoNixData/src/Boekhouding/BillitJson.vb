Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.Encodings.Web
Imports System.Text.Json

Namespace Boekhouding
''' <summary>
''' Hulpfuncties rond <see cref="System.Text.Json"/> voor de Billit-serialisatie: 
''' veilig lezen uit een <see cref="JsonElement"/> (hoofdletterongevoelig) en 
''' schrijven naar een <see cref="Utf8JsonWriter"/> met de Billit-conventies 
''' (<c>Nothing</c> als <c>null</c>, vast bedragformaat, ...).
''' </summary>
Friend Module BillitJson

#Region "Lezen"

    ''' <summary>
    ''' Geeft het veld <paramref name="naam"/> uit het JSON-object, hoofdletterongevoelig. 
    ''' Geeft een ontbrekend <see cref="JsonValueKind.Undefined"/>-element terug als het veld ontbreekt 
    ''' of als <paramref name="e"/> geen object is.
    ''' </summary>
    Friend Function Veld(e As JsonElement, naam As String) As JsonElement
        ' TryGetProperty throws on anything but an object, so check first. Nothing here is the
        ' default JsonElement with ValueKind Undefined, which every caller treats as absent.
        If e.ValueKind <> JsonValueKind.Object Then Return Nothing

        Dim directe As JsonElement
        ' Exact match first. The case-insensitive scan below only runs when it fails.
        If e.TryGetProperty(naam, directe) Then Return directe

        ' Anders hoofdletters negeren (bv. "totalExcl" vs "TotalExcl").
        For Each eigenschap As JsonProperty In e.EnumerateObject
            ' When several names differ only in case, the first one in document order wins.
            If String.Equals(eigenschap.Name, naam, StringComparison.OrdinalIgnoreCase) Then Return eigenschap.Value
        Next

        Return Nothing
    End Function

    ''' <summary>Het veld als tekst, of <c>Nothing</c> als het ontbreekt of <c>null</c> is.</summary>
    Friend Function Tekst(e As JsonElement, naam As String) As String
        Dim v = Veld(e, naam)
        Select Case v.ValueKind
            Case JsonValueKind.String : Return v.GetString()
            ' Raw JSON text keeps the number as sent, so 1.50 stays "1.50" and a numeric ID reads
            ' as "12345".
            Case JsonValueKind.Number : Return v.GetRawText()
            ' Booleans come back in VB casing, not as JSON's "true"/"false".
            Case JsonValueKind.True : Return "True"
            Case JsonValueKind.False : Return "False"
            ' Null, objects, arrays and absent fields all give Nothing.
            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Het veld als bedrag, of <c>Nothing</c> als het ontbreekt of geen nummer/numerieke tekst is.
    ''' </summary>
    Friend Function Getal(e As JsonElement, naam As String) As Decimal?
        Dim v = Veld(e, naam)
        Dim d As Decimal

        If v.ValueKind = JsonValueKind.Number Then
            If v.TryGetDecimal(d) Then Return d
            Dim f As Double
            ' The bound stays under Decimal's maximum of about 7.92E+28, so CDec cannot overflow.
            ' A value like 1e30 therefore gives Nothing.
            If v.TryGetDouble(f) AndAlso Math.Abs(f) < 7.9E+28 Then Return CDec(f)
            Return Nothing
        End If

        ' Numeric text is accepted with a point as decimal separator. "12.5" and "1e3" parse,
        ' while "12,5" and "1,000" give Nothing because Float allows no thousands separators.
        If v.ValueKind = JsonValueKind.String AndAlso Decimal.TryParse(
           v.GetString(), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then
            Return d
        End If

        Return Nothing
    End Function

    ''' <summary>Het veld als geheel getal, of <c>Nothing</c>.</summary>
    Friend Function Geheel(e As JsonElement, naam As String) As Integer?
        Dim b = Getal(e, naam)
        ' Fractions and values outside Integer give Nothing rather than being rounded or clipped.
        ' For example, 3.0 gives 3 and 3.5 gives Nothing, while the text "42" gives 42.
        If b.HasValue AndAlso b.Value = Decimal.Truncate(b.Value) AndAlso
           b.Value >= Integer.MinValue AndAlso b.Value <= Integer.MaxValue Then
            Return CInt(b.Value)
        End If
        Return Nothing
    End Function

    ''' <summary>Het veld als datum/tijd (interpreteert de tijdzone-informatie), of <c>Nothing</c>.</summary>
    Friend Function Datum(e As JsonElement, naam As String) As Date?
        Dim t = Tekst(e, naam)
        Dim d As Date
        ' With RoundtripKind, a "Z" suffix gives Kind Utc and no zone gives Unspecified. An
        ' explicit offset is converted to local time.
        If t IsNot Nothing AndAlso Date.TryParse(t, CultureInfo.InvariantCulture,
                       DateTimeStyles.RoundtripKind, d) Then
            Return d
        End If
        Return Nothing
    End Function

#End Region

#Region "Schrijven"

    ''' <summary>
    ''' Zet een bedrag om naar tekst met punt als decimaalteken (invariante cultuur), 
    ''' met minstens één decimaal (bv. "1.0" i.p.v. "1").
    ''' </summary>
    Friend Function DecimaalTekst(d As Decimal) As String
        ' Decimal keeps its scale and never uses exponent notation, so only whole values lack a
        ' point. For example, 1.50D gives "1.50", 0D ends as "0.0" and -3D as "-3.0".
        Dim s = d.ToString(CultureInfo.InvariantCulture)
        ' Een geheel getal geeft "1" i.p.v. "1.0": voeg dan ".0" toe.
        If Not s.Contains("."c) Then s &= ".0"
        Return s
    End Function

    ''' <summary>
    ''' Bouwt een JSON-document via <paramref name="schrijf"/> 
    ''' (UTF-8, zonder extra escaping van HTML-tekens).
    ''' </summary>
    Friend Function MaakJson(schrijf As Action(Of Utf8JsonWriter), ingesprongen As Boolean) As String
        Using doc As New MemoryStream()
            ' Relaxed escaping leaves characters such as é, & and < unescaped in the output.
            ' Quotes and control characters are still escaped.
            Using writer As New Utf8JsonWriter(doc,
                                               New JsonWriterOptions With {
                                                   .Indented = ingesprongen,
                                                   .Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping})
                schrijf(writer)
            End Using
            ' This runs after the inner Using because disposing the writer flushes its buffered
            ' output into the stream, and ToArray would otherwise miss it.
            Return Encoding.UTF8.GetString(doc.ToArray())
        End Using
    End Function

    ''' <summary><c>null</c> schrijven als de waarde <c>Nothing</c> is.</summary>
    Friend Sub SchrijfTekst(w As Utf8JsonWriter, naam As String, waarde As String)
        If waarde Is Nothing Then
            w.WriteNull(naam)
        Else
            w.WriteString(naam, waarde)
        End If
    End Sub

    ''' <summary>Een bedrag als JSON-nummer schrijven, of <c>null</c> bij <c>Nothing</c>.</summary>
    Friend Sub SchrijfBedrag(w As Utf8JsonWriter, naam As String, waarde As Decimal?)
        ' The name is written separately because the raw value below is written without a name.
        w.WritePropertyName(naam)
        If waarde.HasValue Then
            ' Raw text keeps the ".0" of whole amounts and any trailing zeros. Input validation
            ' rejects text that is not a JSON value.
            w.WriteRawValue(DecimaalTekst(waarde.Value), skipInputValidation:=False)
        Else
            w.WriteNullValue()
        End If
    End Sub

    ''' <summary>Een geheel getal als JSON-nummer schrijven, of <c>null</c> bij <c>Nothing</c>.</summary>
    Friend Sub SchrijfGeheel(w As Utf8JsonWriter, naam As String, waarde As Integer?)
        If waarde.HasValue Then
            w.WriteNumber(naam, waarde.Value)
        Else
            w.WriteNull(naam)
        End If
    End Sub

    ''' <summary>
    ''' Schrijft het veld alleen als <paramref name="waarde"/> niet <c>Nothing</c> is; 
    ''' anders wordt het veld weggelaten.
    ''' </summary>
    Friend Sub SchrijfTekstAlsIngevuld(w As Utf8JsonWriter, naam As String, waarde As String)
        ' An empty string is still written. Only Nothing leaves the field out.
        If waarde IsNot Nothing Then w.WriteString(naam, waarde)
    End Sub

#End Region

End Module
End Namespace
