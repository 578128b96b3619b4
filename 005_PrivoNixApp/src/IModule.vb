' Describes a module by its key, group, title, icon, order and menu id. It decides its own
' visibility and builds its Avalonia control from the given Diensten.
Imports Avalonia.Controls

Public Interface IModule
    ReadOnly Property Sleutel As String
    ReadOnly Property Groep As String
    ReadOnly Property Titel As String
    ReadOnly Property Icoon As String
    ReadOnly Property Volgorde As Integer
    ReadOnly Property MenuId As Integer
    Function Zichtbaar(diensten As Diensten) As Boolean
    Function MaakScherm(diensten As Diensten) As Control
End Interface
