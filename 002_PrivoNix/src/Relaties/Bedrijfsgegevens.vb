' Plain data record for company details, with a validity flag that defaults to False plus text
' fields, including an error text and a source, that all start as empty strings.
Namespace Relaties
    Public Class Bedrijfsgegevens
        Public Property Btw As String = ""

        Public Property Landcode As String = ""

        Public Property Geldig As Boolean

        Public Property Naam As String = ""

        Public Property Rechtsvorm As String = ""

        Public Property Straat As String = ""

        Public Property Postcode As String = ""

        Public Property Gemeente As String = ""

        Public Property Fout As String = ""

        Public Property Bron As String = ""
    End Class
End Namespace
