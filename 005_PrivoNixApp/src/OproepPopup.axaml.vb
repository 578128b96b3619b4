' Builds an incoming-call card entirely in code: a themed Border around a DockPanel with a
' coloured side strip and a stack holding a header, up to three caller rows and hint lines. The
' constructor receives the services object, the number, the matching callers and a close callback.
' Every action on the card calls that callback with the card before anything else. Opening an
' existing relation goes through one shared lambda that asks the services for a new window showing
' that relation's view, while an unknown number opens the same view with id 0 and the number
' prefilled.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.VisualTree
Imports PrivoNix.Contract
Imports PrivoNix.Relaties

''' <summary>De kaart rechtsonder voor een inkomende oproep: het nummer en — indien
''' bekend — de relatie, met een knop die de fiche opent. Staat <b>geen</b> relatie
''' op dat nummer, dan volgt de vraag of we er een aanmaken.</summary>
Public Class OproepPopup
    Inherits Border

    ''' <summary>
    ''' Set once in the constructor and only exposed read-only afterwards.
    ''' </summary>
    Private ReadOnly _Nummer As String
    Public ReadOnly Property Nummer As String
        Get
            Return _Nummer
        End Get
    End Property

    ''' <param name="bellers">Relaties met dit nummer; is de lijst leeg, dan biedt de
    ''' kaart een nieuwe relatie aan.</param>
    ''' <param name="sluit">Sluit de kaart.</param>
    Public Sub New(d As Diensten, nummer As String, bellers As List(Of Beller),
                   sluit As Action(Of OproepPopup))
        _Nummer = nummer
        Width = 400
        CornerRadius = New CornerRadius(14)
        BorderThickness = New Thickness(1)
        ' Binding to resource observables lets the background and border follow later changes to
        ' those resources, instead of reading the colours once.
        Bind(BackgroundProperty, Me.GetResourceObservable("AppWhite"))
        Bind(BorderBrushProperty, Me.GetResourceObservable("Line"))
        BoxShadow = BoxShadows.Parse("0 10 30 0 #38000000")

        Dim inhoud As New DockPanel
        Dim balk As New Border With {
            .Width = 5, .CornerRadius = New CornerRadius(14, 0, 0, 14),
            .Background = Thema.Borstel("#2F855A")}
        DockPanel.SetDock(balk, Dock.Left)
        inhoud.Children.Add(balk)
        Dim deel As New StackPanel With {.Spacing = 8, .Margin = New Thickness(14, 12, 12, 12)}
        inhoud.Children.Add(deel)

        ' Four columns: the icon stays in column 0 by default, the text stretches in column 1, and
        ' the time and the close button take columns 2 and 3.
        Dim kop As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*,Auto,Auto")}
        kop.Children.Add(Iconen.Maak("telefoon", 22, "#2F855A"))
        Dim tekstdeel As New StackPanel With {.Margin = New Thickness(10, 0, 6, 0),
            .VerticalAlignment = VerticalAlignment.Center}
        tekstdeel.Children.Add(New TextBlock With {.Text = "Inkomende oproep",
            .FontWeight = FontWeight.SemiBold, .FontSize = 14})
        tekstdeel.Children.Add(Kaart.CreateTextBlock(nummer, "Muted"))
        Grid.SetColumn(tekstdeel, 1)
        kop.Children.Add(tekstdeel)
        ' The time is taken when the card is built and is never refreshed.
        Dim tijd = Kaart.CreateTextBlock(Date.Now.ToString("HH:mm"), "Muted")
        tijd.VerticalAlignment = VerticalAlignment.Top
        tijd.Margin = New Thickness(0, 2, 6, 0)
        Grid.SetColumn(tijd, 2)
        kop.Children.Add(tijd)
        Dim sluitknop As New Button With {.Content = Iconen.Maak("verwijder", 14, ""),
            .Padding = New Thickness(6), .VerticalAlignment = VerticalAlignment.Top}
        sluitknop.Classes.Add("Ghost")
        ToolTip.SetTip(sluitknop, "Sluiten")
        ' The callback receives this card, so its owner knows which card to remove.
        AddHandler sluitknop.Click, Sub() sluit(Me)
        Grid.SetColumn(sluitknop, 3)
        kop.Children.Add(sluitknop)
        deel.Children.Add(kop)

        ' Shared by every row button and by the whole-card click, so each path closes the card
        ' before opening the relation window.
        Dim openFiche =
            Sub(id As Integer)
                sluit(Me)
                d.NieuwVenster(Sub() d.Ga(New RelatieFicheView(d, id, "", "")))
            End Sub

        ' With an empty list the loop below adds no rows and the overflow line is skipped, so only
        ' this hint and the button appear.
        If bellers.Count = 0 Then
            deel.Children.Add(New TextBlock With {
                .Text = "Onbekend nummer: het staat bij geen enkele klant, leverancier, " &
                        "contactpersoon of werf.",
                .TextWrapping = TextWrapping.Wrap})
            Dim nieuw As New Button With {.Content = "Nieuwe relatie…",
                .HorizontalAlignment = HorizontalAlignment.Left}
            nieuw.Classes.Add("Secondary")
            AddHandler nieuw.Click,
                Sub()
                    sluit(Me)
                    ' Passes id 0 and hands the incoming number over through StartTelefoon, where
                    ' an existing relation would pass its own id.
                    d.NieuwVenster(Sub() d.Ga(New RelatieFicheView(d, 0, "", "") With
                                              {.StartTelefoon = nummer}))
                End Sub
            deel.Children.Add(nieuw)
        End If
        ' At most three rows are shown; with five callers, three rows appear and the line below
        ' reads "en nog 2 andere relaties met dit nummer".
        For Each beller As Beller In bellers.Take(3)
            Dim rij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto")}
            Dim naam As New StackPanel With {.Spacing = 1, .VerticalAlignment = VerticalAlignment.Center}
            naam.Children.Add(New TextBlock With {.Text = beller.Naam,
                .FontWeight = FontWeight.SemiBold, .FontSize = 15,
                .TextTrimming = TextTrimming.CharacterEllipsis})
            ' A caller flagged as both customer and supplier is labelled "klant".
            Dim soort = If(beller.IsKlant, "klant", If(beller.IsLeverancier, "leverancier", "relatie"))
            ' Blank parts are filtered out before joining; a customer with an empty Nummer in
            ' Gent, with no Wie and not archived, gives "klant · Gent".
            Dim info = Kaart.CreateTextBlock(String.Join(" · ", {
                If(beller.Nummer <> "", $"{soort} {beller.Nummer}", soort), beller.Gemeente,
                If(beller.Wie <> "", beller.Wie, ""),
                If(beller.Gearchiveerd, "gearchiveerd", "")}.Where(
                    Function(t) t.Trim() <> "")), "Muted")
            info.TextWrapping = TextWrapping.Wrap
            naam.Children.Add(info)
            rij.Children.Add(naam)
            Dim openknop As New Button With {.Content = "Fiche openen ⧉",
                .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(8, 0, 0, 0)}
            openknop.Classes.Add("Primary")
            ' Copied into a local first, so each button's handler keeps its own caller's id.
            Dim id = beller.Id
            AddHandler openknop.Click, Sub() openFiche(id)
            Grid.SetColumn(openknop, 1)
            rij.Children.Add(openknop)
            deel.Children.Add(rij)
        Next
        If bellers.Count > 3 Then
            deel.Children.Add(Kaart.CreateTextBlock(
                VtF($"en nog {bellers.Count - 3} andere relaties met dit nummer"), "Muted"))
        End If

        Child = inhoud
        ' Only with exactly one caller is there a single target, so only then does the whole card
        ' act as a link.
        If bellers.Count = 1 Then
            Cursor = New Cursor(StandardCursorType.Hand)
            AddHandler PointerReleased,
                Sub(s, e)
                    ' Clicks that land on or inside any Button are left to that button's own
                    ' handler, so the close button does not also open the relation.
                    If TypeOf e.Source Is Visual AndAlso
                       Not DirectCast(e.Source, Visual).GetSelfAndVisualAncestors().OfType(Of Button)().Any() Then
                        openFiche(bellers(0).Id)
                    End If
                End Sub
        End If
    End Sub

End Class
