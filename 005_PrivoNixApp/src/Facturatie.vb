Imports Avalonia.Controls

Public Module Facturatie

    ''' <summary>
    ''' Laat de aanmelder het facturatiebedrijf kiezen; geeft de code
    ''' (Facturatiebedrijven.Code), 0 als er geen facturatiebedrijven zijn,
    ''' of -1 bij annuleren.
    ''' </summary>
    Public Async Function KiesBedrijfAsync(vanaf As Control,
            diensten As Diensten) As Task(Of Integer)
        Dim lijsten = Await diensten.Facturen.KeuzelijstenAsync()
        If lijsten.Facturatiebedrijven.Count = 0 Then Return 0
        ' Annuleren sits at index 0, so answer r maps to company r - 1. Keep it first.
        Dim keuzes As New List(Of String) From {"Annuleren"}
        keuzes.AddRange(lijsten.Facturatiebedrijven.Select(Function(k) k.Tekst))
        Dim r = Await Dialoog.VraagAsync(vanaf, "Welk facturatiebedrijf?",
            "Het facturatiebedrijf bepaalt de nummering van de factuur.",
            keuzes.ToArray())
        ' Answers at or below 0 count as cancel and give -1, which callers keep apart from 0 (no
        ' companies).
        If r <= 0 Then Return -1
        ' Returns the company's code (Waarde), not its shown text.
        Return lijsten.Facturatiebedrijven(r - 1).Waarde
    End Function

    ''' <summary>
    ''' De open facturen om op bij te boeken — gefilterd voor de meegegeven bron
    ''' (bv. alleen van hetzelfde project).
    ''' </summary>
    Public Async Function OpenFacturenAsync(diensten As Diensten,
            bronSoort As Integer, bron As String) As Task(Of List(Of Documenten.Doeldocument))
        ' Any failure gives an empty list, so KiesFactuurAsync then chooses a new invoice without
        ' asking.
        Try : Return Await diensten.Facturen.OpenDoelenVoorAsync(3, bronSoort, bron) : Catch : Return New List(Of Documenten.Doeldocument)() : End Try
    End Function

    ''' <summary>
    ''' Laat de aanmelder kiezen op welke factuur bijgeboekt wordt; geeft
    ''' het nummer, "" voor een nieuwe, of Nothing bij annuleren. Geen open
    ''' factuur -> "" zonder vraag.
    ''' </summary>
    Public Async Function KiesFactuurAsync(vanaf As Control,
            open As List(Of Documenten.Doeldocument),
            Optional titel As String = "Factureren naar") As Task(Of String)
        ' With nothing open the dialog is skipped and "" means a new invoice, not a cancel.
        If open Is Nothing OrElse open.Count = 0 Then Return ""
        Dim optieNieuw As New RadioButton With {
            .GroupName = "naarfactuur", .Content = "Een nieuwe factuur", .IsChecked = True}
        Dim optieOpen As New RadioButton With {
            .GroupName = "naarfactuur",
            .Content = VtF($"Bijboeken op een open factuur ({open.Count})")}
        Dim keuze As New ComboBox With {
            .ItemsSource = open, .SelectedIndex = 0,
            .HorizontalAlignment = Avalonia.Layout.HorizontalAlignment.Stretch,
            .IsEnabled = False, .Margin = New Avalonia.Thickness(28, 0, 0, 0)}
        ' The list is only usable while the open-invoice option is checked. It starts disabled
        ' because a new invoice is the default.
        AddHandler optieOpen.IsCheckedChanged, Sub(s, e) keuze.IsEnabled = optieOpen.IsChecked.GetValueOrDefault()
        Dim uitleg = Kaart.CreateTextBlock("Open: actief, nog niet verstuurd, niet naar de boekhouding, niet via Peppol en niet betaald; van hetzelfde project, of zonder project van dezelfde klant. De lijnen komen achteraan, met een kopregel.", "Muted")
        uitleg.TextWrapping = Avalonia.Media.TextWrapping.Wrap
        Dim inhoud As New StackPanel With {.Spacing = 8}
        inhoud.Children.Add(optieNieuw) : inhoud.Children.Add(optieOpen) : inhoud.Children.Add(keuze) : inhoud.Children.Add(uitleg)
        Dim r = Await Dialoog.ToonAsync(vanaf, titel, inhoud, 640, "Annuleren", "Factureren")
        ' Only button 1 (Factureren) goes on; any other result cancels.
        If r <> 1 Then Return Nothing
        ' With no selected item this falls back to "", a new invoice.
        If optieOpen.IsChecked Then Return If(TryCast(keuze.SelectedItem, Documenten.Doeldocument)?.Nummer, "")
        Return ""
    End Function

    ''' <summary>
    ''' De doelkeuze voor een afgeleid document: een open factuur of een nieuwe.
    ''' Geeft het doel (nummer van de factuur, "" bij nieuw) met het gekozen
    ''' facturatiebedrijf bij een nieuwe factuur, of Nothing bij annuleren.
    ''' </summary>
    Public Async Function KiesDoelAsync(vanaf As Control, diensten As Diensten,
            bronSoort As Integer, bron As String) As Task(Of (doel As String, facturatiebedrijf As Integer))
        Dim open = Await OpenFacturenAsync(diensten, bronSoort, bron)
        Dim doel = Await KiesFactuurAsync(vanaf, open)
        If doel Is Nothing Then Return (Nothing, -1)
        ' An existing invoice needs no company choice, so 0 comes with it.
        If doel <> "" Then Return (doel, 0)
        Dim bedrijf = Await KiesBedrijfAsync(vanaf, diensten)
        ' Only -1 cancels. A 0 (no companies) still goes on as a new invoice.
        If bedrijf < 0 Then Return (Nothing, -1)
        Return ("", bedrijf)
    End Function

End Module
