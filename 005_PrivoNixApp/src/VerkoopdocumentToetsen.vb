Imports System.Runtime.CompilerServices
Imports Avalonia.Input

''' <summary>De sneltoetsen op de lijnen van een verkoopdocument.</summary>
Public Module VerkoopdocumentToetsen

    ''' <summary>Ctrl+C: de gekozen lijnen kopiëren.</summary>
    <Extension>
    Public Function IsCopy(e As KeyEventArgs) As Boolean
        Return VensterToetsen.IsKeyWithModifiers(e, Key.C, KeyModifiers.Control)
    End Function

    ''' <summary>Ctrl+D: de gekozen lijnen dupliceren.</summary>
    <Extension>
    Public Function IsDuplicate(e As KeyEventArgs) As Boolean
        Return VensterToetsen.IsKeyWithModifiers(e, Key.D, KeyModifiers.Control)
    End Function

    ''' <summary>Ctrl+Enter: de gekozen lijn openen.</summary>
    <Extension>
    Public Function IsCtrlEnter(e As KeyEventArgs) As Boolean
        Return VensterToetsen.IsKeyWithModifiers(e, Key.Enter, KeyModifiers.Control)
    End Function

    ''' <summary>PageDown zonder modifiers: een lijn toevoegen.</summary>
    <Extension>
    Public Function IsPageDown(e As KeyEventArgs) As Boolean
        Return VensterToetsen.IsKeyWithModifiers(e, Key.PageDown, KeyModifiers.None)
    End Function

End Module
