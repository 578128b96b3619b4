Namespace Dossiers

    Friend Module DynamicParametersOok

        ''' <summary>Voert de actie uit op de parameters en geeft ze terug, zodat een extra parameter in dezelfde uitdrukking kan.</summary>
        <System.Runtime.CompilerServices.Extension>
        Friend Function Also(p As Dapper.DynamicParameters, actie As Action(Of Dapper.DynamicParameters)) As Dapper.DynamicParameters
            actie(p)
            Return p
        End Function

    End Module

End Namespace
