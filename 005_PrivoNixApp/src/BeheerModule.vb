''' <summary>Artikels en elementen (BeheerView): de beheerschermen en de boekhoudkoppeling.</summary>
Public Class BeheerModule
    Implements IModule

    Public ReadOnly Property Sleutel As String = "Beheer" Implements IModule.Sleutel
    Public ReadOnly Property Groep As String = "BEHEER" Implements IModule.Groep
    Public ReadOnly Property Titel As String = "Artikels en elementen" Implements IModule.Titel
    Public ReadOnly Property Icoon As String = "beheer" Implements IModule.Icoon
    Public ReadOnly Property Volgorde As Integer = 61 Implements IModule.Volgorde
    Public ReadOnly Property MenuId As Integer = 0 Implements IModule.MenuId

    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        ' Shown when the user may read the menu of at least one management definition, or failing
        ' that the accounting-link menu; with no definitions, Any gives False and only the second
        ' check decides.
        Return Erp.Beheer.BeheerDefinities.Alle.Any(Function(b) diensten.Mag(b.MenuId, Aanmelding.Toegang.Lezen)) OrElse
            diensten.Mag(Aanmelding.TaltenixMenu.Boekhoudkoppeling, Aanmelding.Toegang.Lezen)
    End Function

    Public Function MaakScherm(diensten As Diensten) As Avalonia.Controls.Control Implements IModule.MaakScherm
        ' Each call builds a new BeheerView around the given services, so no screen state is kept
        ' between calls.
        Return New BeheerView(diensten)
    End Function

End Class
