Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Templates
Imports Avalonia.Layout
Imports Avalonia.Media
''' <summary>
''' Adressen/telefoon/e-mail/web als klikbare links: in een datagrid of een
''' tekstvak, geopend in het standaard e-mail-, bel- of webprogramma
''' (mailto:/tel:/https://).
''' </summary>
Public NotInheritable Class ContactLinks
    Private Sub New()
    End Sub

    ''' <summary>Alleen de cijfers (plus een eventuele voorloop-+) van een telefoonnummer.</summary>
    Public Shared Function Telnr(t As String) As String
        ' Every +, not only a leading one, is kept. For example, "+31 (0)6-12" becomes "+310612".
        Return New String(If(t, "").Where(Function(c) Char.IsDigit(c) OrElse c = "+"c).ToArray)
    End Function

    ''' <summary>Tikt een contactveld om tot een openbare link (mailto:/tel:/https://),
    ''' of leeg als er niets te openen is.</summary>
    Public Shared Function Uri(soort As String, waarde As String) As String
        Dim w = If(waarde, "").Trim()
        If w = "" Then Return ""
        ' The match is case-sensitive. Any kind other than "mail" or "web", including "telefoon",
        ' is treated as a phone number.
        Select Case soort
            Case "mail" : Return "mailto:" & w
            Case "web" : Return If(w.StartsWith("http", StringComparison.OrdinalIgnoreCase), w, "https://" & w)
            Case Else
                Dim t = Telnr(w)
                ' A phone value without any digits gives no link.
                Return If(t = "", "", "tel:" & t)
        End Select
    End Function

    ''' <summary>Toelichtende (info)tekst bij de klikbare link: in welk programma
    ''' (e-mail/belprogramma (+ optioneel Teams/Skype)/webbrowser) de link geopend wordt.</summary>
    Public Shared Function Uitleg(uri As String) As String
        Return VertaalFuncties.Vt(If(uri.StartsWith("mailto:"), "Mail opstellen in je mailprogramma",
                     If(uri.StartsWith("tel:"), "Bellen (via Teams, Skype of je telefoonprogramma)", "Website openen")))
    End Function

    ''' <summary>Opent de link via het standaardprogramma in de OS (e-mail, telefoon, browser).</summary>
    Public Shared Sub Open(uri As String)
        If String.IsNullOrEmpty(uri) Then Return
        ' UseShellExecute is needed so the OS opens the mailto:, tel: or web link with its
        ' associated program. If no program is available the error is swallowed and nothing
        ' happens.
        Try : Process.Start(New ProcessStartInfo(uri) With {.UseShellExecute = True}) : Catch : End Try
    End Sub

    ''' <summary>Een klik­baar icoon-met-tekst die (bij klikken) de link opent.
    ''' <paramref name="icoon">: 'mail', 'telefoon', 'web'.</paramref></summary>
    Public Shared Function Knop(icoon As String, tekst As String, uri As String) As Button
        Dim inhoud As New DockPanel()
        Dim ico = Iconen.Maak(icoon, 14, "#0A72C2")
        ico.VerticalAlignment = VerticalAlignment.Center
        ico.Margin = New Thickness(0, 0, 6, 0)
        DockPanel.SetDock(ico, Dock.Left)
        inhoud.Children.Add(ico)
        inhoud.Children.Add(New TextBlock With {.Text = tekst, .VerticalAlignment = VerticalAlignment.Center,
                                                .TextTrimming = TextTrimming.CharacterEllipsis})
        Dim b As New Button With {.Content = inhoud}
        b.Classes.Add("Contact")
        ToolTip.SetTip(b, Uitleg(uri) & ": " & tekst)
        ' The link is fixed when the button is made, so later changes to the data don't reach this
        ' button.
        AddHandler b.Click, Sub() Open(uri)
        Return b
    End Function

    ''' <summary>Een read-only DataGrid-kolomopdracht voor een klikbaar contact-veld.
    ''' <paramref name="waarde"/> geeft (Tekst, Soort) voor een rij. Zonder vaste
    ''' breedte rekt de link uit met een minimum­breedte;
    ''' een absolute breedte krijgt een tekst-berekening mee (zoals de tekstkolombreedte elders),
    ''' zodat ook een icoon-link de juiste kolombreedte krijgt.</summary>
    Public Shared Function Kolom(Of T As Class)(header As String, waarde As Func(Of T, (Tekst As String, Soort As String)),
                                                breedte As Double) As DataGridTemplateColumn
        Dim kol As New DataGridTemplateColumn With {
            .Header = header, .IsReadOnly = True,
            .CellTemplate = New FuncDataTemplate(Of T)(
                Function(r As T, ns As INameScope) As Control
                    ' The template can be called without a row, so it returns an empty cell then.
                    If r Is Nothing Then Return New TextBlock()
                    Dim it = waarde(r)
                    Dim link = PrivoNix.App.ContactLinks.Uri(it.Item2, it.Item1)
                    ' Values that give no link show as plain text, with a margin matching the link
                    ' cells.
                    If link = "" Then Return New TextBlock With {.Text = If(it.Item1, ""), .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(10, 0)}
                    Dim b = Knop(If(it.Item2 = "web", "web", it.Item2), it.Item1, link)
                    b.HorizontalAlignment = HorizontalAlignment.Left
                    b.VerticalAlignment = VerticalAlignment.Center
                    b.Margin = New Thickness(4, 2)
                    Return b
                End Function)}
        If breedte > 0 Then
            kol.Width = New DataGridLength(breedte)
            ' The five leading spaces make the text measurement leave room for the icon in front
            ' of the text.
            kol.Tag = New Global.PrivoNix.App.Kolom.Meting With {.Tekst = Function(i) If(TryCast(i, T) Is Nothing, Nothing, "     " & waarde(TryCast(i, T)).Tekst)}
        Else
            ' Without a fixed width the column takes the remaining space but never gets narrower
            ' than 120.
            kol.Width = New DataGridLength(1, DataGridLengthUnitType.Star)
            kol.MinWidth = 120
        End If
        Return kol
    End Function

    ''' <summary>Een tekstvak voorzien van een open-knop (mailto:/tel:/https://) rechtsin
    ''' het vak. Het knopje is uit zonder waarde; zijn toelichting
    ''' (e-mail-/bel-/web-programma, optioneel Teams/Skype) toont hun tooltip.
    ''' <paramref name="soort">: 'mail', 'telefoon', 'web'.</paramref></summary>
    Public Shared Sub MaakKlikbaar(vak As TextBox, soort As String)
        If vak Is Nothing Then Exit Sub
        Dim bewerk As Button = New Button With {.Content = Iconen.Maak(soort, 14, "#0A72C2"),
            .Padding = New Thickness(6, 2), .Margin = New Thickness(0, 0, 2, 0),
            .VerticalAlignment = VerticalAlignment.Center, .Focusable = False}
        bewerk.Classes.Add("Ghost")
        Dim werkNa As NoArgAction =
            Sub()
                Dim link = Uri(soort, vak.Text)
                bewerk.IsVisible = link <> ""
                ToolTip.SetTip(bewerk, If(link = "", Nothing, Uitleg(link)))
            End Sub
        ' The link is built from the current text at click time, so edits are always followed.
        AddHandler bewerk.Click, Sub() Open(Uri(soort, vak.Text))
        AddHandler vak.TextChanged, Sub() werkNa()
        ' This replaces any existing content on the right-hand side of the text box.
        vak.InnerRightContent = bewerk
        ' The button's visibility and tooltip are set once here to match text that is already
        ' present, and then again on every text change.
        werkNa()
    End Sub
End Class
