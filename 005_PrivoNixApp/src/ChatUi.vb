' Shared helpers for the chat screens: a font list with emoji fonts after Inter, a colour palette,
' an emoji picker catalogue and quick reactions, plus functions that turn ids, names, dates, byte
' counts and message text into display strings or small controls. Avatars take a stable colour
' from an id and show initials or an icon, with an optional online dot. Date helpers choose a
' format by how many calendar days back a moment lies, using Belgian French or Dutch culture.
' Images are fetched through IChat into a module-level cache of at most 80 entries and swapped
' into a placeholder border once loaded.
Imports System.Globalization
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Data
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Chat
Imports PrivoNix.Contract

Public Module ChatUi

    ''' <summary>
    ''' Later fonts in the comma-separated list serve glyphs Inter lacks, such as colour emoji.
    ''' </summary>
    Public ReadOnly Lettertype As FontFamily = New FontFamily("fonts:Inter#Inter, Segoe UI Emoji, Apple Color Emoji, Noto Color Emoji")

    ''' <summary>
    ''' Ten entries, indexed by KleurVan as id Mod 10.
    ''' </summary>
    Public ReadOnly Kleuren() As String =
        {"#0A72C2", "#2F855A", "#B7791F", "#9F3A8C", "#C53030",
         "#2C7A7B", "#5A67D8", "#DD6B20", "#38A169", "#805AD5"}

    ''' <summary>
    ''' Each tuple pairs a picker group label with its glyphs; some glyphs carry a variation
    ''' selector and so span several chars.
    ''' </summary>
    Public ReadOnly Emojis() As (Groep As String, Items As String()) =
        {("Smileys",
          {"😀", "😃", "😄", "😁", "😆", "😅", "😂", "🤣", "😊", "🙂",
           "😉", "😍", "🥰", "😘", "😎", "🤩", "🥳", "😇", "🤔", "🤨",
           "😐", "😑", "🙄", "😏", "😬", "😴", "😌", "😜", "🤪", "😛",
           "🤗", "🤭", "🤫", "😶", "😮", "😲", "😳", "🥺", "😢", "😭",
           "😤", "😠", "😡", "🤯", "😱", "🥶", "🥵", "🤒", "🤕", "🤧",
           "😷", "🤠", "🤓", "🧐", "😈", "💩", "🤡", "👻", "💀", "🤖"}),
         ("Handen",
          {"👍", "👎", "👌", "✌️", "🤞", "🤟", "🤘", "🤙", "👋", "🤚",
           "✋", "🖐️", "👏", "🙌", "👐", "🤲", "🙏", "🤝", "💪", "👈",
           "👉", "👆", "👇", "☝️", "✍️", "🫶", "🫡", "🤷", "🙋", "🙆",
           "🙅", "🤦"}),
         ("Werk",
          {"✅", "❌", "⚠️", "❗", "❓", "💡", "🔧", "🔨", "🛠️", "⚙️",
           "🔩", "🧰", "🪛", "🔌", "💡", "🔋", "🚚", "🚐", "🚗", "🏗️",
           "🏠", "🏢", "📦", "📋", "📌", "📎", "📝", "📄", "📅", "⏰",
           "⏳", "💶", "💰", "🧾", "📞", "📱", "💻", "🖨️", "📧", "📈",
           "📉", "🎯", "🏁", "🚀", "🔥", "⭐"}),
         ("Eten en feest",
          {"☕", "🍺", "🍻", "🥂", "🍷", "🍕", "🍔", "🍟", "🌭", "🥪",
           "🥐", "🍩", "🍪", "🎂", "🍰", "🍫", "🍎", "🍌", "🎉", "🎊",
           "🎈", "🎁", "🏆", "🥇", "⚽", "🚴", "☀️", "🌧️", "❄️", "🌈"}),
         ("Hartjes",
          {"❤️", "🧡", "💛", "💚", "💙", "💜", "🖤", "🤍", "💔", "❣️",
           "💕", "💯", "✨", "💫", "🙈", "🙉", "🙊", "🐶", "🐱", "🦊",
           "🐻", "🐼", "🐸", "🦄"})}

    Public ReadOnly SnelleReacties() As String =
        {"👍", "❤️", "😂", "😮", "😢", "🙏", "✅"}

