' Contract for import profiles. Saving returns the stored profile, BeurtOpeisenAsync reports as a
' Boolean whether a turn of some minutes was claimed, and the log is written one row at a time and
' read back per profile.
Namespace Importeren

''' <summary>Importprofielen en hun logboek.</summary>
Public Interface IImportprofielen

    Function ProfielenAsync() As Task(Of List(Of ImportProfiel))

    Function BewaarAsync(p As ImportProfiel) As Task(Of ImportProfiel)

    Function VerwijderAsync(id As Integer) As Task

    Function BeurtOpeisenAsync(id As Integer, minuten As Integer) As Task(Of Boolean)

    Function LogAsync(r As ImportLogRegel) As Task

    Function LogboekAsync(profielId As Integer, Optional maximum As Integer = 300) As Task(Of List(Of ImportLogRegel))

End Interface

End Namespace
