Imports PrivoNix.Eigen

''' <summary>
''' Hulpfuncties voor eigen tabellen aan de UI-zijde: tekstweergave, rechten,
''' zoektekst. De beschrijvingsklassen leven in PrivoNix.Eigen.
''' </summary>
Public Module EigenTabelTekst

    Public Function Toon(v As EigenVeld, r As EigenRij) As String
        Return EigenRegels.Toon(v, r)
    End Function

    Public Function MagWijzigen(diensten As Diensten, t As EigenTabel) As Boolean
        ' Without a signed-in user nothing may be edited; tables marked EnkelBeheerders also need
        ' an administrator.
        If diensten.Gebruiker Is Nothing Then Return False
        If t.EnkelBeheerders AndAlso Not diensten.Gebruiker.IsAdministrator Then Return False
        Return True
    End Function

    Public Function Zoektekst(t As EigenTabel, r As EigenRij) As String
        ' Lower-cased with invariant culture, so search terms must be lowered the same way; a null
        ' name joins as empty.
        Return String.Join(" ", {r.RelatieNaam, r.ProjectNaam}.Concat(t.Velden.Select(Function(v) Toon(v, r)))).ToLowerInvariant()
    End Function

End Module