#Region "Stabiele kleur per gebruiker of gesprek."

    Public Function KleurVan(id As Integer) As String
        ' Math.Abs keeps negative ids in range: id 23 and id -23 both give 23 Mod 10 = 3, so
        ' "#9F3A8C".
        Return Kleuren(Math.Abs(id) Mod Kleuren.Length)
    End Function

    Public Function Initialen(naam As String) As String
        ' A null name counts as empty; space, dot and hyphen all separate parts, and empty parts
        ' are dropped.
        Dim delen() As String = If(naam, "").Split({" "c, "."c, "-"c},
                                                  StringSplitOptions.RemoveEmptyEntries)
        If delen.Length = 0 Then Return "?"
        ' A single part gives its first two letters, so "jan" becomes "JA" and "x" becomes "X".
        If delen.Length = 1 Then Return (delen(0)).Substring(0, Math.Min(2, delen(0).Length)).ToUpperInvariant
        ' Otherwise the first letters of the first and last parts: "marie-claire dupont" gives
        ' "MD".
        Return $"{delen(0)(0)}{delen(delen.Length - 1)(0)}".ToUpperInvariant
    End Function

#End Region

#Region "Bouwstenen."

    ''' <summary>Ronde avatar met initialen of een icoon, op een licht gekleurde achtergrond.</summary>
    Public Function Avatar(naam As String, id As Integer,
                           Optional grootte As Double = 38,
                           Optional icoon As String = "",
                           Optional online As Boolean = False) As Control

        Dim kleur As String = KleurVan(id)

        Dim cirkel As New Border With {
            .Width = grootte, .Height = grootte,
            .CornerRadius = New CornerRadius(grootte / 2),
            .Background = New SolidColorBrush(Thema.Kleur(kleur), 0.16)}

        ' A given icon takes precedence over initials.
        If icoon <> "" Then
            Dim ic As Control = Iconen.Maak(icoon, grootte * 0.48, kleur)
            ic.HorizontalAlignment = HorizontalAlignment.Center
            ic.VerticalAlignment = VerticalAlignment.Center
            cirkel.Child = ic
        Else
            cirkel.Child = New TextBlock With {
                .Text = Initialen(naam),
                .FontSize = grootte * 0.36, .FontWeight = FontWeight.SemiBold,
                .Foreground = Thema.Borstel(kleur),
                .HorizontalAlignment = HorizontalAlignment.Center,
                .VerticalAlignment = VerticalAlignment.Center}
        End If

        ' A Panel lays the circle and the dot over the same fixed square, so the dot's right and
        ' bottom alignment puts it on the circle's lower-right edge.
        Dim stapel As New Panel With {
            .Width = grootte, .Height = grootte,
            .VerticalAlignment = VerticalAlignment.Top}
        stapel.Children.Add(cirkel)
        If online Then
            ' The dot is 30% of the diameter, and a radius of half that makes it round.
            Dim stip As New Border With {
                .Width = grootte * 0.3, .Height = grootte * 0.3,
                .CornerRadius = New CornerRadius(grootte * 0.15),
                .Background = Thema.Borstel("#38A169"),
                .BorderThickness = New Thickness(2),
                .HorizontalAlignment = HorizontalAlignment.Right,
                .VerticalAlignment = VerticalAlignment.Bottom}
            ' The ring colour comes from the "AppWhite" resource as an observable, so it changes
            ' when that resource changes.
            stip.Bind(Border.BorderBrushProperty, stip.GetResourceObservable("AppWhite", Nothing), BindingPriority.LocalValue)
            stapel.Children.Add(stip)
        End If
        Return stapel
    End Function

    ''' <summary>De passende avatar voor een gesprek of een contact.</summary>
    Public Function GesprekAvatar(g As ChatGesprek, mijnId As Integer,
                                  Optional grootte As Double = 40) As Control

        Select Case g.Soort
            Case Gesprekssoort.Groep
                ' Groups take their colour from the conversation id.
                Return Avatar(g.Naam, g.Id, grootte, "relaties")
            Case Gesprekssoort.Kanaal
                ' Every channel passes id 3, so all channels share the same palette colour.
                Return Avatar(g.Naam, 3, grootte, "megafoon")
            Case Else
                ' The other member is looked up only to learn their online state; if they are not
                ' among the members, no dot is shown.
                Dim ander As ChatGebruiker = g.Leden.FirstOrDefault(
                    Function(l) l.Id = g.AnderId)
                ' The colour is keyed to the other person's id, not to the conversation id.
                Return Avatar(g.Naam, g.AnderId, grootte, "", ander IsNot Nothing AndAlso ander.Online)
        End Select
    End Function

