' Reads the route module's settings from the company settings and builds an OpenRouteService
' client from them. The stored key is passed through Bedrijfsgeheim.Ontsleutel before use.
' Automatic mode depends on that same key, so it is never on while no key is configured.
Imports PrivoNix.Beheer
Imports PrivoNix.Data
Imports PrivoNix.Data.Beheer

''' <summary>Instellingen voor de route-module (OpenRouteService).</summary>
Public NotInheritable Class RouteInstellingen
    Private Sub New()
    End Sub

    Public Const SleutelInstelling As String = "Extensies\Route\Sleutel"
    Public Const VertrekInstelling As String = "Extensies\Route\Vertrek"
    Public Const VanzelfInstelling As String = "Extensies\Route\Vanzelf"
    ''' <summary>Het adres van OpenRouteService (leeg = <see cref="Routes.OpenRouteService.StandaardUrl"/>).</summary>
    Public Const AdresInstelling As String = "Extensies\Route\Url"

    Public Shared Async Function DienstAsync(ByVal bi As IBedrijfsinstellingen) As Task(Of Routes.OpenRouteService)
        Dim s As String = Await bi.ErpWaardeAsync(SleutelInstelling)
        Return New Routes.OpenRouteService(Bedrijfsgeheim.Ontsleutel(s), Await bi.ErpWaardeAsync(AdresInstelling))
    End Function

    Public Shared Async Function HeeftSleutelAsync(ByVal bi As IBedrijfsinstellingen) As Task(Of Boolean)
        ' In Visual Basic, a Nothing string compares equal to "", so an unset key also counts as
        ' having no key.
        Return Bedrijfsgeheim.Ontsleutel(Await bi.ErpWaardeAsync(SleutelInstelling)) <> ""
    End Function

    Public Shared Async Function VanzelfAsync(ByVal bi As IBedrijfsinstellingen) As Task(Of Boolean)
        If Not Await HeeftSleutelAsync(bi) Then Return False

        Dim s As String = Await bi.ErpWaardeAsync(VanzelfInstelling)
        ' Only the exact text "0" turns automatic mode off, so an empty or unset value counts as
        ' on.
        Return s <> "0"
    End Function
End Class
