''' <summary>Wat klaar is op een achtergrondtaak, komt op de UI-thread terecht.</summary>
Public Module Klaarkomen

    ''' <summary>Voert de handeling uit op de UI-thread, na het werk dat daar al wacht.</summary>
    Public Sub Opgebeld(handeling As Action)
        Avalonia.Threading.Dispatcher.UIThread.Post(handeling)
    End Sub

End Module