#End Region

#Region "Tijdlijn."

    Public Function KorteTijd(d As Date) As String
        ' Both sides are reduced to calendar dates, so yesterday 23:59 counts as 1 day. A future
        ' date gives a negative count and shows only the time.
        Dim dagen As Double = (Date.Today - d.Date).TotalDays
        If dagen < 1 Then Return d.ToString("HH:mm")
        If dagen < 2 Then Return Vt("gisteren")
        ' A date three days back shows the abbreviated weekday name in the chosen culture.
        If dagen < 7 Then Return d.ToString("ddd", Cultuur())
        Return d.ToString("d/MM")
    End Function

    Private Function Cultuur() As CultureInfo
        ' Builds a new culture on each call: fr-BE when the translation is French, otherwise
        ' nl-BE.
        Return New CultureInfo(If(Vertaling.IsFrans, "fr-BE", "nl-BE"))
    End Function

    Public Function DagKop(d As Date) As String
        Dim dagen As Double = (Date.Today - d.Date).TotalDays
        If dagen < 1 Then Return Vt("Vandaag")
        If dagen < 2 Then Return Vt("Gisteren")
        If dagen < 7 Then Return d.ToString("dddd d MMMM", Cultuur())
        ' Past the week, the year is left out only for dates in the current year.
        Return d.ToString(If(d.Year = Date.Today.Year, "dddd d MMMM", "d MMMM yyyy"), Cultuur())
    End Function

    Public Function LaatstGezien(g As ChatGebruiker) As String
        If g Is Nothing Then Return ""
        If g.Online Then Return "online"
        If g.LaatstActief Is Nothing Then Return "nog niet in de ERP-chat geweest"

        Dim d As Date = g.LaatstActief.Value
        ' Minutes are rounded by CInt with a minimum of 1, so 20 seconds ago reads "1 min".
        If (Date.Now - d).TotalMinutes < 60 Then Return VtF($"laatst actief {Math.Max(1, CInt((Date.Now - d).TotalMinutes))} min geleden")
        If d.Date = Date.Today Then Return VtF($"laatst actief om {d.ToString("HH:mm")}")
        ' Older moments add the clock time to the short form, for example yesterday's word or a
        ' weekday followed by "14:05".
        Return VtF($"laatst actief {KorteTijd(d)} {d.ToString("HH:mm")}")
    End Function

#End Region

#Region "Bijlagen."

    Public Function Grootte(bytes As Integer) As String
        ' Thresholds are binary: 2048 gives "2 kB", and 3 145 728 gives 3.0 MB with the current
        ' culture's decimal separator.
        If bytes < 1024 Then Return $"{bytes} B"
        If bytes < 1024 * 1024 Then Return $"{bytes / 1024:0} kB"
        Return $"{bytes / 1024 / 1024:0.0} MB"
    End Function

#End Region

