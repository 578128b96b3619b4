Namespace Beheer
''' <summary>
''' Checks the whole database; fixing a finding and adding an index each return text.
''' </summary>
Public Interface IDatabaseControle

    ' Uitgebreide controle op de database
    Function ControleerAsync() As Task(Of DatabaseRapport)

    ' Verbetering uitvoeren
    Function OplossenAsync(c As DbControle) As Task(Of String)

    ' Een index aan het systeem toevoegen
    Function IndexMakenAsync(v As IndexVoorstel) As Task(Of String)

End Interface
End Namespace
