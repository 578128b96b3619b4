Imports PrivoNix.Data.Routes

''' <summary>The distances: how OpenRouteService's refusals are told to the user.</summary>
Public Class Part004AfstandenTests

    <Fact>
    Public Sub Een403MetQuotaIsDeDaglimietEenAndere403DeSleutel()
        ' Uitleg gets the HTTP status and the response body; the two 403 bodies differ only in
        ' their error text.
        Dim quota = OpenRouteService.Uitleg(403, "{""error"":""Quota exceeded""}")
        Dim sleutel = OpenRouteService.Uitleg(403, "{""error"":""Access to this API has been disallowed""}")
        Assert.Contains("maximum", quota)
        Assert.DoesNotContain("weigert de sleutel", quota)
        Assert.Contains("weigert de sleutel", sleutel)
        Assert.Contains("Access to this API has been disallowed", sleutel)
        ' A 429 with an empty body gets exactly the same message as the quota 403.
        Assert.Equal(quota, OpenRouteService.Uitleg(429, ""))
    End Sub

End Class