#Region "Berichten."

    ''' <summary>Tot drie emoji en niets anders.</summary>
    Public Function EnkelEmoji(tekst As String) As Boolean
        Dim t As String = If(tekst, "").Trim
        ' Longer texts are rejected without enumerating them; the limit counts UTF-16 chars, not
        ' emoji.
        If t = "" OrElse t.Length > 24 Then Return False

        Dim aantal As Integer
        ' Text elements keep a base emoji and its variation selector together, so they count as
        ' one.
        Dim elementen As TextElementEnumerator = StringInfo.GetTextElementEnumerator(t)
        Do While elementen.MoveNext
            Dim stuk As String = elementen.GetTextElement
            ' Whitespace between emoji is skipped and not counted.
            If stuk.Trim = "" Then
                Continue Do
            End If
            Dim punt As Integer = Char.ConvertToUtf32(stuk, 0)
            ' Only the first code point of each element is tested: anything from U+1F000 up, or
            ' within U+2190–U+2BFF, which contains the U+2600–U+27BF range. "✅" passes, while "a"
            ' fails at once.
            Dim emoji As Boolean = punt >= &H1F000 OrElse
                                   (punt >= &H2600 AndAlso punt <= &H27BF) OrElse
                                   (punt >= &H2190 AndAlso punt <= &H2BFF)
            If Not emoji Then Return False
            aantal += 1
        Loop
        ' Between one and three elements: four thumbs give False.
        Return aantal > 0 AndAlso aantal <= 3
    End Function

#End Region

#Region "Gedeelde afbeeldingen."

    ''' <summary>
    ''' Een bijlage wordt één keer geladen en daarna uit de cache gebruikt;
    ''' de cache houdt de laatste 80 bijlagen bij.
    ''' </summary>
    Private ReadOnly Cache As New Dictionary(Of Integer, ChatBijlage)
    ''' <summary>
    ''' Ids in insertion order, so eviction removes the oldest-added entry, not the least recently
    ''' used one.
    ''' </summary>
    Private ReadOnly CacheVolgorde As New Queue(Of Integer)

    Public Async Function BijlageAsync(chat As IChat, id As Integer) As Task(Of ChatBijlage)
        Dim bijlage As ChatBijlage = Nothing
        If Cache.TryGetValue(id, bijlage) Then Return bijlage
        ' Other calls can run during this await and may cache the same id meanwhile.
        bijlage = Await chat.BijlageAsync(id)
        ' Nothing is not cached, so a later call tries again. If another call cached this id
        ' during the await, the existing entry is kept and the id is not queued twice, which keeps
        ' the queue and the dictionary one-to-one.
        If bijlage Is Nothing OrElse Cache.ContainsKey(id) Then Return bijlage
        Cache(id) = bijlage
        CacheVolgorde.Enqueue(id)
        ' Evicts oldest first until 80 entries remain.
        While CacheVolgorde.Count > 80
            Cache.Remove(CacheVolgorde.Dequeue)
        End While
        Return bijlage
    End Function

#End Region

#Region "Afbeelding met plaatshouder."

    ''' <summary>
    ''' Een plaatshouder die de afbeelding toont zodra ze geladen is,
    ''' geschaald binnen de opgegeven breedte en hoogte.
    ''' </summary>
    Public Function Afbeelding(chat As IChat, id As Integer, maxB As Double, maxH As Double) As Control
        ' The minimum size keeps the placeholder visible before the image size is known.
        Dim vak As New Border With {
            .MinWidth = 60, .MinHeight = 40, .CornerRadius = New CornerRadius(10), .ClipToBounds = True}
        vak.Child = Kaart.Laden("")
        ' Not awaited: the placeholder is returned at once, and the task swaps the child when the
        ' image arrives.
        VulAfbeeldingAsync(chat, id, vak, maxB, maxH)
        Return vak
    End Function

    Private Async Function VulAfbeeldingAsync(chat As IChat, id As Integer,
                                              vak As Border, maxB As Double, maxH As Double) As Task
        Try
            Dim bijlage As ChatBijlage = Await BijlageAsync(chat, id)
            If bijlage Is Nothing Then
                vak.Child = Kaart.CreateTextBlock("Afbeelding niet gevonden", "Muted")
                Exit Function
            End If
            Dim gif As New GifBeeld(bijlage.Data)
            Dim maten As Size = gif.Grootte
            ' A zero or negative width marks data that did not decode to an image.
            If maten.Width <= 0 Then
                vak.Child = Kaart.CreateTextBlock("Geen geldige afbeelding", "Muted")
                Exit Function
            End If
            ' The scale never exceeds 1, so small images are not enlarged. An 800×600 image in
            ' 300×400 gives min(0.375, 0.667) = 0.375, so it is shown at 300×225.
            Dim schaal As Double = Math.Min(1, Math.Min(maxB / maten.Width,
                                                       maxH / maten.Height))
            gif.Width = maten.Width * schaal
            gif.Height = maten.Height * schaal
            vak.Child = gif
        Catch ex As Exception
            vak.Child = Kaart.CreateTextBlock("Afbeelding kon niet geladen worden", "Muted")
        End Try
    End Function

#End Region

End Module
