Namespace Afdrukken

    ''' <summary>
    ''' Geeft de waarden van een databankrij (kolomnaam → waarde) als tekst voor de mailvelden,
    ''' bedragen in de opmaak van de documenttaal.
    ''' </summary>
    Public Class DictionaryFormatter

        Public Property Values As IDictionary(Of String, Object)

        Public Property LanguageId As Integer

        ''' <summary>De waarde als getrimde tekst; "" als de kolom ontbreekt of NULL is.</summary>
        Public Function GetText(key As String) As String
            Dim v As Object = Nothing
            If Values Is Nothing OrElse Not Values.TryGetValue(key, v) OrElse v Is Nothing OrElse TypeOf v Is DBNull Then Return ""
            Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture).Trim()
        End Function

        ''' <summary>Het bedrag zoals in de andere mailvelden: "€ 1.234,50" in het Nederlands.</summary>
        Public Function GetAmount(key As String) As String
            Dim v As Object = Nothing
            Dim bedrag As Double = 0
            If Values IsNot Nothing AndAlso Values.TryGetValue(key, v) AndAlso v IsNot Nothing AndAlso Not TypeOf v Is DBNull Then bedrag = Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture)
            Return bedrag.ToString("€ #,0.00", PrivoNix.Documenten.Documenttaal.Cultuur(LanguageId))
        End Function

    End Class

End Namespace
