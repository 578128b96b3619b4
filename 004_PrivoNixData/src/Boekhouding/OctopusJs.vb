' Reads values out of JSON payloads for the bookkeeping code, tolerating differences in
' property-name casing and numbers or booleans sent as strings. Every typed reader goes through
' Eig, which yields a default JsonElement with ValueKind Undefined when the input is not an object
' or the name is absent. The readers then turn that Undefined value, and any other unexpected
' kind, into a neutral result: empty text, 0, False or Nothing.
Option Strict On

Imports System.Text.Json

Namespace Boekhouding

    ''' <summary>
    ''' Kleine JsonElement-hulpjes voor het lezen van Octopus JsonData.
    ''' Deze helpers normaliseren op property-naam
    ''' (Octopus stuurt niet alles in dezelfde casing).
    ''' </summary>
    Friend Module OctopusJs

        ''' <summary>Eigenschap opzoeken op naam, ongeacht hoofdlettergebruik.</summary>
        Public Function Eig(e As JsonElement, naam As String) As JsonElement
            ' Returning Nothing from a function typed JsonElement gives the default JsonElement,
            ' whose ValueKind is Undefined; the other helpers treat that as the marker for a
            ' missing field.
            If e.ValueKind <> JsonValueKind.Object Then Return Nothing
            Dim v As JsonElement
            ' The exact-case lookup is tried first, and only when it fails does the loop scan; if
            ' several properties differ only in casing, the first one matching ignoring case wins.
            If e.TryGetProperty(naam, v) Then Return v
            For Each p In e.EnumerateObject()
                If String.Equals(p.Name, naam, StringComparison.OrdinalIgnoreCase) Then Return p.Value
            Next
            Return Nothing
        End Function

        ''' <summary>Kinderen van een JSON-array als enumerable (leeg bij andere types).</summary>
        Public Function Lijst(e As JsonElement) As IEnumerable(Of JsonElement)
            If e.ValueKind <> JsonValueKind.Array Then Return Enumerable.Empty(Of JsonElement)()
            Return e.EnumerateArray()
        End Function

        ''' <summary>String-inhoud van een element (string -> tekst, null -> "", andere waarde -> ruwe JSON).</summary>
        Public Function AlsTekst(v As JsonElement) As String
            Select Case v.ValueKind
                Case JsonValueKind.String : Return v.GetString()
                Case JsonValueKind.Null, JsonValueKind.Undefined : Return ""
                ' Numbers, booleans, objects and arrays come back as their JSON text, so a number
                ' 12.50 yields "12.50" and true yields "true".
                Case Else : Return v.GetRawText()
            End Select
        End Function

        ''' <summary>String-eigenschap, null-veilig.</summary>
        Public Function Tekst(e As JsonElement, naam As String) As String
            Return AlsTekst(Eig(e, naam))
        End Function

        ''' <summary>Getal-eigenschap (Octopus stuurt numeriek soms als string), null-veilig.</summary>
        Public Function Getal(e As JsonElement, naam As String) As Integer
            Dim v = Eig(e, naam)
            Dim n As Integer
            ' TryGetInt32 fails for fractions or values outside Int32, such as 1.5 or 3000000000,
            ' which then fall through to 0.
            If v.ValueKind = JsonValueKind.Number AndAlso v.TryGetInt32(n) Then Return n
            ' Invariant culture with NumberStyles.Integer accepts " -42 " as -42 but rejects
            ' "1,000", which returns 0.
            If v.ValueKind = JsonValueKind.String AndAlso Integer.TryParse(v.GetString(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, n) Then Return n
            Return 0
        End Function

        ''' <summary>Decimaal-eigenschap, null-veilig.</summary>
        Public Function Dec(e As JsonElement, naam As String) As Decimal
            Dim v = Eig(e, naam)
            Dim d As Decimal
            If v.ValueKind = JsonValueKind.Number AndAlso v.TryGetDecimal(d) Then Return d
            ' NumberStyles.Number allows a thousands separator and a point as decimal, so the
            ' string "1,234.56" parses to 1234.56.
            If v.ValueKind = JsonValueKind.String AndAlso Decimal.TryParse(v.GetString(), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, d) Then Return d
            Return 0
        End Function

        ''' <summary>Boolean-eigenschap, null-veilig.</summary>
        Public Function Bool(e As JsonElement, naam As String) As Boolean
            Dim v = Eig(e, naam)
            ' Only a JSON true or the string "true" in any casing count; 1, "1" or "yes" all give
            ' False.
            Return v.ValueKind = JsonValueKind.True OrElse
                   (v.ValueKind = JsonValueKind.String AndAlso String.Equals(v.GetString(), "true", StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>ISO 8601 datum-eigenschap, null-veilig.</summary>
        Public Function Datum(e As JsonElement, naam As String) As DateTime?
            Dim v = Eig(e, naam)
            If v.ValueKind <> JsonValueKind.String Then Return Nothing
            Dim d As DateTime
            ' RoundtripKind keeps the zone information, so text ending in Z gives Kind Utc and
            ' text without a zone stays Unspecified; unparseable text returns Nothing.
            If [DateTime].TryParse(v.GetString(), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind, d) Then Return d
            Return Nothing
        End Function

    End Module

End Namespace
