' Runs one import round over every active profile and sums the file and error counts into a
' one-line summary. Each profile is processed through MapAsync only after it claims a turn. When
' saving fails, MeldAsync records a task dated today for the profile's configured recipient. That
' task lists up to five failed rows and where the file now is. Both methods rely on shared
' services and do nothing when a needed service is missing.
Option Strict On
Option Explicit On

Imports System.Text.Json
Imports PrivoNix.Documenten
Imports PrivoNix.Eigen
Imports PrivoNix.Functies
Imports PrivoNix.Importeren
Imports PrivoNix.Relaties
Imports PrivoNix.Taken
Imports Microsoft.Data.SqlClient

Namespace Importeren

    Partial Public Class ImportUitvoerder

        ''' <summary>
        ''' Bij een bewaar-fout iets in het tijdlijn-register zetten — hoe de gebruiker
        ''' het probleem kan opzoeken zonder de imports-pagina open te houden.
        ''' </summary>
        Private Async Function MeldAsync(p As ImportProfiel, naam As String, pad As String, u As ImportUitkomst) As Task
            ' No task is made without a task service or a recipient, and any error while saving is
            ' swallowed so that reporting cannot interrupt the import.
            If _services.Taken Is Nothing OrElse p.MeldenAan.Trim = "" Then Exit Function
            Try
                ' Only rows whose action is MapFout are listed, capped at five, so the task text
                ' stays short.
                Dim fouten = u.Rijen.Where(Function(x) x.Actie = MapFout).Take(5).
                    Select(Function(x) $"Rij {x.Nummer}: {x.Melding}").ToList
                Await _services.Taken.BewaarAsync(New Taak With {
                    .Omschrijving = $"Import '{p.Naam}': {naam} lukte niet ({u.Samenvatting}).{vbCrLf}" &
                        $"Het bestand staat nu in {pad}.{vbCrLf}" &
                        If(fouten.Count > 0, String.Join(vbCrLf, fouten) & vbCrLf, "") &
                        "Zie Beheer › Imports › Logboek.",
                    .Medewerker1 = Kort(p.MeldenAan.Trim, 25),
                    .Datum = Date.Today,
                    .Einddatum = Date.Today})
            Catch
            End Try
        End Function

        ''' <summary>Eén ronde: verwerk bestanden met hun profielen wat uitstaat. Is
        ''' er niets gedaan, dan geeft het een lege tekst terug.</summary>
        Public Async Function RondeAsync() As Task(Of String)
            If _services.Profielen Is Nothing Then Return ""
            Dim profs = (Await _services.Profielen.ProfielenAsync).Where(Function(x) x.Actief).ToList
            Dim bestanden = 0, metFout = 0
            Dim meldingen As New List(Of String)
            For Each p In profs
                Dim beurt = Await _services.Profielen.BeurtOpeisenAsync(p.Id, p.ElkeMinuten)
                ' A profile whose turn claim returns False is skipped this round.
                If Not beurt Then Continue For
                Dim stand = Await MapAsync(p, 100)
                bestanden += stand.Bestanden
                metFout += stand.MetFout
                If stand.Melding <> "" Then meldingen.Add($"{p.Naam}: {stand.Melding}")
            Next
            ' An empty result means nothing happened. For example, 3 files with 1 failing gives
            ' "imports: 3 bestand(en), 1 met een fout". With 0 files, the messages follow without
            ' the dash.
            If bestanden = 0 AndAlso meldingen.Count = 0 Then Return ""
            Return "imports: " &
                If(bestanden > 0, $"{bestanden} bestand(en)" &
                    If(metFout > 0, $", {metFout} met een fout", ""), "") &
                If(meldingen.Count > 0,
                    If(bestanden > 0, " — ", "") & String.Join(" ", meldingen), "")
        End Function

    End Class
End Namespace
