' Builds icon controls from a fixed table of SVG path strings whose keys are looked up
' case-insensitively. Maak finds the path data for a name, parses it into a Geometry and draws it
' as a round-capped stroke on a 24x24 Path. It then wraps that Path in a Viewbox that scales it to
' the requested size. The stroke colour is either a fixed brush from Thema.Borstel or a binding to
' the Foreground of the nearest TemplatedControl ancestor, with a grey fallback brush when no such
' ancestor exists. A name missing from the table yields an empty box of the same size instead of
' an error.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Controls.Shapes
Imports Avalonia.Data
Imports Avalonia.Layout
Imports Avalonia.Media

''' <summary>
''' Een bibliotheek van in code gedefinieerde (meest Lucide-stijl) iconen. Elke
''' icoon wordt opgebouwd als een <see cref="Path"/> met Lucide-stijl SVG-paden,
''' zodat hij vectorscherp is op elke grootte en van kleur kan veranderen via
''' een binding op <c>Foreground</c> van de omliggende bedieningseenheid.
''' </summary>
Public Module Iconen

    ' Pictogrammen als SVG-padgegevens (Lucide-stijl, 24x24 lijn-iconen).
    Private ReadOnly Paden As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"taken", "M3 17l2 2 4-4 M3 7l2 2 4-4 M13 6h8 M13 12h8 M13 18h8"},
        {"chat", "M7.9 20A9 9 0 1 0 4 16.1L2 22Z"},
        {"kas", "M19 7V4a1 1 0 0 0-1-1H5a2 2 0 0 0 0 4h15a1 1 0 0 1 1 1v4h-3a2 2 0 0 0 0 4h3a1 1 0 0 0 1-1v-2a1 1 0 0 0-1-1 M3 5v14a2 2 0 0 0 2 2h15a1 1 0 0 0 1-1v-4"},
        {"verstuur", "M14.536 21.686a.5.5 0 0 0 .937-.024l6.5-19a.496.496 0 0 0-.635-.635l-19 6.5a.5.5 0 0 0-.024.937l7.93 3.18a2 2 0 0 1 1.112 1.11z M21.854 2.147l-10.94 10.939"},
        {"emoji", "M12 22a10 10 0 1 0 0-20 10 10 0 0 0 0 20Z M8 14s1.5 2 4 2 4-2 4-2 M9 9h.01 M15 9h.01"},
        {"bijlage", "M21.44 11.05l-9.19 9.19a6 6 0 0 1-8.49-8.49l8.57-8.57A4 4 0 1 1 18 8.84l-8.59 8.57a2 2 0 0 1-2.83-2.83l8.49-8.48"},
        {"megafoon", "M3 11l18-5v12L3 14v-3z M11.6 16.8a3 3 0 1 1-5.8-1.6"},
        {"vink", "M20 6L9 17l-5-5"},
        {"dubbelvink", "M18 6L7 17l-5-5 M22 10l-7.5 7.5L13 16"},
        {"antwoord", "M9 17l-5-5 5-5 M20 18v-2a4 4 0 0 0-4-4H4"},
        {"potlood", "M21.174 6.812a1 1 0 0 0-3.986-3.987L3.842 16.174a2 2 0 0 0-.5.83l-1.321 4.352a.5.5 0 0 0 .623.622l4.353-1.32a2 2 0 0 0 .83-.497z"},
        {"prullenbak", "M3 6h18 M19 6v14c0 1-1 2-2 2H7c-1 0-2-1-2-2V6 M8 6V4c0-1 1-2 2-2h4c1 0 2 1 2 2v2"},
        {"stil", "M8.7 3A6 6 0 0 1 18 8a21.3 21.3 0 0 0 .6 5 M17 17H3s3-2 3-9a4.67 4.67 0 0 1 .3-1.7 M10.3 21a1.94 1.94 0 0 0 3.4 0 M2 2l20 20"},
        {"bel", "M6 8a6 6 0 0 1 12 0c0 7 3 9 3 9H3s3-2 3-9 M10.3 21a1.94 1.94 0 0 0 3.4 0"},
        {"meer", "M12 11a1 1 0 1 1 0 2a1 1 0 1 1 0-2 M19 11a1 1 0 1 1 0 2a1 1 0 1 1 0-2 M5 11a1 1 0 1 1 0 2a1 1 0 1 1 0-2"},
        {"relaties", "M16 21v-2a4 4 0 0 0-4-4H6a4 4 0 0 0-4 4v2 M9 3a4 4 0 1 1 0 8a4 4 0 1 1 0-8 M22 21v-2a4 4 0 0 0-3-3.87 M16 3.13a4 4 0 0 1 0 7.75"},
        {"leveringsbon", "M14 18V6a2 2 0 0 0-2-2H4a2 2 0 0 0-2 2v11a1 1 0 0 0 1 1h2 M15 18H9 M19 18h2a1 1 0 0 0 1-1v-3.65a1 1 0 0 0-0.22-0.624l-3.48-4.35A1 1 0 0 0 17.52 8H14 M7 16a2 2 0 1 1 0 4a2 2 0 1 1 0-4 M17 16a2 2 0 1 1 0 4a2 2 0 1 1 0-4"},
        {"instellingen", "M20 7h-9 M14 17H5 M17 14a3 3 0 1 1 0 6a3 3 0 1 1 0-6 M7 4a3 3 0 1 1 0 6a3 3 0 1 1 0-6"},
        {"pdf", "M15 2H6a2 2 0 0 0-2 2v16a2 2 0 0 0 2 2h12a2 2 0 0 0 2-2V7Z M14 2v4a2 2 0 0 0 2 2h4 M10 9H8 M16 13H8 M16 17H8"},
        {"zoeken", "M11 3a8 8 0 1 1 0 16a8 8 0 1 1 0-16 M21 21l-4.3-4.3"},
        {"afmelden", "M9 21H5a2 2 0 0 1-2-2V5a2 2 0 0 1 2-2h4 M16 17l5-5-5-5 M21 12H9"},
        {"plus", "M5 12h14 M12 5v14"},
        {"slot", "M5 11h14v10H5Z M7 11V7a5 5 0 0 1 10 0v4"},
        {"verwijder", "M18 6L6 18 M6 6l12 12"},
        {"terug", "M19 12H5 M12 19l-7-7 7-7"},
        {"factuur", "M4 2v20l2-1 2 1 2-1 2 1 2-1 2 1 2-1 2 1V2l-2 1-2-1-2 1-2-1-2 1-2-1-2 1Z M16 8h-6a2 2 0 1 0 0 4h4a2 2 0 1 1 0 4H8 M12 17.5v-11"},
        {"werkbon", "M14.7 6.3a1 1 0 0 0 0 1.4l1.6 1.6a1 1 0 0 0 1.4 0l3.77-3.77a6 6 0 0 1-7.94 7.94l-6.91 6.91a2.12 2.12 0 0 1-3-3l6.91-6.91a6 6 0 0 1 7.94-7.94l-3.76 3.76z"},
        {"offerte", "M14.5 2H6a2 2 0 0 0-2 2v16a2 2 0 0 0 2 2h12a2 2 0 0 0 2-2V7.5L14.5 2z M14 2v6h6 M9 15l2 2 4-4"},
        {"beheer", "M11 21.73a2 2 0 0 0 2 0l7-4A2 2 0 0 0 21 16V8a2 2 0 0 0-1-1.73l-7-4a2 2 0 0 0-2 0l-7 4A2 2 0 0 0 3 8v8a2 2 0 0 0 1 1.73z M3.3 7l8.7 5 8.7-5 M12 22V12"},
        {"project", "M3 21h18 M5 21V8l7-5 7 5v13 M9 21v-6h6v6 M9 11h.01 M15 11h.01"},
        {"voorraad", "M22 8.35V20a2 2 0 0 1-2 2H4a2 2 0 0 1-2-2V8.35A2 2 0 0 1 3.26 6.5l8-3.2a2 2 0 0 1 1.48 0l8 3.2A2 2 0 0 1 22 8.35Z M6 18h12 M6 14h12 M6 22V10h12v12"},
        {"werknemer", "M16 10h2 M16 14h2 M6.17 15a3 3 0 0 1 5.66 0 M9 7a2 2 0 1 1 0 4a2 2 0 1 1 0-4 M4 5h16a2 2 0 0 1 2 2v10a2 2 0 0 1-2 2H4a2 2 0 0 1-2-2V7a2 2 0 0 1 2-2Z"},
        {"start", "M3 3h7v9H3Z M14 3h7v5h-7Z M14 12h7v9h-7Z M3 16h7v5H3Z"},
        {"kalender", "M8 2v4 M16 2v4 M3 10h18 M5 4h14a2 2 0 0 1 2 2v14a2 2 0 0 1-2 2H5a2 2 0 0 1-2-2V6a2 2 0 0 1 2-2Z"},
        {"orderbevestiging", "M9 2h6v4H9z M16 4h2a2 2 0 0 1 2 2v14a2 2 0 0 1-2 2H6a2 2 0 0 1-2-2V6a2 2 0 0 1 2-2h2 M9 14l2 2 4-4"},
        {"dossier", "M20 20a2 2 0 0 0 2-2V8a2 2 0 0 0-2-2h-7.9a2 2 0 0 1-1.69-.9L9.6 3.9A2 2 0 0 0 7.93 3H4a2 2 0 0 0-2 2v13a2 2 0 0 0 2 2Z"},
        {"klok", "M12 22a10 10 0 1 0 0-20 10 10 0 0 0 0 20Z M12 6v6l4 2"},
        {"grafiek", "M3 3v16a2 2 0 0 0 2 2h16 M18 17V9 M13 17V5 M8 17v-3"},
        {"bestelbon", "M6 2L3 6v14a2 2 0 0 0 2 2h14a2 2 0 0 0 2-2V6l-3-4z M3 6h18 M16 10a4 4 0 0 1-8 0"},
        {"klant", "M19 21v-2a4 4 0 0 0-4-4H9a4 4 0 0 0-4 4v2 M12 3a4 4 0 1 1 0 8a4 4 0 1 1 0-8"},
        {"telefoon", "M22 16.92v3a2 2 0 0 1-2.18 2 19.79 19.79 0 0 1-8.63-3.07 19.5 19.5 0 0 1-6-6 19.79 19.79 0 0 1-3.07-8.67A2 2 0 0 1 4.11 2h3a2 2 0 0 1 2 1.72 12.84 12.84 0 0 0 .7 2.81 2 2 0 0 1-.45 2.11L8.09 9.91a16 16 0 0 0 6 6l1.27-1.27a2 2 0 0 1 2.11-.45 12.84 12.84 0 0 0 2.81.7A2 2 0 0 1 22 16.92z"},
        {"gsm", "M7 2h10a2 2 0 0 1 2 2v16a2 2 0 0 1-2 2H7a2 2 0 0 1-2-2V4a2 2 0 0 1 2-2Z M12 18h.01"},
        {"ticket", "M2 9a3 3 0 0 1 0 6v2a2 2 0 0 0 2 2h16a2 2 0 0 0 2-2v-2a3 3 0 0 1 0-6V7a2 2 0 0 0-2-2H4a2 2 0 0 0-2 2Z M13 5v2 M13 17v2 M13 11v2"},
        {"boek", "M2 4h6a4 4 0 0 1 4 4v13a3 3 0 0 0-3-3H2Z M22 4h-6a4 4 0 0 0-4 4v13a3 3 0 0 1 3-3h7Z"},
        {"mail", "M4 4h16a2 2 0 0 1 2 2v12a2 2 0 0 1-2 2H4a2 2 0 0 1-2-2V6a2 2 0 0 1 2-2Z M22 6l-10 7L2 6"},
        {"web", "M12 22a10 10 0 1 0 0-20 10 10 0 0 0 0 20Z M2 12h20 M12 2a15.3 15.3 0 0 1 4 10 15.3 15.3 0 0 1-4 10 15.3 15.3 0 0 1-4-10 15.3 15.3 0 0 1 4-10z"},
        {"venster", "M9 9h11a1 1 0 0 1 1 1v10a1 1 0 0 1-1 1H9a1 1 0 0 1-1-1V10a1 1 0 0 1 1-1Z M4 15H4a1 1 0 0 1-1-1V4a1 1 0 0 1 1-1h10a1 1 0 0 1 1 1v1"},
        {"koppeling", "M8 3L4 7l4 4 M4 7h16 M16 21l4-4-4-4 M20 17H4"},
        {"gebouw", "M6 22V4a2 2 0 0 1 2-2h8a2 2 0 0 1 2 2v18Z M6 12H4a2 2 0 0 0-2 2v6a2 2 0 0 0 2 2h2 M18 9h2a2 2 0 0 1 2 2v9a2 2 0 0 1-2 2h-2 M10 6h4 M10 10h4 M10 14h4 M10 18h4"},
        {"database", "M3 5a9 3 0 1 0 18 0a9 3 0 1 0-18 0Z M3 5v14a9 3 0 0 0 18 0V5 M3 12a9 3 0 0 0 18 0"},
        {"codes", "M4 9h16 M4 15h16 M10 3L8 21 M16 3l-2 18"},
        {"prijskaart", "M12.586 2.586A2 2 0 0 0 11.172 2H4a2 2 0 0 0-2 2v7.172a2 2 0 0 0 .586 1.414l8.704 8.704a2.426 2.426 0 0 0 3.42 0l6.58-6.58a2.426 2.426 0 0 0 0-3.42z M7.5 7.5h.01"},
        {"lamp", "M15 14c.2-1 .7-1.7 1.5-2.5 1-.9 1.5-2.2 1.5-3.5A6 6 0 0 0 6 8c0 1 .2 2.2 1.5 3.5.7.7 1.3 1.5 1.5 2.5 M9 18h6 M10 22h4"}
    }

    ''' <summary>Maakt een icoon op basis van een Lucide-naam. Onbekende namen leveren
    ''' een lege, even grote placeholder zodat de layout intact blijft.</summary>
    Public Function Maak(naam As String, Optional grootte As Double = 18, Optional kleur As String = "") As Control

        ' The table was built with StringComparer.OrdinalIgnoreCase, so "PDF", "Pdf" and "pdf" all
        ' find the same entry. A Nothing name is not treated as unknown, because
        ' Dictionary.TryGetValue throws ArgumentNullException for a null key.
        Dim padGegevens As String = Nothing
        If Not Paden.TryGetValue(naam, padGegevens) Then

            ' The Border has no child and no background, so nothing is drawn. It still takes up
            ' grootte by grootte, for example 18x18 by default, so a row of icons and labels keeps
            ' the same spacing when one name is missing.
            Return New Border With {.Width = grootte, .Height = grootte, .VerticalAlignment = VerticalAlignment.Center}
        End If

        ' The path data is written for a 24x24 grid, so the Path is fixed at that size and the
        ' Viewbox does all the scaling. StrokeThickness is in grid units and scales with it: at
        ' the default grootte of 18, the drawn line is 2 * 18 / 24 = 1.5 pixels wide. Each call
        ' parses the string again, so every icon gets its own Geometry instance.
        Dim pad As New Path With {
            .Data = Geometry.Parse(padGegevens),
            .StrokeThickness = 2,
            .StrokeLineCap = PenLineCap.Round,
            .StrokeJoin = PenLineJoin.Round,
            .Width = 24, .Height = 24
        }
        ' A value of Nothing counts the same as "" here, because VB string comparison treats
        ' Nothing as an empty string. Either one leads to the Foreground binding. The fallback
        ' brush applies when there is no TemplatedControl ancestor, for example when the icon sits
        ' directly in a panel.
        If kleur <> "" Then
            ' A fixed brush is set once and does not follow later Foreground changes of the host,
            ' such as hover or disabled states. Callers that need the icon to change colour with
            ' its host should leave kleur empty.
            pad.Stroke = Thema.Borstel(kleur)
        Else
            ' Volgt de foreground-kleur van de omliggende bedieningseenheid, zodat de
            ' icoon mee verandert als knop of label van kleur wordt voorzien.
            pad.Bind(Shape.StrokeProperty, New Binding("Foreground", BindingMode.Default) With {
            .RelativeSource = New RelativeSource(RelativeSourceMode.FindAncestor) With {.AncestorType = GetType(TemplatedControl)},
            .FallbackValue = Thema.Borstel("#5B6470")
        })
        End If

        ' Width and Height are equal and Stretch is Uniform, so the square 24x24 Path fills the
        ' Viewbox exactly with a scale factor of grootte / 24. For example, grootte 32 scales the
        ' icon by about 1.333, and grootte 12 scales it by 0.5.
        Return New Viewbox With {.Child = pad, .Width = grootte, .Height = grootte, .Stretch = Stretch.Uniform, .VerticalAlignment = VerticalAlignment.Center}
    End Function

End Module
