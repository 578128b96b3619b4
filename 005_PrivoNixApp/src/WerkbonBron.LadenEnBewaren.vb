Imports PrivoNix.Contract
Imports PrivoNix.Documenten
Imports PrivoNix.Gebruikers

Partial Public Class WerkbonBron : Inherits DocumentBron

    ''' <summary>
    ''' Haalt de keuzelijsten voor de werkbonnen op en, als er een gebruiker
    ''' aangemeld is, diens voorkeuren. Daarna de namen van de extra velden.
    ''' </summary>
    Public Overrides Async Function LaadLijstenAsync() As Task
        _lijsten = Await Diensten.Werkbonnen.KeuzelijstenAsync()

        ' Without a signed-in user, the previous preferences stay in place.
        If Diensten.Gebruiker IsNot Nothing Then
            _voorkeuren = Await Diensten.Gebruikers.VoorkeurenAsync(Diensten.Gebruiker.Id)
            Diensten.Voorkeuren = _voorkeuren
        End If

        Statussen = _lijsten.Statussen
        BtwCodes = _lijsten.BtwCodes

        Try
            _veldNamen = Await Diensten.Werkbonnen.ExtraVeldNamenAsync()
        Catch
            ' If the names cannot be fetched, three empty labels are used so the lists still
            ' load; a save with renamed fields overwrites them.
            _veldNamen = {"", "", ""}
        End Try
    End Function

    ''' <summary>
    ''' Haalt een werkbon op
    ''' </summary>
    Public Overrides Async Function HaalAsync(nummer As String) As Task(Of Verkoopdocument)
        Dim doc = Await Diensten.Werkbonnen.HaalAsync(nummer)

        ' Onthoud de volgnummers van de lijnen die geen uren zijn
        _lijnenBij = If(doc IsNot Nothing,
            doc.Lijnen.Where(Function(l) Not l.IsUren AndAlso l.Volgnr <> 0).Select(Function(l) l.Volgnr).ToList(),
            New List(Of Integer)())

        Return doc
    End Function
    ''' <summary>
    ''' Creert een nieuw werkbon en initializeert de relevante 
    ''' waarden op basis van de documentopties voor werkbonnen
    ''' </summary>
    Public Overrides Async Function NieuwAsync(relatieId As Integer) As Task(Of Verkoopdocument)

        ' Standaardwaarden vanuit de documentopties
        Dim wb = Await Diensten.Werkbonnen.NieuwAsync(relatieId)

        ' This is reset before the Nothing check, so line numbers from a previously fetched
        ' work order never carry over.
        _lijnenBij = New List(Of Integer)()
        If wb IsNot Nothing Then
            Dim factureren As Boolean = Documentopties.Lees(WerkbonOpties, "StandardInvoice")
            wb.StandaardFactureren = factureren
            wb.KmFactureren = factureren
            wb.NaarCloud = Documentopties.Lees(WerkbonOpties, "StandardFlSent")
            If wb.Opmerking2 = "" AndAlso Documentopties.Lees(WerkbonOpties, "CopyRemark") Then
                Try
                    ' A failed lookup leaves Opmerking2 empty and the new work order is still
                    ' returned.
                    wb.Opmerking2 = Await Diensten.Documentacties.VorigeWerkbonOpmerkingAsync("", relatieId)
                Catch
                End Try
            End If
        End If

        ' Vul datum, afspraak en werknemer in vanuit het vooraf gekozen tijdsblok
        If wb IsNot Nothing AndAlso Vooraf.HasValue Then
            With Vooraf.Value
                wb.Datum = .Datum
                wb.AfspraakVan = .Start
                wb.AfspraakTot = .Eind
                ' An employee id of 0 is skipped, and Contains keeps the id from being added
                ' twice.
                If .PersoneelId <> 0 AndAlso Not wb.Werknemers.Contains(.PersoneelId) Then wb.Werknemers.Add(.PersoneelId)
            End With

        End If

        Return wb
    End Function

    ''' <summary>
    ''' Bewaar de huidige werkbon
    ''' </summary>
    Public Overrides Async Function BewaarAsync(doc As Verkoopdocument) As Task(Of DocumentResultaat)
        ' This is read before the save, so the notice is sent only for a work order that had
        ' no number yet; the message takes the number from the result.
        Dim nieuw = doc.Nummer = ""
        Dim resultaat = Await Diensten.Werkbonnen.BewaarAsync(DirectCast(doc, Werkbon))

        ' Bewaar nieuwe veldnamen
        If resultaat.Fout = "" AndAlso _namenGewijzigd Then
            ' Wis spaties rond de nieuwe veldnamen
            Dim namen = (From v In _veldNaamVakken Select ((If(v.Text, "").Trim()))).ToArray()
            Await Diensten.Werkbonnen.BewaarExtraVeldNamenAsync(namen)
            _veldNamen = namen
            ' The flag is cleared only after the store call returns, so a failed name save is
            ' retried on the next save.
            _namenGewijzigd = False
        End If

        ' Meldingen Slack
        If nieuw AndAlso resultaat.Fout = "" Then
            Dim wb = DirectCast(doc, Werkbon)
            SlackMeldingen.Meld(Diensten, "WerkbonNieuw", $"Nieuwe werkbon {resultaat.Nummer} voor {wb.Naam}{If(wb.Gemeente <> "", ", " + wb.Gemeente, "")} op {wb.Datum:dd/MM/yyyy}" + If(wb.AfspraakVan.HasValue, $" om {wb.AfspraakVan.Value:hh\:mm}", "") & ".")
        End If

        Return resultaat
    End Function

End Class
