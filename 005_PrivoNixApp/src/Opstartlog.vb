''' <summary>Houdt bij bij welke stap het opstarten blijft hangen: elke stap van
''' <c>App.axaml.vb</c> (configuratie → database → venster) wordt naar
''' <c>%AppData%\PrivoNix\opstart.log</c> geschreven, met de tijd sinds het proces
''' startte. De laatste regel van een mislukte opstart vertelt waar het hapert —
''' op de opgestarte PC, waar geen debugger bij is.</summary>
Public NotInheritable Class Opstartlog
    ''' <summary>
    ''' Guarded by SyncLock because steps may be added from different threads.
    ''' </summary>
    Private Shared ReadOnly Punten As New List(Of String)
    Private Shared _geschreven As Boolean

    Private Sub New()
    End Sub

    Private Shared Function Sinds() As Double
        Try
            ' StartTime can throw for the current process. In that case the step gets 0 ms.
            Return (Date.Now - Process.GetCurrentProcess().StartTime).TotalMilliseconds
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>Zet een stap in het logboek.</summary>
    Public Shared Sub Punt(naam As String)
        ' Once Klaar has run, later steps are ignored.
        If _geschreven Then Return
        SyncLock Punten
            ' Rounded to whole milliseconds, e.g. "database 1234".
            Punten.Add($"{naam} {Sinds():0}")
        End SyncLock
    End Sub

    ''' <summary>Schrijft de logregel weg — bij voorkeur voordat het hoofdvenster verschijnt.</summary>
    Public Shared Sub Klaar(databank As String)
        If _geschreven Then Return
        Punt("klaar")
        ' This is set before writing, so a failed write is not retried and a second Klaar does
        ' nothing.
        _geschreven = True
        Try
            Dim map = IO.Path.Combine(Environment.GetFolderPath(
                Environment.SpecialFolder.ApplicationData), "PrivoNix")
            IO.Directory.CreateDirectory(map)
            Dim pad = IO.Path.Combine(map, "opstart.log")
            Dim regel As String
            SyncLock Punten
                regel = $"{Date.Now:yyyy-MM-dd HH:mm:ss}  {databank}  versie {Updates.Versie()}  " &
                        String.Join(" · ", Punten)
            End SyncLock
            Dim regels = If(IO.File.Exists(pad),
                IO.File.ReadAllLines(pad).ToList(), New List(Of String)())
            regels.Add(regel)
            ' Only the newest 200 lines are kept. With 201 lines, the oldest one is skipped.
            If regels.Count > 200 Then regels = regels.Skip(regels.Count - 200).ToList()
            IO.File.WriteAllLines(pad, regels)
        Catch
        End Try
    End Sub

End Class
