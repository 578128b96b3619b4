Namespace Boekhouding

    ''' <summary>
    ''' Houdt de laatste Octopus-boeknummers bij per boekjaar en dagboek. Per te boeken stuk
    ''' geeft <see cref="VolgendeAsync"/> het volgende nummer.
    ''' </summary>
    Public Class OctopusNummering

        Private ReadOnly _laatste As New Dictionary(Of (Boekjaar As Integer, Dagboek As String), Integer)

        Public Sub Booked(boekjaarId As Integer, dagboek As String, nummer As Integer)
            ' Trimmed and upper-cased, with Nothing read as empty, so " vk" and "VK" share one
            ' counter.
            _laatste((boekjaarId, If(dagboek, "").Trim().ToUpperInvariant())) = nummer
        End Sub

        Public Sub Vergeet(boekjaarId As Integer, dagboek As String)
            _laatste.Remove((boekjaarId, If(dagboek, "").Trim().ToUpperInvariant()))
        End Sub

        ''' <summary><paramref name="laatsteInOctopus"/> levert het laatste boeknummer in Octopus
        ''' wanneer het voor dit dagboek nog niet bekend is.</summary>
        Public Async Function VolgendeAsync(boekjaarId As Integer, dagboek As String, laatsteInOctopus As Func(Of Task(Of Integer))) As Task(Of Integer)
            Dim sleutel = (boekjaarId, If(dagboek, "").Trim().ToUpperInvariant())
            Dim laatste As Integer
            If Not _laatste.TryGetValue(sleutel, laatste) Then
                laatste = Await laatsteInOctopus()
                _laatste(sleutel) = laatste
            End If
            ' The number handed out is not stored here: unless Booked records it, the next call
            ' repeats it. E.g. Octopus at 41 gives 42 twice.
            Return laatste + 1
        End Function

    End Class

End Namespace
