' Checks the VAT lines of one invoice or credit note and lets the user accept proposed changes in
' a dialog. Deviations come from the IBtwNazicht service behind d.Facturen. They are shown as a
' table with one checkbox per line, and only the ticked ones are sent back to BtwOvernemenAsync. A
' module-level set remembers which deviation states were dismissed, so NogTeVragen and ToonAsync
' can skip them later. NaDoorboekenAsync runs ToonAsync for each invoice in turn.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Documenten

''' <summary>
''' Btw-nazicht: toont per factuur of creditnota de lijnen waarvan het
''' btw-type of -tarief afwijkt van wat bij de klant hoort, en neemt de
''' aangevinkte voorstellen over. Weggeklikte afwijkingen worden onthouden,
''' zodat ze niet opnieuw gevraagd worden.
''' </summary>
Public Module BtwNazicht

    ''' <summary>
    ''' Remembered dismissals, compared case-insensitively and shared by all calls. This module only
    ''' ever adds to the set, so an entry lasts as long as the module does.
    ''' </summary>
    Private ReadOnly _gelaten As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Private Function Sleutel(nummer As String, soort As FactuurSoort, c As BtwControle) As String
        Return $"{CInt(soort)}|{nummer}|" & String.Join(",", c.Afwijkingen.Select(Function(a) $"{a.Volgnr}:{a.HuidigType}:{a.HuidigCode}"))
    End Function

    ''' <summary>Moet het btw-nazicht nog gevraagd worden? Ja zolang er
    ''' afwijkingen zijn die niet eerder werden weggeklikt.</summary>
    Public Function NogTeVragen(nummer As String, soort As FactuurSoort, c As BtwControle) As Boolean
        ' A Nothing check comes first so that Afwijkingen is never read on a missing result.
        Return c IsNot Nothing AndAlso c.Afwijkingen.Count > 0 AndAlso
               Not _gelaten.Contains(Sleutel(nummer, soort, c))
    End Function

    Private Function Hoofd(s As String) As String
        ' Capitalises only the first character; the string must not be empty, because s(0) would
        ' throw.
        Return Char.ToUpper(s(0)) & s.Substring(1)
    End Function

    Private Function Kort(s As String) As String
        ' Turns Nothing into empty text and replaces line breaks with spaces so the description
        ' stays on one row. Longer text is cut to 80 characters plus an ellipsis, so a
        ' 100-character text becomes 81 characters.
        s = If(s, "").Replace(ChrW(13), " ").Replace(ChrW(10), " ").Trim()
        If s.Length <= 80 Then Return s
        Return s.Substring(0, 80) & ChrW(8230)
    End Function

    ''' <summary>Vraagt (indien van toepassing) of de afwijkende lijnen naar
    ''' het voorgestelde btw-type of -tarief mogen. Geeft True terug als de
    ''' aangevinkte lijnen werden overgenomen.</summary>
    Public Async Function ToonAsync(vanaf As Control, d As Diensten, nummer As String, soort As FactuurSoort,
                                    Optional altijd As Boolean = False,
                                    Optional controle As BtwControle = Nothing) As Task(Of Boolean)
        If d?.Facturen Is Nothing OrElse String.IsNullOrEmpty(nummer) Then Return False
        Try
            ' A failed cast or service error lands in the Catch, so the caller just gets False and
            ' no dialog appears.
            If controle Is Nothing Then controle = Await CType(d.Facturen, IBtwNazicht).BtwControleAsync(nummer, soort)
        Catch
            Return False
        End Try
        If controle Is Nothing OrElse controle.Afwijkingen.Count = 0 Then Return False
        Dim gelatenSleutel = Sleutel(nummer, soort, controle)
        ' With altijd the dialog shows even for a dismissed state; a new dismissal is still
        ' recorded afterwards.
        If Not altijd AndAlso _gelaten.Contains(gelatenSleutel) Then Return False

        Dim documentNaam = If(soort = FactuurSoort.Creditnota, "creditnota", "factuur")

        ' Duidelijke koptekst: aantal lijnen.
        Dim boven = New StackPanel With {.Spacing = 10}
        boven.Children.Add(New TextBlock With {.TextWrapping = TextWrapping.Wrap,
                                               .Text = VertaalFuncties.VtF($"{Hoofd(Vt(documentNaam, "aantal"))} {nummer} voor {controle.Klant}: de klant{If(controle.MetFactuuradres, Vt(" (factuuradres)"), "")} is ‘{Vt(controle.Kop)}’. ") &
                                                       VertaalFuncties.VtF($"{controle.Afwijkingen.Count} {Vt(If(controle.Afwijkingen.Count = 1, "lijn heeft", "lijnen hebben"))} een ander btw-type of -tarief. ") &
                                                       Vt("Vink aan wat je wil overnemen; wat niet aangevinkt is, blijft zoals het is.")})

        ' Tabel per lijn: Lijn · Omschrijving · Nu · Wordt · Waarom, met een
        ' aanvinkvakje helemaal vooraan.
        Dim tabel = New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,Auto,2*,1.4*,1.4*,2*")}
        Dim rij = 0
        ' Header cells all go into row 0, with column 0 left blank above the checkboxes.
        Dim kopcel = Sub(tekst As String, kol As Integer)
                     Dim c = New TextBlock With {.Text = tekst, .FontWeight = FontWeight.SemiBold, .Margin = New Thickness(6, 0, 10, 6)}
                     Grid.SetColumn(c, kol) : Grid.SetRow(c, 0) : tabel.Children.Add(c)
                 End Sub
        tabel.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
        kopcel.Invoke("", 0) : kopcel.Invoke("Lijn", 1) : kopcel.Invoke("Omschrijving", 2) : kopcel.Invoke("Nu", 3) : kopcel.Invoke("Wordt", 4) : kopcel.Invoke("Waarom", 5)

        ' Each checkbox is kept with its deviation, so the select-all handler and the final
        ' selection can read both.
        Dim vinkjes = New List(Of (vink As CheckBox, afw As BtwAfwijking))
        For Each a In controle.Afwijkingen
            rij += 1
            tabel.RowDefinitions.Add(New RowDefinition(GridLength.Auto))
            Dim vink = New CheckBox With {.IsChecked = a.Aanbevolen, .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(0, 0, 4, 0)}
            vinkjes.Add((vink, a))
            ' The lambda reads rij when it is called, and it is called straight away within this
            ' pass, so each cell lands in the current row.
            Dim kol = Sub(c As Control, kolNr As Integer)
                          Grid.SetColumn(c, kolNr) : Grid.SetRow(c, rij) : tabel.Children.Add(c)
                      End Sub
            kol.Invoke(vink, 0)
            kol.Invoke(New TextBlock With {.Text = a.Volgnr.ToString(), .Margin = New Thickness(6, 4, 10, 6)}, 1)
            kol.Invoke(New TextBlock With {.Text = Kort(a.Omschrijving), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(6, 4, 10, 6)}, 2)
            Dim nu As New TextBlock With {.Text = a.Huidig, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(6, 4, 10, 6)}
            nu.TextDecorations = TextDecorations.Strikethrough
            ' The warning colour is set once for recommended lines and does not follow later
            ' ticking.
            If a.Aanbevolen Then nu.Bind(TextBlock.ForegroundProperty, nu.GetResourceObservable("Danger"))
            kol.Invoke(nu, 3)
            Dim nieuw As New TextBlock With {.Text = "→ " & a.Voorstel, .TextWrapping = TextWrapping.Wrap,
                                             .FontWeight = FontWeight.SemiBold, .Margin = New Thickness(6, 4, 10, 6)}
            nieuw.Bind(TextBlock.ForegroundProperty, nieuw.GetResourceObservable("AppGreen"))
            kol.Invoke(nieuw, 4)
            Dim waarom As New TextBlock With {.Text = a.Reden, .TextWrapping = TextWrapping.Wrap,
                                              .FontSize = 12, .Margin = New Thickness(6, 4, 0, 6)}
            waarom.Bind(TextBlock.ForegroundProperty, waarom.GetResourceObservable("Muted"))
            kol.Invoke(waarom, 5)
            ' Ticking shows the old value struck through and the proposal at full strength;
            ' unticking removes the strike-through and fades the proposal to 0.35.
            AddHandler vink.IsCheckedChanged, Sub(s, e)
                                                  nu.TextDecorations = If(vink.IsChecked.GetValueOrDefault(), TextDecorations.Strikethrough, Nothing)
                                                  nieuw.Opacity = If(vink.IsChecked.GetValueOrDefault(), 1, 0.35)
                                              End Sub
            ' This sets the starting look directly, because the handler only runs on later
            ' changes. It also overrides the unconditional strike-through set above for lines that
            ' are not recommended.
            nu.TextDecorations = If(a.Aanbevolen, TextDecorations.Strikethrough, Nothing)
            nieuw.Opacity = If(a.Aanbevolen, 1, 0.35)
        Next

        boven.Children.Add(New ScrollViewer With {.Content = tabel, .MaxHeight = 420})

        ' Alles-aanvinken alleen als er een niet-aanbevolen lijn is.
        Dim allesAan = New CheckBox With {.Content = "Alles aanvinken"}
        AddHandler allesAan.IsCheckedChanged, Sub(s, e)
                                                  For Each x In vinkjes
                                                      ' Unticking select-all returns lines to their
                                                      ' recommended state rather than clearing them all.
                                                      x.vink.IsChecked = allesAan.IsChecked.GetValueOrDefault() OrElse x.afw.Aanbevolen
                                                  Next
                                              End Sub
        ' If every line is recommended, all boxes start ticked, so the select-all box and the note
        ' would add nothing.
        If controle.Afwijkingen.Any(Function(a) a.Aanbevolen = False) Then
            boven.Children.Add(allesAan)
            boven.Children.Add(New TextBlock With {.TextWrapping = TextWrapping.Wrap, .FontSize = 12,
                                                   .Text = "Niet aangevinkt: een ander tarief bij een gewone klant kan bewust zijn (bv. 6 % renovatie naast 21 %)."})
        End If

        ' The result is the index of the chosen button; only 1, "Aangevinkte overnemen",
        ' continues.
        Dim keuze = Await Dialoog.ToonAsync(vanaf,
                       VertaalFuncties.VtF($"Btw van de lijnen nakijken ({Vt(documentNaam, "aantal")} {nummer})"),
                       boven, 1000,
                       {"Laten staan", "Aangevinkte overnemen"})
        ' Any other result, including closing the dialog, is remembered as a dismissal of this
        ' exact state.
        If keuze <> 1 Then
            _gelaten.Add(gelatenSleutel)
            Return False
        End If

        Dim aangevinkt = vinkjes.Where(Function(x) x.vink.IsChecked.GetValueOrDefault()).Select(Function(x) x.afw).ToList()
        ' Confirming with nothing ticked also counts as a dismissal.
        If aangevinkt.Count = 0 Then _gelaten.Add(gelatenSleutel) : Return False

        Dim fout As String
        Try
            ' The service reports failure as text; an exception's message is handled the same way.
            fout = Await CType(d.Facturen, IBtwNazicht).BtwOvernemenAsync(nummer, soort, aangevinkt)
        Catch ex As Exception
            fout = ex.Message
        End Try
        ' In VB, Nothing equals "", so only non-empty text counts as an error and stops with
        ' False.
        If fout <> "" Then Await Dialoog.VraagAsync(vanaf, "Niet overgenomen", fout, {"OK"}) : Return False
        ' Nieuwe stand meteen in de sleutel opnemen, zodat dit niet meer opduikt.
        Try
            ' After applying, the lines left unticked now have a new state, so that state's key is
            ' stored to keep them from being asked again. A failure here is ignored and the result
            ' stays True.
            Dim nieuweControle = Await CType(d.Facturen, IBtwNazicht).BtwControleAsync(nummer, soort)
            If nieuweControle IsNot Nothing AndAlso nieuweControle.Afwijkingen.Count > 0 Then _gelaten.Add(Sleutel(nummer, soort, nieuweControle))
        Catch
        End Try
        Return True
    End Function

    ''' <summary>Btw-nazicht na het doorboeken: per factuur één gesprek.
    ''' Wat eerder werd weggeklikt, wordt niet opnieuw gevraagd.</summary>
    Public Async Function NaDoorboekenAsync(vanaf As Control, d As Diensten,
                                            facturen As IEnumerable(Of (nummer As String, soort As FactuurSoort))) As Task
        ' Works on a copy of the list and waits for each dialog before opening the next; each
        ' result is ignored.
        For Each f In facturen.ToList()
            Await ToonAsync(vanaf, d, f.nummer, f.soort, altijd:=False)
        Next
    End Function

End Module
