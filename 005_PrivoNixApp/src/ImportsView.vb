' Builds the Imports screen: a fixed-width left column with buttons for a new profile, a profile
' from an example and the log, above a list of profiles, and a scrolling editor area on the right.
' Choosing a new profile, an example or a list entry passes an ImportProfiel to ToonEditor, which
' fills the editor area. The constructor only lays out controls, then posts LaadAsync to the UI
' thread so loading runs after construction has finished. Fields keep the profile being edited,
' its input boxes and the cached profiles and own tables that DoelTekst reads when labelling list
' rows.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Templates
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Bibliotheek
Imports PrivoNix.Data
Imports PrivoNix.Eigen
Imports PrivoNix.Importeren

''' <summary>
''' De import-profielen beheren en uitvoeren: bestanden van klanten of
''' andere programma's in te lezen (klanten en leveranciers) - met de hand,
''' of vanzelf, op de tijd van de automatisaties.
''' </summary>
Partial Public Class ImportsView
    Inherits UserControl

    Private Shared ReadOnly Nl As Globalization.CultureInfo = Globalization.CultureInfo.GetCultureInfo("nl-BE")

    Private ReadOnly _diensten As Diensten
    ''' <summary>
    ''' Read once through diensten.NeemTerug() in the constructor; when it is Nothing no back button
    ''' is built.
    ''' </summary>
    Private ReadOnly _terugNaar As Control
    Private ReadOnly _lijst As New ListBox With {.MinHeight = 200}
    Private ReadOnly _editor As New ContentControl
    Private _rechts As ScrollViewer
    Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
    Private _profielen As New List(Of ImportProfiel)
    Private _eigenTabellen As New List(Of EigenTabel)
    ''' <summary>
    ''' The profile currently in the editor; the list's SelectionChanged handler compares against it
    ''' by reference.
    ''' </summary>
    Private _huidig As ImportProfiel
    Private _voorbeeldPad As String = ""
    Private _records As New List(Of ImportRecord)
    Private _jsonLijsten As New List(Of (Pad As String, Aantal As Integer))

    ' de velden van het huidige profiel
    Private _doel As ComboBox
    ''' <summary>
    ''' These dictionaries ignore case in their keys, so "Naam" and "naam" find the same box or text
    ''' block.
    ''' </summary>
    Private ReadOnly _bronnen As New Dictionary(Of String, TextBox)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _vast As New Dictionary(Of String, TextBox)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _voorbeelden As New Dictionary(Of String, TextBlock)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _sublijsten As New Dictionary(Of String, TextBox)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _veldenPaneel As New StackPanel With {.Spacing = 6}
    Private ReadOnly _uitkomst As New StackPanel With {.Spacing = 8}
    Private _doelen As New List(Of (Soort As String, Eigen As String, Label As String))
    Private _sleutels As New List(Of (Sleutel As String, Label As String))

    Public Sub New(diensten As Diensten)
        _diensten = diensten
        _terugNaar = diensten.NeemTerug()
        _melding.TextWrapping = TextWrapping.Wrap

        Dim kop As New StackPanel With {.Spacing = 4}
        kop.Children.Add(Kaart.CreateTextBlock("Imports", "PageTitle"))
        Dim ondertitel As TextBlock = Kaart.CreateTextBlock("Bestanden van klanten of andere programma's inlezen (JSON, CSV, Excel): klanten en leveranciers, werkbonnen (oproepen) of rijen van een eigen tabel. Met de hand, of vanzelf uit een map in de ronde van de automatisaties. Zie de handleiding Beheer.", "PageSubtitle")
        ondertitel.TextWrapping = TextWrapping.Wrap
        kop.Children.Add(ondertitel)

        Dim bovenbalk As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*"), .Margin = New Thickness(0, 0, 0, 12)}
        If _terugNaar IsNot Nothing Then
            Dim terug As New Button With {.Content = Lijstschermen.TerugTekst(_terugNaar), .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(0, 0, 12, 0)}
            terug.Classes.Add("Terug")
            AddHandler terug.Click, Sub(s, e) _diensten.Ga(_terugNaar)
            bovenbalk.Children.Add(terug)
        End If
        Grid.SetColumn(kop, 1)
        bovenbalk.Children.Add(kop)

        Dim nieuw As New Button With {.Content = "+  Nieuw profiel", .HorizontalAlignment = HorizontalAlignment.Stretch}
        nieuw.Classes.AddRange({"Primary", "Nieuw"})
        ' A fresh profile with an empty name goes straight to the editor; the list selection is
        ' left untouched.
        AddHandler nieuw.Click, Sub(s, e) ToonEditor(New ImportProfiel With {.Naam = ""})

        Dim voorbeeldKnop As New Button With {.Content = "Voorbeeld toevoegen ▾", .HorizontalAlignment = HorizontalAlignment.Stretch}
        voorbeeldKnop.Classes.Add("Secondary")
        Dim voorbeeldMenu As New ContextMenu
        For Each voorbeeld In ImportVoorbeelden.Alle()
            ' Copied into a variable scoped to this pass of the loop, so each menu item's handler
            ' captures its own example name.
            Dim naam As String = voorbeeld.Item1
            Dim item As New MenuItem With {.Header = String.Format("{0}: {1}", voorbeeld.Item1, voorbeeld.Item2)}
            ' At click time Alle() is read again and the first entry whose Item1 equals the name
            ' is used, so examples sharing a name all open the first one.
            AddHandler item.Click, Sub(s, e) ToonEditor(ImportVoorbeelden.Alle().First(Function(v) v.Item1 = naam).Item3)
            voorbeeldMenu.Items.Add(item)
        Next
        voorbeeldKnop.ContextMenu = voorbeeldMenu
        ' A left click opens the same menu that ContextMenu already offers on a right click,
        ' anchored to the button.
        AddHandler voorbeeldKnop.Click, Sub(s, e) voorbeeldMenu.Open(voorbeeldKnop)

        Dim logboek As New Button With {.Content = "Logboek…", .HorizontalAlignment = HorizontalAlignment.Stretch}
        logboek.Classes.Add("Secondary")
        ToolTip.SetTip(logboek, "Wat er ingelezen werd, van alle profielen: wanneer, welk bestand, hoeveel nieuw, bijgewerkt en fout.")
        AddHandler logboek.Click, Async Sub(s, e) Await LogboekAsync(0)

        Dim links As New StackPanel With {.Spacing = 8, .Width = 280}
        links.Children.Add(nieuw)
        links.Children.Add(voorbeeldKnop)
        links.Children.Add(logboek)
        links.Children.Add(_lijst)
        ' The last argument of FuncDataTemplate turns off recycling of the built controls. Rows
        ' read, for example, "… · vanzelf, elke 15 min." for an active profile with ElkeMinuten
        ' 15, and "… · met de hand" otherwise.
        _lijst.ItemTemplate = New FuncDataTemplate(Of ImportProfiel)(
            Function(p As ImportProfiel, ns As INameScope) As Control
                ' A Nothing item gets an empty TextBlock instead of failing on p.Naam.
                If p Is Nothing Then
                    Return New TextBlock()
                End If
                Dim regel As New StackPanel With {.Spacing = 1}
                regel.Children.Add(Kaart.CreateTextBlock(p.Naam, "Body"))
                regel.Children.Add(Kaart.CreateTextBlock(DoelTekst(p) & " · " & If(p.Actief, VertaalFuncties.VtF($"vanzelf, elke {p.ElkeMinuten} min."), VertaalFuncties.Vt("met de hand")), "Muted"))
                Return regel
            End Function, False)
        AddHandler _lijst.SelectionChanged,
            Sub(s, e)
                Dim gekozen = TryCast(_lijst.SelectedItem, ImportProfiel)
                ' Skips a cleared selection and a reselection of the profile already being edited,
                ' so setting SelectedItem to _huidig from code does not rebuild the editor.
                If gekozen IsNot Nothing AndAlso gekozen IsNot _huidig Then
                    ToonEditor(gekozen)
                End If
            End Sub

        _rechts = New ScrollViewer With {.Content = _editor, .Padding = New Thickness(0, 0, 12, 0)}
        ' The left column takes its own width (the 280-wide panel), then a 20-pixel gap, and the
        ' editor fills the rest.
        Dim midden As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,20,*")}
        midden.Children.Add(links)
        Grid.SetColumn(_rechts, 2)
        midden.Children.Add(_rechts)

        Dim geheel As New Grid With {.RowDefinitions = New RowDefinitions("Auto,*")}
        geheel.Children.Add(bovenbalk)
        Grid.SetRow(midden, 1)
        geheel.Children.Add(midden)
        Content = geheel

        _editor.Content = Kaart.CreateTextBlock("Kies een profiel links, of maak een nieuw (ook vanuit een voorbeeld).", "Muted")
        ' Posting defers LaadAsync until the constructor has returned and the view has been built.
        Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
    End Sub

    Private Function DoelTekst(p As ImportProfiel) As String
        ' For a target of "eigen" the label uses the name of the own table whose Sleutel matches.
        ' If no table matches, for instance before _eigenTabellen is filled, the raw key is shown:
        ' EigenTabel "x" without a match gives Label("eigen", "x").
        If p.Doel = "eigen" Then
            Return ImportDoel.Label(p.Doel, If(_eigenTabellen.FirstOrDefault(Function(t) t.Sleutel = p.EigenTabel)?.Naam, p.EigenTabel))
        End If
        ' Every other target is labelled with an empty second argument.
        Return ImportDoel.Label(p.Doel, "")
    End Function

    ''' <summary>
    ''' Puts a field label above the control, with an optional wrapped explanation below; an empty
    ''' uitleg adds no third line.
    ''' </summary>
    Private Shared Function Vak(label As String, c As Control, Optional uitleg As String = "") As StackPanel
        Dim vakPaneel As New StackPanel With {.Spacing = 4}
        vakPaneel.Children.Add(Kaart.CreateTextBlock(label, "FieldLabel"))
        vakPaneel.Children.Add(c)
        If uitleg <> "" Then
            Dim uitlegTekst As TextBlock = Kaart.CreateTextBlock(uitleg, "Muted")
            uitlegTekst.TextWrapping = TextWrapping.Wrap
            vakPaneel.Children.Add(uitlegTekst)
        End If
        Return vakPaneel
    End Function

    ''' <summary>
    ''' Wraps content in a Border carrying the "Card" style class.
    ''' </summary>
    Private Shared Function KaartVan(inhoud As Control) As Border
        Dim rand As New Border With {.Child = inhoud}
        rand.Classes.Add("Card")
        Return rand
    End Function

End Class
