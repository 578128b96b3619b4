Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Media
Imports Avalonia.Media.Immutable
Imports Avalonia.Styling

''' <summary>
''' Het kleurthema van de app. Zet kiest Licht, Donker of Systeem (de keuze Weergave in
''' Instellingen). Borstel en Kleur maken van een vaste kleur van het lichte thema (#RRGGBB) een vaste
''' borstel of kleur; in het donkere thema wordt een kleur die App.axaml in het lichte thema onder een
''' sleutel zet, de kleur van diezelfde sleutel in het donkere thema.
''' </summary>
Public NotInheritable Class Thema

    Private Sub New()
    End Sub

    ''' <summary>Lettergroottes voor tekst die buiten de stijlen om wordt opgebouwd.</summary>
    Public NotInheritable Class Lettergroottes
        Public Const Klein As Double = 11.5
    End Class

    Private Shared ReadOnly Borstels As New Dictionary(Of String, IBrush)(StringComparer.OrdinalIgnoreCase)
    Private Shared _naarDonker As Dictionary(Of Color, Color)

    ''' <summary>Zet het thema: "Donker", "Systeem" (volgt het besturingssysteem) of anders licht.</summary>
    Public Shared Sub Zet(weergave As String)
        Dim app = Application.Current
        If app Is Nothing Then Return
        app.RequestedThemeVariant = If(weergave = "Donker", ThemeVariant.Dark,
                                       If(weergave = "Systeem", ThemeVariant.Default, ThemeVariant.Light))
        Borstels.Clear()
    End Sub

    ''' <summary>De kleur voor het huidige thema.</summary>
    Public Shared Function Kleur(hex As String) As Color
        Dim c = Color.Parse(hex)
        If Application.Current?.ActualThemeVariant <> ThemeVariant.Dark Then Return c
        Dim donker As Color
        Return If(NaarDonker().TryGetValue(c, donker), donker, c)
    End Function

    ''' <summary>Een vaste borstel in de kleur voor het huidige thema.</summary>
    Public Shared Function Borstel(hex As String) As IBrush
        Dim sleutel = hex & If(Application.Current?.ActualThemeVariant = ThemeVariant.Dark, "/d", "")
        Dim b As IBrush = Nothing
        If Not Borstels.TryGetValue(sleutel, b) Then
            b = New ImmutableSolidColorBrush(Kleur(hex))
            Borstels(sleutel) = b
        End If
        Return b
    End Function

    ' Lichte kleur -> donkere kleur, per sleutel die beide themawoordenboeken van App.axaml kennen.
    Private Shared Function NaarDonker() As Dictionary(Of Color, Color)
        If _naarDonker IsNot Nothing Then Return _naarDonker
        Dim paren As New Dictionary(Of Color, Color)
        Dim woordenboeken = Application.Current?.Resources.ThemeDictionaries
        Dim licht As IThemeVariantProvider = Nothing, donker As IThemeVariantProvider = Nothing
        If woordenboeken IsNot Nothing AndAlso woordenboeken.TryGetValue(ThemeVariant.Light, licht) AndAlso
           woordenboeken.TryGetValue(ThemeVariant.Dark, donker) Then
            For Each paar In CType(licht, IResourceDictionary)
                Dim l = TryCast(paar.Value, ISolidColorBrush)
                Dim d As Object = Nothing
                If l IsNot Nothing AndAlso donker.TryGetResource(paar.Key, ThemeVariant.Dark, d) AndAlso
                   TypeOf d Is ISolidColorBrush AndAlso Not paren.ContainsKey(l.Color) Then
                    paren(l.Color) = CType(d, ISolidColorBrush).Color
                End If
            Next
        End If
        _naarDonker = paren
        Return paren
    End Function

End Class
