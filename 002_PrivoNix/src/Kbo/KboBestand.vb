Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Kbo
    ''' <summary>
    ''' Een KBO-databestand: de volledige ('Full') extract of een
    ''' ('Update') incrementele snapshot.
    ''' </summary>
    Public Class KboBestand

        ' ReSharper disable InconsistentNaming
        Public Property Naam As String = ""
        Public Property Url As String = ""
        Public Property Extract As Integer
        Public Property Datum As Date?
        Public Property IsVolledig As Boolean
        Public Property IsUpdate As Boolean

        ''' <summary>
        ''' Leidt het extractnummer, de datum en het type (full of update) af uit
        ''' de bestandsnaam (bv. 1319_2025_06_18_Full).
        ''' </summary>
        Public Shared Function VanNaam(naam As String, url As String) As KboBestand
            Dim bestand As New KboBestand With {.Naam = naam, .Url = url}
            ' The pattern may sit anywhere in the name, e.g. "x_1319_2025_06_18_full.zip"; Full or
            ' Update is matched case-insensitively.
            Dim treffer = Regex.Match(naam, "(\d{3,5})_(\d{4})_(\d{2})_(\d{2})_(Full|Update)", RegexOptions.IgnoreCase)
            ' Without a match only Naam and Url are set: Extract stays 0, Datum Nothing and both
            ' flags False.
            If treffer.Success Then
                ' At most five digits, so the value always fits an Integer.
                bestand.Extract = CInt(treffer.Groups(1).Value)
                Dim d As Date
                ' An impossible date such as 2025_02_30 leaves Datum Nothing while the other
                ' fields are still filled.
                If Date.TryParseExact(treffer.Groups(2).Value & treffer.Groups(3).Value & treffer.Groups(4).Value,
                        "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then bestand.Datum = d
                bestand.IsVolledig = treffer.Groups(5).Value.Equals("Full", StringComparison.OrdinalIgnoreCase)
                bestand.IsUpdate = Not bestand.IsVolledig
            End If
            Return bestand
        End Function
        ' ReSharper restore InconsistentNaming
    End Class
End Namespace
