' Registers the cash book as a module in the VERKOOP group; it appears only when the cash book is
' active and the user may read menu 98, and each call to MaakScherm builds a new KasboekView.
Imports Avalonia.Controls
Imports PrivoNix.Aanmelding

Public Class KasboekModule
    Implements IModule

    Public Const Menu As Integer = 98

    Public ReadOnly Property Sleutel As String = "Kasboek" Implements IModule.Sleutel
    Public ReadOnly Property Groep As String = "VERKOOP" Implements IModule.Groep
    Public ReadOnly Property Titel As String = "Kasboek" Implements IModule.Titel
    Public ReadOnly Property Icoon As String = "kas" Implements IModule.Icoon
    Public ReadOnly Property Volgorde As Integer = 19 Implements IModule.Volgorde
    Public ReadOnly Property MenuId As Integer = Menu Implements IModule.MenuId

    ''' <summary>
    ''' Both checks must pass: an active cash book without read access, or read access without an
    ''' active cash book, keeps the module hidden.
    ''' </summary>
    Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
        Return diensten.KasboekActief AndAlso diensten.Mag(MenuId, Toegang.Lezen)
    End Function

    Public Function MaakScherm(diensten As Diensten) As Control Implements IModule.MaakScherm
        Return New KasboekView(diensten)
    End Function

End Class
