''' <summary>
''' Markeert een view die z'n data async laadt.
''' </summary>
Public Interface ILaadbaar
    ''' <summary>
    ''' Completes once the data is loaded; await it before reading that data.
    ''' </summary>
    ReadOnly Property Geladen As Task
End Interface
