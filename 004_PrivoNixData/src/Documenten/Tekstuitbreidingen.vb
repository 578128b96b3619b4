Namespace Documenten

    ''' <summary>
    ''' Kort als uitbreiding op String (tekst.Kort(n)), met de werking van RelatieHulp.Kort: Nothing
    ''' wordt leeg, de tekst wordt getrimd en op n tekens afgekapt.
    ''' </summary>
    Friend Module Tekstuitbreidingen

        <Runtime.CompilerServices.Extension>
        Public Function Kort(s As String, lengte As Integer) As String
            Return Relaties.RelatieHulp.Kort(s, lengte)
        End Function

    End Module

End Namespace
