' Copies the chosen offer lines in two forms: as JSON kept in fields, with their resources and the
' source offer id, and as tab-separated text on the system clipboard. The fields are filled before
' the clipboard is touched, so a failing clipboard still leaves the in-app copy in place.
Option Explicit On
Option Strict On

Imports PrivoNix.Offertes
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Templates
Imports Avalonia
Imports Avalonia.Data.Converters
Imports Avalonia.Input
Imports Avalonia.Interactivity
Imports Avalonia.Media
Imports Avalonia.Platform.Storage
Imports Avalonia.Threading
Imports PrivoNix.Data
Imports System.Text.Json

Partial Class OfferteView
    Inherits UserControl
    Implements IHerkenbaar, ILaadbaar

    Partial Private Class Werkblad
        Inherits Window

    End Class

    ''' <summary>Kopieert de aangeklikte blok (waar ze bestaat); plakken met
    ''' Ctrl+V kan ook in een andere offerte.</summary>
    Private Async Function KopieerAsync() As Task
        Dim blok = GekozenBlok()
        ' With nothing chosen, only a hint is shown and any earlier copy stays untouched.
        If blok.Count = 0 Then _melding.Text = "Kies eerst de lijnen om te kopiëren (Ctrl+klik of Shift+klik voor meerdere; een titel neemt alles eronder mee)." : Exit Function
        ' Een lijn hoort bij de offerte, niet bij de view: de data van het
        ' gekopieerde kan dan ook tussen offertes.
        Dim data As List(Of OfferteLijn) = blok.Select(Function(r) r.Lijn).ToList

        _klembordLijnen = JsonSerializer.Serialize(data)
        _klembordMiddelen = JsonSerializer.Serialize(MiddelenVan(data))
        _klembordBron = _id
        ' Any clipboard or formatting error is swallowed; the closing message is still shown.
        Try
            ' One row per line, with line breaks flattened to spaces. Quantity and unit price are
            ' filled only for posts, and the total for posts and titles; a quantity of 1.2345
            ' prints as 1.235.
            Dim tekst = String.Join(Environment.NewLine,
                data.Select(Function(l) String.Join(vbTab,
                    l.Positie, l.Omschrijving.Replace(vbCr, " ").Replace(vbLf, " "),
                    If(l.IsPost, l.Aantal.ToString("0.###"), ""), l.Eenheid,
                    If(l.IsPost, l.Eenheidsprijs.ToString("0.00"), ""),
                    If(l.IsPost OrElse l.IsTitel, l.Totaal.ToString("0.00"), ""))))
            ' Without a top level there is no clipboard, so the text step is skipped silently.
            Dim kb = TopLevel.GetTopLevel(Me)?.Clipboard
            If kb IsNot Nothing Then Await kb.SetTextAsync(tekst)
        Catch
        End Try
        _melding.Text = VtF($"{data.Count} lijn{VerkoopTaal.PluralSuffix(data.Count, "en")} gekopieerd. Plak ze met Ctrl+V, ook in een andere offerte.")
    End Function

End Class
