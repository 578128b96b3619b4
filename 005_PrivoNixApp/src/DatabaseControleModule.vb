''' <summary>
''' Describes a database-maintenance screen in the "BEHEER" group that only administrators see, and
''' builds that screen on request from the shared services object.
''' </summary>
Public Class DatabaseControleModule
  Implements IModule

  Public ReadOnly Property Sleutel As String Implements IModule.Sleutel
    Get
      Return "Database"
    End Get
  End Property

  Public ReadOnly Property Groep As String Implements IModule.Groep
    Get
      Return "BEHEER"
    End Get
  End Property

  Public ReadOnly Property Titel As String Implements IModule.Titel
    Get
      Return "Database-onderhoud"
    End Get
  End Property

  Public ReadOnly Property Icoon As String Implements IModule.Icoon
    Get
      Return "database"
    End Get
  End Property

  Public ReadOnly Property Volgorde As Integer Implements IModule.Volgorde
    Get
      Return 80
    End Get
  End Property

  Public ReadOnly Property MenuId As Integer Implements IModule.MenuId
    Get
      Return 0
    End Get
  End Property

  Public Function Zichtbaar(diensten As Diensten) As Boolean Implements IModule.Zichtbaar
    ' AndAlso short-circuits, so when no user is set the result is False and IsAdministrator is
    ' never read on Nothing.
    Return diensten.Gebruiker IsNot Nothing AndAlso diensten.Gebruiker.IsAdministrator
  End Function

  Public Function MaakScherm(diensten As Diensten) As Avalonia.Controls.Control Implements IModule.MaakScherm
    ' Every call returns a fresh view bound to the given services, and no instance is kept in this
    ' module.
    Return New DatabaseControleView(diensten)
  End Function
End Class
