' Runs a print job in a separate helper program: the job is written as JSON to a uniquely named
' temporary file, the helper gets that file's path, its standard output is parsed as the result,
' and the file is always removed afterwards.
Imports System.IO
Imports System.Text.Json

Partial Public Class CrystalAfdrukken
    Implements IAfdrukken

    ''' <summary>De uitvoerder voert de opdracht uit; de afdrukmodule maakt de opdracht klaar</summary>
    Private Async Function VoerUitAsync(o As CrystalOpdracht) As Task(Of CrystalResultaat)
        Dim resultaat As CrystalResultaat

        ' Opdracht klaarmaken
        Directory.CreateDirectory(Path.GetDirectoryName(o.Pdf))
        Dim bestand = Path.Combine(Path.GetTempPath, "PrivoNix", $"opdracht-{Guid.NewGuid:N}.json")
        File.WriteAllText(bestand, JsonSerializer.Serialize(o))

        Try
            ' Uitvoerder aanroepen
            ' Buiten Windows start een .NET Framework-exe onder mono.
            Dim start = New ProcessStartInfo(If(OperatingSystem.IsWindows(), _hulpprogramma, "mono")) With {.RedirectStandardOutput = True, .RedirectStandardError = True, .UseShellExecute = False, .CreateNoWindow = True}
            ' Outside Windows, mono is the executable, so the helper path goes first and the job
            ' file second.
            If Not OperatingSystem.IsWindows() Then start.ArgumentList.Add(_hulpprogramma)
            start.ArgumentList.Add(bestand)
            Using proces = Process.Start(start)
                ' Both streams are read at once, before waiting for exit, so a full output or
                ' error pipe cannot stall the helper.
                Dim uitvoerTaak = proces.StandardOutput.ReadToEndAsync()
                Dim foutTaak = proces.StandardError.ReadToEndAsync()
                Dim uitvoer = Await uitvoerTaak
                Dim fout = Await foutTaak
                Await proces.WaitForExitAsync()

                ' Empty output gives a failure result holding the error text.
                If String.IsNullOrWhiteSpace(uitvoer) Then
                    resultaat = New CrystalResultaat With {.Fout = $"Het afdrukprogramma gaf geen antwoord. {fout}"}
                Else
                    resultaat = JsonSerializer.Deserialize(Of CrystalResultaat)(uitvoer)
                End If
            End Using

            ' Opruimen
        Finally
            ' Runs even if starting or reading throws.
            If File.Exists(bestand) Then File.Delete(bestand)
        End Try

        Return resultaat
    End Function

End Class
