Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Interactivity
Imports Avalonia.LogicalTree
Imports Avalonia.Threading

''' <summary>Onthoudt per schermtype (Dossiers, Boekhouding, ...) een standaardtabblad. Instellen
''' gebeurt via het rechtsklikmenu van elk tabblad van een gekoppelde TabControl.</summary>
Public Module Standaardtab
    Private Const Tip = "Rechtsklik: altijd op dit tabblad openen."
    ' Markeert TabControls waarvan de selectie bewust via Kies is gezet; het uitgestelde kiezen
    ' van de standaard in Koppel slaat die dan over.
    Private ReadOnly Bedoeld As New ConditionalWeakTable(Of TabControl, Object)

    ''' <summary>Geeft de hoofdtitel (eerste TextBlock met class PageTitle) van een
    ''' pagina of tabkop terug, in het Nederlands; leeg als er geen is.</summary>
    Public Function TitelVan(kop As Control) As String
        If kop Is Nothing Then Return ""
        Dim tb = TryCast(kop, TextBlock)
        If TypeOf kop IsNot TextBlock Then tb = kop.GetLogicalDescendants().OfType(Of TextBlock)().
            FirstOrDefault(Function(x) x.Classes.Contains("PageTitle"))
        ' Appending "" turns Nothing into an empty string.
        Return If(tb IsNot Nothing AndAlso tb.Classes.Contains("PageTitle"), TryCast(Vertaalhaak.Nederlands(tb, TextBlock.TextProperty), String), "") & ""
    End Function

    ''' <summary>Kop van een tabblad, in het Nederlands opgezocht.</summary>
    Private Function KopVan(t As TabItem) As String
        Dim h = Vertaalhaak.Nederlands(t, HeaderedContentControl.HeaderProperty)
        Return If(TypeOf h Is String, DirectCast(h, String), h?.ToString() & "")
    End Function

#Region "Koppelen"

    ''' <summary>Koppelt een TabControl aan een standaardsleutel (bijv. alle Dossiers-voorbeelden):
    ''' geeft elk tabblad een rechtsklikmenu en kiest, na het vullen, de gekozen standaard — mits er
    ''' niet bewust een tab is gekozen via Kies en nog het eerste tabblad actief is.</summary>
    Public Sub Koppel(tabs As TabControl, sleutel As String)
        If tabs Is Nothing OrElse String.IsNullOrWhiteSpace(sleutel) Then Return
        ' Uitgesteld tot na het vullen van de tabbladen.
        Dispatcher.UIThread.Post(Sub()
                                     ' This is a snapshot of the tabs present when the posted call
                                     ' runs.
                                     For Each t In tabs.Items.OfType(Of TabItem)().ToList()
                                         MaakMenu(t, sleutel)
                                     Next
                                     Dim standaard = Lees(sleutel)
                                     ' A selection made through Kies wins. The mark is used up
                                     ' here, so only one default choice is skipped.
                                     Dim b As Object : If Bedoeld.TryGetValue(tabs, b) Then
                                         Bedoeld.Remove(tabs) : Return
                                     End If
                                     ' Only applies while no tab or the first tab is selected, so
                                     ' a tab the user already moved to is left alone.
                                     If standaard <> "" AndAlso tabs.SelectedIndex <= 0 Then
                                         ' Matching uses the Dutch header, so the stored default
                                         ' does not depend on the display language.
                                         Dim t = tabs.Items.OfType(Of TabItem)().FirstOrDefault(Function(x) KopVan(x) = standaard)
                                         ' Hidden or disabled tabs are never selected.
                                         If t IsNot Nothing AndAlso t.IsVisible AndAlso t.IsEnabled Then tabs.SelectedItem = t
                                     End If
                                 End Sub)
    End Sub

    ''' <summary>Kiest een tabblad en markeert de selectie als bedoeld, zodat de uitgestelde
    ''' standaardkeuze van Koppel haar niet overschrijft. De markering vervalt weer op
    ''' Background-prioriteit.</summary>
    Public Sub Kies(tabs As TabControl, tab As TabItem)
        If tabs Is Nothing OrElse tab Is Nothing Then Return
        ' The mark is set before selecting, so a Koppel post that runs later sees it.
        Bedoeld.AddOrUpdate(tabs, True)
        tabs.SelectedItem = tab
        ' Background runs after normal-priority posts, so a pending Koppel post still finds the
        ' mark.
        Dispatcher.UIThread.Post(Sub() Bedoeld.Remove(tabs), DispatcherPriority.Background)
    End Sub

#End Region

#Region "Rechtsklikmenu"

    Private Sub MaakMenu(t As TabItem, sleutel As String)
        ' Runs once per tab. A tab that already has a context menu, including one from an earlier
        ' Koppel call, is left alone.
        If t.ContextMenu IsNot Nothing Then Return
        Dim altijd = New MenuItem With {.Header = "Altijd op dit tabblad openen", .ToggleType = MenuItemToggleType.CheckBox}
        ' Clicking the current default clears it: the empty string removes the key.
        AddHandler altijd.Click, Sub() Bewaar(sleutel, If(Lees(sleutel) = KopVan(t), "", KopVan(t)))
        Dim menu = New ContextMenu()
        menu.Items.Add(altijd)
        ' The state is read again on every opening, because another tab may have become the
        ' default.
        AddHandler menu.Opening, Sub() altijd.IsChecked = Lees(sleutel) = KopVan(t)
        t.ContextMenu = menu
        Dim bestaand = TryCast(ToolTip.GetTip(t), String)
        ' An existing tooltip is kept and the hint is appended to it.
        ToolTip.SetTip(t, If(String.IsNullOrEmpty(bestaand), Standaardtab.Tip, bestaand & " " & VertaalFuncties.Vt(Standaardtab.Tip)))
    End Sub

#End Region

#Region "Opslag ({sleutel: kop})"

    ''' <summary>
    ''' A missing file or JSON null yields an empty table; a read or parse error yields Nothing, so
    ''' Bewaar does not overwrite a file it could not read.
    ''' </summary>
    Private Function Alle() As Dictionary(Of String, String)
        Try
            Dim bestand = Instellingen.ProfielBestand("standaardtabs")
            If IO.File.Exists(bestand) Then Return If(JsonSerializer.Deserialize(Of Dictionary(Of String, String))(IO.File.ReadAllText(bestand)), New Dictionary(Of String, String))
        Catch
            Return Nothing
        End Try
        Return New Dictionary(Of String, String)
    End Function

    ''' <summary>
    ''' The file is read again on every call; nothing is cached.
    ''' </summary>
    Private Function Lees(sleutel As String) As String
        Dim k As String = Nothing
        Return If(If(Alle(), New Dictionary(Of String, String)).TryGetValue(sleutel, k), k & "", "")
    End Function

    Private Sub Bewaar(sleutel As String, kop As String)
        Try
            Dim tabel = Alle()
            If tabel Is Nothing Then Exit Sub
            If kop = "" Then tabel.Remove(sleutel) Else tabel(sleutel) = kop
            Dim bestand = Instellingen.ProfielBestand("standaardtabs")
            ' Write errors are swallowed, so the choice is then silently not saved.
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(bestand))
            IO.File.WriteAllText(bestand, JsonSerializer.Serialize(tabel, New JsonSerializerOptions With {.WriteIndented = True}))
        Catch
        End Try
    End Sub

#End Region

End Module
