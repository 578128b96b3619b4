Namespace Beheer
''' <summary>
''' Vinkje's neighbour rule applies here too: Systeem is value 0 and so the default scope.
''' </summary>
Public Enum Optieopslag

    ' Waarde voor het hele systeem, alle gebruikers en bedrijven
    Systeem

    ' Waarde per bedrijf
    Bedrijf

    ' Waarde die enkel de gebruiker binnen het bedrijf aanbelangt
    Setting

    Databank = Systeem
    ErpDatabase = Setting
End Enum
End Namespace
