''' <summary>
''' Turns Dutch pre-calculation messages into their translated form when French is active, hooks a
''' translating converter onto grid column bindings, and formats month-and-year labels. RedenTekst
''' tries four fixed message patterns in turn, rebuilds the first match around its captured numbers
''' for VtF, and sends any other text to Vt.
''' </summary>
Friend Module ProjectTaal

    ''' <summary>Verzorgt het vertalen van de meldingen ten gevolge van de voorcalculatie.</summary>
    Friend Function RedenTekst(reden As String) As String
        ' Dutch mode, and null or empty input, return the text unchanged.
        If Not Vertaling.IsFrans OrElse String.IsNullOrEmpty(reden) Then
            Return reden
        End If

        Dim match As Text.RegularExpressions.Match

        match = Text.RegularExpressions.Regex.Match(reden, "^De verwachte eindkost ligt (.+) euro boven de verwachte omzet\.$")
        If match.Success Then
            Return VtF($"De verwachte eindkost ligt {match.Groups(1).Value} euro boven de verwachte omzet.")
        End If

        ' This must run before the pattern below, whose greedy group would also match "Verwachte
        ' marge 5 % ligt onder het doel van 10 %." with group "5 % ligt onder het doel van 10".
        match = Text.RegularExpressions.Regex.Match(reden, "^Verwachte marge (.+) % ligt onder het doel van (.+) %\.$")
        If match.Success Then
            Return VtF($"Verwachte marge {match.Groups(1).Value} % ligt onder het doel van {match.Groups(2).Value} %.")
        End If

        match = Text.RegularExpressions.Regex.Match(reden, "^(.+) % van de begrote uren is op, maar het werk is pas (.+) % af\.$")
        If match.Success Then
            Return VtF($"{match.Groups(1).Value} % van de begrote uren is op, maar het werk is pas {match.Groups(2).Value} % af.")
        End If

        match = Text.RegularExpressions.Regex.Match(reden, "^Verwachte marge (.+) %\.$")
        If match.Success Then
            Return VtF($"Verwachte marge {match.Groups(1).Value} %.")
        End If

        ' Messages matching no pattern go to Vt whole.
        Return Vt(reden)

    End Function

    ''' <summary>
    ''' Laat de waarden in de kolom vertalen via een converter op de binding van de kolom.
    ''' </summary>
    Friend Function KolomInTaal(kolom As Avalonia.Controls.DataGridTextColumn, Optional context As String = Nothing) As Avalonia.Controls.DataGridTextColumn
        Dim b = TryCast(kolom.Binding, Avalonia.Data.Binding)
        ' Only Binding instances get the converter; each cell string goes to Vt with the same
        ' context.
        If b IsNot Nothing Then b.Converter = New Avalonia.Data.Converters.FuncValueConverter(Of String, String)(Function(s) Vt(s, context))
        Return kolom
    End Function

    ''' <summary>Verzorgt het presenteren van een maand- en jaaraanduiding.</summary>
    Friend Function MaandJaar(d As Date) As String
        Return DagTitel(d.ToString("MMMM yyyy", Datumcultuur()))
    End Function

End Module
