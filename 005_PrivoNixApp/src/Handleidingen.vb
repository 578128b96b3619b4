''' <summary>
''' Holds the fixed catalogue of manuals and loads their markdown text and images from embedded
''' Avalonia assets under Handleidingen. When French is active, the fr subfolder is tried first and
''' the Dutch asset is the fallback. Lees and LeesBeeld turn a missing asset or a read failure into
''' an empty string or Nothing, so callers never get an exception. Sectie finds the French h2
''' heading for a Dutch one by its position among each version's headings, so both files must list
''' their sections in the same order.
''' </summary>
Public NotInheritable Class Handleidingen

    ''' <summary>
    ''' A Sleutel only yields text when Handleidingen/{Sleutel}.md exists as an asset; otherwise
    ''' Tekst returns an empty string.
    ''' </summary>
    Public Shared ReadOnly Property Alle As IReadOnlyList(Of Handleiding) = New List(Of Handleiding) From {
        New Handleiding With {.Sleutel = "welkom", .Groep = "Aan de slag",
            .Titel = "Welkom in de PRIVONIX", .Icoon = "start",
            .Omschrijving = "Aanmelden, het menu, zoeken, taken, chat en sneltoetsen"},
        New Handleiding With {.Sleutel = "installatie", .Groep = "Aan de slag",
            .Titel = "Installatie en updates", .Icoon = "instellingen",
            .Omschrijving = "Een versie maken, installeren, bijwerken"},
        New Handleiding With {.Sleutel = "implementatie", .Groep = "Aan de slag",
            .Titel = "Plan van aanpak", .Icoon = "project",
            .Omschrijving = "Invoeren per soort bedrijf en sector"},
        New Handleiding With {.Sleutel = "wensen", .Groep = "Aan de slag",
            .Titel = "Wensen en ideeën", .Icoon = "lamp",
            .Omschrijving = "Wensen indienen, stemmen en volgen wat Taltenix ermee doet"},
        New Handleiding With {.Sleutel = "relaties", .Groep = "Dagelijks werk",
            .Titel = "Klanten en leveranciers", .Icoon = "relaties",
            .Omschrijving = "De relatiefiche en alles wat erbij hoort"},
        New Handleiding With {.Sleutel = "verkoop", .Groep = "Dagelijks werk",
            .Titel = "Van offerte tot betaling", .Icoon = "factuur",
            .Omschrijving = "Offertes, bonnen, facturen, Peppol, aanmaningen"},
        New Handleiding With {.Sleutel = "grote-offerte", .Groep = "Dagelijks werk",
            .Titel = "Grote offertes", .Icoon = "offerte",
            .Omschrijving = "Berekenen, goedkeuren, orderbevestiging, werkvoorbereiding"},
        New Handleiding With {.Sleutel = "projecten", .Groep = "Dagelijks werk",
            .Titel = "Projecten en vorderingen", .Icoon = "project",
            .Omschrijving = "Projectanalyse, vorderingsstaten en herziening"},
        New Handleiding With {.Sleutel = "aankoop", .Groep = "Dagelijks werk",
            .Titel = "Aankoop", .Icoon = "bestelbon",
            .Omschrijving = "Bestelbonnen, aankoopfacturen en goedkeuren"},
        New Handleiding With {.Sleutel = "voorraad", .Groep = "Dagelijks werk",
            .Titel = "Voorraad", .Icoon = "voorraad",
            .Omschrijving = "Magazijn, bestelwagens en bestelvoorstel"},
        New Handleiding With {.Sleutel = "onderhoud", .Groep = "Dagelijks werk",
            .Titel = "Onderhoudscontracten", .Icoon = "werkbon",
            .Omschrijving = "Contracten, beurten, indexatie en facturatie"},
        New Handleiding With {.Sleutel = "personeel", .Groep = "Dagelijks werk",
            .Titel = "Planning en uren", .Icoon = "kalender",
            .Omschrijving = "Planbord, uren, personeel en verlof"},
        New Handleiding With {.Sleutel = "dashboards", .Groep = "Dagelijks werk",
            .Titel = "Dashboards", .Icoon = "grafiek",
            .Omschrijving = "Je eigen borden met kerncijfers, grafieken en tabellen"},
        New Handleiding With {.Sleutel = "beheer", .Groep = "Beheer",
            .Titel = "Beheer en extensies", .Icoon = "beheer",
            .Omschrijving = "Artikels, lay-outs, gebruikers, HubSpot, Slack"},
        New Handleiding With {.Sleutel = "boekhouding", .Groep = "Beheer",
            .Titel = "Boekhoudkoppeling", .Icoon = "factuur",
            .Omschrijving = "Exact Online, Yuki, Billit, Octopus: verkoop doorboeken, aankopen binnenhalen"}
    }

    ''' <summary>
    ''' The private constructor blocks instances, since the class offers only shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ' Tekst in de actieve taal. Bestaat er nog geen Franse versie van deze
    ' handleiding, dan wordt de Nederlandse getoond.
    Public Shared Function Tekst(sleutel As String) As String
        If Vertaling.IsFrans Then
            Dim fr = Lees($"Handleidingen/fr/{sleutel}.md")
            ' An empty French file counts as missing, so the Dutch text is used in that case too.
            If fr <> "" Then Return fr
        End If
        Return Lees($"Handleidingen/{sleutel}.md")
    End Function

    ' Altijd de Nederlandse tekst, ongeacht de actieve taal. Samen met
    ' Sectie is dat de koppeling tussen beide versies via de titels van
    ' de h2-koppen.
    Public Shared Function NederlandseTekst(sleutel As String) As String
        Return Lees($"Handleidingen/{sleutel}.md")
    End Function

    ' De Franse tekst, of leeg wanneer die ontbreekt.
    Public Shared Function FranseTekst(sleutel As String) As String
        Return Lees($"Handleidingen/fr/{sleutel}.md")
    End Function

    ' De teksten van de h2-koppen van een handleiding.
    Public Shared Function Koppen(markdown As String) As List(Of String)
        ' Carriage returns are removed before splitting on line feeds, so CRLF and LF files give
        ' the same lines; a Nothing input gives an empty list.
        Dim regels = (If(markdown, "")).Replace(vbCr, "").Split(ChrW(10))
        ' Only lines starting exactly with "## " count. A "### " line fails because its third
        ' character is '#', and an indented heading is skipped. For example, "## Facturen  " gives
        ' "Facturen".
        Return regels.Where(Function(r) r.StartsWith("## ", StringComparison.Ordinal)) _
                     .Select(Function(r) r.Substring(3).Trim()).ToList()
    End Function

    ' De vertaalde kop bij een kop uit de Nederlandse versie. Ontbreekt
    ' de vertaling van de sectie of de handleiding, dan blijft de
    ' Nederlandse tekst staan.
    Public Shared Function Sectie(sleutel As String, kop As String) As String
        ' With Dutch active or an empty heading there is nothing to translate.
        If String.IsNullOrEmpty(kop) OrElse Not Vertaling.IsFrans Then Return kop
        Dim nl = Koppen(NederlandseTekst(sleutel))
        ' Tekst falls back to Dutch when the French file is missing, so fr then equals nl and the
        ' heading comes back unchanged.
        Dim fr = Koppen(Tekst(sleutel))
        ' Matching ignores case; if Dutch headings repeat, the first match wins.
        Dim i = nl.FindIndex(Function(k) String.Equals(k, kop, StringComparison.OrdinalIgnoreCase))
        ' Example: if kop is the second Dutch heading (i = 1) and the French text has three
        ' headings, the second French heading is returned; with only one French heading, kop
        ' stays.
        Return If(i >= 0 AndAlso i < fr.Count, fr(i), kop)
    End Function

    Private Shared Function Lees(pad As String) As String
        Try
            ' Assets are looked up inside the PrivoNix assembly. A missing asset or any read
            ' failure gives "" instead of an exception.
            Dim uri As New Uri($"avares://PrivoNix/{pad}")
            If Not Avalonia.Platform.AssetLoader.Exists(uri) Then Return ""
            Using stream = Avalonia.Platform.AssetLoader.Open(uri)
                Using reader As New IO.StreamReader(stream)
                    ' Each call reads the asset again; nothing is cached.
                    Return reader.ReadToEnd()
                End Using
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Uses the same language fallback as Tekst, but for images under Handleidingen/img; gives
    ''' Nothing when neither version exists.
    ''' </summary>
    Public Shared Function Afbeelding(bestand As String) As Avalonia.Media.Imaging.Bitmap
        If Vertaling.IsFrans Then
            Dim fr = LeesBeeld($"Handleidingen/img/fr/{bestand}")
            If fr IsNot Nothing Then Return fr
        End If
        Return LeesBeeld($"Handleidingen/img/{bestand}")
    End Function

    Private Shared Function LeesBeeld(pad As String) As Avalonia.Media.Imaging.Bitmap
        Try
            Dim uri As New Uri($"avares://PrivoNix/{pad}")
            If Not Avalonia.Platform.AssetLoader.Exists(uri) Then Return Nothing
            Using stream = Avalonia.Platform.AssetLoader.Open(uri)
                ' The Bitmap is built from the stream before the Using block disposes it.
                Return New Avalonia.Media.Imaging.Bitmap(stream)
            End Using
        Catch
            ' A corrupt image that makes the Bitmap constructor throw also ends up as Nothing, the
            ' same as a missing file.
            Return Nothing
        End Try
    End Function

End Class
