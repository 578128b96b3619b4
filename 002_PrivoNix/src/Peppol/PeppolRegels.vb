Namespace Peppol
''' <summary>Werkhoek voor de Peppol-status op een verkoop: de toestand, de tekst voor de gebruiker en de mogelijke
''' referenties van een ontvanger.</summary>
Public Module PeppolRegels

    ''' <summary>De toestand van een verkoop op Peppol. Terugwaarde is een <see cref="PeppolToestand"/></summary>
    ''' <param name="verstuurd">De waarde van het veld verstuurd</param>
    ''' <param name="peppolId">Het bestand dat aangemaakt werd bij het schrijven naar Peppol.</param>
    ''' <param name="status">De status opgehaald uit de read-bestanden, indien aanwezig.</param>
    Public Function Toestand(verstuurd As Boolean, peppolId As String, status As String) As PeppolToestand
        ' Null, letter case and surrounding spaces are ignored, so " Sent " and "SENT" both count
        ' as delivered.
        Dim s = (If(status, "")).Trim.ToLowerInvariant
        ' Error prefixes are tested first and override every other input. Only an exact "sent"
        ' means delivered.
        If s.StartsWith("send-error") OrElse s.StartsWith("error") OrElse s.StartsWith("invalid") Then Return PeppolToestand.Fout
        If s = "sent" Then Return PeppolToestand.Afgeleverd
        ' Any other non-empty status, a set flag or a non-blank file name means the sale is under
        ' way.
        If verstuurd OrElse (If(peppolId, "")).Trim <> "" OrElse s <> "" Then Return PeppolToestand.Onderweg
        Return PeppolToestand.Niet
    End Function

    ''' <summary>De tekst die voor de eindgebruiker zichtbaar is, bruikbaar in overzichtslijsten.</summary>
    ''' <param name="t">Status gedefineerd in <see cref="PeppolToestand"/></param>
    ''' <returns>Tekst voorstelling</returns>
    Public Function Tekst(t As PeppolToestand, status As String) As String
        Select Case t
            Case PeppolToestand.Afgeleverd : Return "Afgeleverd via Peppol"
            ' The raw status text is appended here, not the trimmed lowercase form that Toestand
            ' compared.
            Case PeppolToestand.Onderweg : Return "Onderweg via Peppol" & If(If(status, "") <> "", $" ({status})", "")
            Case PeppolToestand.Fout : Return "Peppol-fout" & If(If(status, "") <> "", $": {status}", "")
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>Mogelijke Peppol-referenties voor een ontvanger, in volgorde waarin het vergewist moet worden.</summary>
    ''' <param name="btw">Het BTW-nummer van de klant of leverancier.</param>
    ''' <param name="gln">Het GLN van de klant of leverancier.</param>
    ''' <param name="land">Een getal dat overeenkomt met een land.</param>
    Public Function Referenties(btw As String, gln As String, land As Integer) As List(Of String)
        Dim l As New List(Of String)
        ' A non-empty GLN returns only the 0088 reference, and the VAT number is then not used at
        ' all.
        Dim ander = If(gln, "").Replace(".", "").Replace(" ", "") : If ander <> "" Then l.Add("0088:" & ander) : Return l
        Dim b = If(btw, "").Replace(".", "").Replace(" ", "") : If b = "" Then Return l
        Select Case land
            Case 1
                If b.StartsWith("BE", StringComparison.OrdinalIgnoreCase) Then
                    l.Add("9925:" & b)
                    ' Both forms are returned, the prefixed one first: "BE 0123.456.789" gives
                    ' 9925:BE0123456789, then 0208:0123456789.
                    l.Add("0208:" & b.Substring(2))
                Else l.Add("0208:" & b)
                End If
            Case 2 : l.Add("9944:" & b)
            Case 4 : l.Add("9930:" & b)
            Case 5 : l.Add("9938:" & b)
            Case Else : l.Add(":" & b) ' wordt vast toch niet juist zijn, maar zal niet meteen fout genoeg zijn om uit te sluiten.
        End Select
        Return l
    End Function

End Module
End Namespace
