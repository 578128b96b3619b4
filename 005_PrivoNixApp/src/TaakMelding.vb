' Sends chat notifications about a task. Ontvangers collects recipient user ids from the task,
' Kort shortens names for matching, and VerwittigAsync sends each recipient one private message.
Imports PrivoNix.Chat
Imports PrivoNix.Taken

''' <summary>
''' Ontvangers + Kort zijn pure logica.
''' VerwittigAsync doet het I/O via chatdienst.
''' </summary>
Public Module TaakMelding

    Public Function Ontvangers(t As Taak, gebruikers As IEnumerable(Of TaakGebruiker)) As HashSet(Of Integer)
        Dim s As New HashSet(Of Integer)
        ' Zero means no intern. The set merges duplicates, such as a user who is both intern and
        ' Medewerker1.
        If t.InternId <> 0 Then s.Add(t.InternId)
        For Each naam In {t.Medewerker1, t.Medewerker2}
            Dim v = If(naam, "").Trim()
            If v = "" Then Continue For
            ' Takes the first user whose shortened name or login equals the field, ignoring case.
            ' Names that match nobody are skipped.
            Dim u = gebruikers.FirstOrDefault(Function(x)
                                                  Return String.Equals(Kort(x.Naam), v, StringComparison.OrdinalIgnoreCase) OrElse
                                                         String.Equals(x.Login, v, StringComparison.OrdinalIgnoreCase)
                                              End Function)
            If u IsNot Nothing Then s.Add(u.Id)
        Next
        Return s
    End Function

    Public Function Kort(naam As String) As String
        Dim v = If(naam, "").Trim()
        ' A 30-character name keeps its first 25 characters and then loses any trailing spaces, so
        ' it can end up shorter than 25.
        Return If(v.Length <= 25, v, v.Substring(0, 25).Trim())
    End Function

    Public Async Function VerwittigAsync(d As Diensten, t As Taak, ontvangers As IEnumerable(Of Integer),
                                         Optional inleiding As String = "Nieuwe taak voor jou") As Task(Of Integer)
        ' Returns 0 and sends nothing when there is no chat service or no current user.
        If d.Chat Is Nothing OrElse d.Gebruiker Is Nothing Then Return 0
        Dim van = d.Gebruiker.Id
        Dim n = 0
        ' Leaves out the sender and id 0, so nobody notifies themselves.
        For Each id In ontvangers.Where(Function(x) x <> van AndAlso x <> 0).Distinct()
            Dim convId = Await d.Chat.PriveAsync(van, id)
            Dim tekst = $"📋 {inleiding}: {t.Titel}{If(t.Einddatum.HasValue, $" · tegen {t.Einddatum.Value:ddd d/MM}", "")}" &
                        If(t.ProjectId <> "", $" · project {t.ProjectId}{If(t.ProjectNaam <> "", " " & t.ProjectNaam, "")}",
                           If(t.Klant <> "", $" · {t.Klant}", "")) &
                        $"{vbLf}Ticket {t.Id} · je vindt het in de ERP bij Taken (en in TALTENIX bij Ticketten)."
            Await d.Chat.VerstuurAsync(convId, van, tekst, Nothing, Nothing)
            n += 1
        Next
        Return n
    End Function

End Module
