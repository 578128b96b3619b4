' Handles the layout panel's user actions: picking an image, taking over the invoice house style,
' showing a PNG preview or opening a PDF preview, editing the template and saving. Each action
' reads the on-screen layout through Lees() and hands it to the house-style service in _diensten.
' Every Huisstijlen call here is wrapped so that its error becomes text in _melding or
' _voorbeeldToestand. Edits land in _stijl and end with Gewijzigd(), while filling controls from
' code is wrapped in _laden = True/False. Saving first stores the BIC, then either removes a
' company's own layout or checks and stores the current one, raising Bewaard on success.
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Media.Imaging
Imports Avalonia.Platform.Storage
Imports PrivoNix.Afdrukken
Imports System.ComponentModel
Imports System.IO

Partial Public Class LayoutPaneel
    Inherits UserControl

#Region "Acties"

    ''' <summary>
    ''' Kies een afbeelding van dit apparaat (png/jpg/gif/bmp/webp) van hoogstens
    ''' maximum bytes. Wat geen PNG of JPEG is, wordt naar PNG omgezet.
    ''' Geeft Nothing wanneer niets bruikbaars gekozen is.
    ''' </summary>
    Private Async Function KiesAfbeeldingAsync(titel As String, maximum As Integer) As Task(Of Byte())
        ' Without a top-level window there is no storage provider to open a picker from, so the
        ' method gives Nothing.
        Dim venster = TopLevel.GetTopLevel(Me)
        If venster Is Nothing Then Return Nothing

        Dim inhoud As IReadOnlyList(Of IStorageFile) = Await venster.StorageProvider.OpenFilePickerAsync(
            New FilePickerOpenOptions With {
                .Title = titel, .AllowMultiple = False,
                .FileTypeFilter = {New FilePickerFileType("Afbeelding") With {
                    .Patterns = {"*.png", "*.jpg", "*.jpeg", "*.gif", "*.webp", "*.bmp"}}}})
        ' Cancelling or choosing nothing ends here with Nothing.
        If inhoud Is Nothing OrElse inhoud.Count = 0 Then Return Nothing

        Dim gevonden As Byte()
        ' Only the first file is read, since AllowMultiple is False, and it is copied whole into
        ' memory so its type can be inspected and its size checked.
        Using stroom = Await inhoud(0).OpenReadAsync()
            Using geheugen As New MemoryStream()
                Await stroom.CopyToAsync(geheugen)
                gevonden = geheugen.ToArray()
            End Using
        End Using

        ' Item1 of the result is compared with MIME types, so any format other than PNG or JPEG is
        ' re-encoded below.
        Dim soort = Mailprogramma.Afbeelding(gevonden)
        If soort.Item1 <> "image/png" AndAlso soort.Item1 <> "image/jpeg" Then
            Try
                Using origineel As New MemoryStream(gevonden)
                    Using plaatje As New Bitmap(origineel)
                        Using omgezet As New MemoryStream()
                            ' Bitmap.Save writes PNG, so a GIF, BMP or WebP leaves here as PNG
                            ' bytes; a file the decoder cannot read lands in the Catch.
                            plaatje.Save(omgezet)
                            gevonden = omgezet.ToArray()
                        End Using
                    End Using
                End Using
            Catch
                _melding.Text = "Dit bestand kan ik niet als afbeelding lezen."
                Return Nothing
            End Try
        End If
        ' The limit is checked after conversion, so it applies to the bytes that will be stored;
        ' with maximum 2097152 the message says 2 MB because 2097152 \ 1048576 = 2, and integer
        ' division would show a 1.5 MB limit as 1.
        If gevonden.Length > maximum Then
            _melding.Text = VertaalFuncties.VtF($"De afbeelding is groter dan {maximum \ (1024 * 1024)} MB: maak ze kleiner.")
            Return Nothing
        End If
        Return gevonden
    End Function

    Private Async Function LogoKiezenAsync() As Task
        ' 2097152 bytes caps the logo at 2 MB.
        Dim logo = Await KiesAfbeeldingAsync("Logo", 2097152)
        If logo Is Nothing Then Return
        ' The logo goes straight into _stijl and the panel is marked changed; nothing is stored
        ' until Bewaren.
        _stijl.Logo = logo
        ToonLogo()
        Gewijzigd()
    End Function

    ''' <summary>
    ''' Neemt logo, kleur, letters, ontwerp, briefpapier en voettekst over van de lay-out van de
    ''' factuur; pas bij Bewaren geldt het.
    ''' </summary>
    Private Async Function NeemHuisstijlOverAsync() As Task
        Dim factuur As Huisstijl
        Try
            factuur = Await _diensten.Huisstijlen.LeesAsync("factuur")
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Laden lukte niet: ") & ex.Message
            Return
        End Try
        ' Starting from the current screen values means only the house-style fields copied here
        ' are replaced, and every other setting on screen stays.
        Dim stijl = Lees()
        stijl.Logo = factuur.Logo : stijl.LogoPositie = factuur.LogoPositie : stijl.LogoHoogte = factuur.LogoHoogte
        stijl.Kleur = factuur.Kleur : stijl.Lettertype = factuur.Lettertype : stijl.Lettergrootte = factuur.Lettergrootte
        stijl.Ontwerp = factuur.Ontwerp : stijl.Briefpapier = factuur.Briefpapier
        stijl.BriefpapierBoven = factuur.BriefpapierBoven : stijl.BriefpapierOnder = factuur.BriefpapierOnder
        stijl.Voettekst = factuur.Voettekst
        ' _laden is True only while Zet() copies _stijl to the controls; the change is then
        ' flagged once with Gewijzigd(), since the taken-over style is not yet saved.
        _laden = True
        _stijl = stijl
        Zet()
        _laden = False
        Gewijzigd()
        _melding.Text = "De huisstijl van de factuur staat in het scherm. Druk op Bewaren om ze te gebruiken."
    End Function

    ''' <summary>Het voorbeeld rechts: het gekozen document met de lay-out zoals ze in het scherm staat.</summary>
    Private Async Sub Toon()
        ' Shown until the service answers; an empty Fout afterwards clears this text.
        _voorbeeldToestand.Text = "voorbeeld maken…"
        Dim uitkomst As LayoutVoorbeeld
        Try
            ' The preview uses the unsaved on-screen layout from Lees(), the chosen document type
            ' and the trimmed number, which is empty when the box is Nothing.
            uitkomst = Await _diensten.Huisstijlen.VoorbeeldAsync(_docSoort, If(_nummer.Text, "").Trim(), Lees())
        Catch ex As Exception
            ' A thrown error becomes a result with only Fout set, so both failure paths end at the
            ' same check below.
            uitkomst = New LayoutVoorbeeld With {.Fout = ex.Message}
        End Try
        _voorbeeldToestand.Text = uitkomst.Fout
        If uitkomst.Fout <> "" Then Return
        Try
            ' The PNG is read fully into memory before decoding, so the Bitmap does not depend on
            ' the file; a read or decode error leaves the previous image in place.
            Using stroom As New MemoryStream(Await File.ReadAllBytesAsync(uitkomst.Png))
                _voorbeeld.Source = New Bitmap(stroom)
            End Using
        Catch
        End Try
        ' The previous preview file is removed and the new path kept, so the panel tracks one
        ' preview file at a time.
        VerwijderStil(_voorbeeldPad) : _voorbeeldPad = uitkomst.Png
    End Sub

    ''' <summary>Het voorbeeld als PDF, in het standaardprogramma.</summary>
    Private Async Function OpenPdfAsync() As Task
        _voorbeeldToestand.Text = "PDF maken…"
        Try
            ' With the extra True argument, the result's Pdf path is what gets opened in the
            ' default program when Fout is empty.
            Dim uitkomst = Await _diensten.Huisstijlen.VoorbeeldAsync(_docSoort, If(_nummer.Text, "").Trim(), Lees(), True)
            _voorbeeldToestand.Text = uitkomst.Fout
            If uitkomst.Fout = "" Then EigenKnopUitvoeren.OpenBestand(uitkomst.Pdf)
        Catch ex As Exception
            _voorbeeldToestand.Text = ex.Message
        End Try
    End Function

#End Region

#Region "Mal"

    ''' <summary>
    ''' Open de sjablooneditor op de huidige lay-out; wat de gebruiker daar
    ''' aanvaardt, wordt het nieuwe sjabloon.
    ''' </summary>
    Private Async Function BewerkSjabloonAsync() As Task
        ' ShowDialog needs a Window owner, so a panel hosted in another kind of top level does
        ' nothing here.
        Dim ouder = TryCast(TopLevel.GetTopLevel(Me), Window)
        If ouder Is Nothing Then Return
        Dim editor = New SjabloonEditor(_diensten, Lees(), If(_nummer.Text, "").Trim(), _docSoort)
        Await editor.ShowDialog(ouder)
        ' Only a non-Nothing Resultaat replaces the template; it sits in _stijl and is stored
        ' later by Bewaren.
        If editor.Resultaat IsNot Nothing Then
            _stijl.Sjabloon = editor.Resultaat
            ToonSjabloon()
            Gewijzigd()
        End If
    End Function

#End Region

    ''' <summary>
    ''' Bewaar de lay-out uit het scherm voor het gekozen bedrijf (0 = hoofdlay-out),
    ''' samen met de BIC, na een controle op ontbrekende gegevens.
    ''' </summary>
    Private Async Function BewaarAsync() As Task
        ' The screen is read once at the start, so every later step checks and stores the same
        ' values.
        Dim stijl = Lees()
        Dim bedrijfId = _bedrijfId
        Dim bedrijf = Bedrijfsnaam(bedrijfId)
        Dim bicUitkomst As (Boolean, Boolean)
        Try
            ' The BIC is saved first: Item1 False stops the whole save, and Item2 True means the
            ' BIC was stored, which triggers Vernieuw(0) at the end.
            bicUitkomst = Await BewaarBicAsync()
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("De BIC is niet bewaard: ") & ex.Message
            Return
        End Try
        If Not bicUitkomst.Item1 Then Return
        ' A company (id above 0) whose own-layout box is unticked follows the main layout, so this
        ' branch either removes its own layout or has no layout to store.
        If bedrijfId > 0 AndAlso Not _eigenVoorBedrijf.IsChecked.GetValueOrDefault() Then
            ' Dit bedrijf volgt de hoofdlay-out: een eigen lay-out wordt weggedaan.
            If _eigenBedrijven.Contains(bedrijfId) Then
                ' VraagAsync returns the index of the chosen button; only 1, Weg doen, goes on to
                ' the delete.
                If Not Await Dialoog.VraagAsync(Me, "Eigen lay-out weg",
                    VertaalFuncties.VtF($"{bedrijf} volgt dan weer de hoofdlay-out. De eigen lay-out blijft bij Vorige versies, zodat je ze later kan terugzetten."),
                    {"Annuleren", "Weg doen"}) = 1 Then Return
                Try
                    Await _diensten.Huisstijlen.VerwijderAsync(HuidigeSleutel())
                Catch ex As Exception
                    _melding.Text = VertaalFuncties.Vt("Niet bewaard: ") & ex.Message
                    Return
                End Try
                ' After the delete, the company leaves the set of companies with their own layout,
                ' and the picker and context are redrawn.
                _eigenBedrijven.Remove(bedrijfId)
                VulBedrijfKeuze()
                ToonContext()
                _melding.Text = VertaalFuncties.VtF($"Bewaard. {bedrijf} volgt weer de hoofdlay-out.")
                RaiseEvent Bewaard(Me, EventArgs.Empty)
            Else
                _melding.Text = If(bicUitkomst.Item2,
                                   "De BIC is bewaard.",
                                   VertaalFuncties.VtF($"{bedrijf} volgt de hoofdlay-out: er is niets te bewaren. Vink Eigen lay-out voor dit bedrijf aan om het een eigen lay-out te geven."))
            End If
            ' This branch never stores a layout, yet the panel counts as unchanged afterwards.
            _gewijzigd = False
            If bicUitkomst.Item2 Then Vernieuw(0)
            Return
        End If
        ' Een lay-out die gebruikt wordt, wordt eerst nagekeken op een paar recente documenten.
        If stijl.Gebruiken OrElse If(stijl.PerBedrijf, New List(Of LayoutBedrijf)()).Any(Function(b) b.Motor = "eigen") Then
            _melding.Text = VertaalFuncties.VtF($"Nakijken met een paar recente documenten…")
            Dim mankerend As List(Of String)
            Try
                ' For the main layout (bedrijfId 0) the check receives -1 instead of 0.
                mankerend = Await _diensten.Huisstijlen.ControleerAsync(
                    _docSoort, stijl, If(bedrijfId > 0, bedrijfId, -1))
            Catch ex As Exception
                ' A failed check is shown as one missing item, so the user can still choose to
                ' save.
                mankerend = New List(Of String) From {VertaalFuncties.Vt("Nakijken lukte niet: ") & ex.Message}
            End Try
            _melding.Text = ""
            If mankerend.Count > 0 Then
                Dim uitleg As String = VertaalFuncties.Vt("Met deze lay-out:") &
                    vbLf & String.Join(vbLf, mankerend.Select(Function(p) "• " & VertaalFuncties.Vt(p))) &
                    vbLf & vbLf &
                    If(_soort.Sleutel = "factuur",
                       VertaalFuncties.Vt("Een factuur moet wettelijk onder meer het nummer, de datum, je btw-nummer, de klant en het totaal vermelden."),
                       VertaalFuncties.VtF($"Op een {WoordT()} horen minstens het nummer en de {RelatieT()}."))
                ' Button 0 is Toch bewaren; any other answer returns without saving.
                If Await Dialoog.VraagAsync(Me,
                    VertaalFuncties.VtF($"Er ontbreekt iets op de {WoordT()}"),
                    uitleg,
                    {"Toch bewaren", "Terug om aan te passen"}) <> 0 Then Return
            End If
        End If
        Try
            Await _diensten.Huisstijlen.BewaarAsync(HuidigeSleutel(), stijl)
        Catch ex As Exception
            _melding.Text = VertaalFuncties.Vt("Niet bewaard: ") & ex.Message
            Return
        End Try
        _stijl = stijl
        ' Saving the main layout refreshes _hoofd with stijl.Kopie(), and a company saved for the
        ' first time joins _eigenBedrijven and the picker.
        If bedrijfId = 0 Then
            _hoofd = stijl.Kopie()
        ElseIf Not _eigenBedrijven.Contains(bedrijfId) Then
            _eigenBedrijven.Add(bedrijfId)
            VulBedrijfKeuze()
        End If
        ' Het vinkje en het tabje opnieuw laten zetten.
        _laden = True
        ZetBedrijven()
        ToonContext()
        _laden = False
        _gewijzigd = False
        ' The message follows Gebruiken: when it is off, printing keeps the existing layout until
        ' the top checkbox is ticked.
        If bedrijfId > 0 Then
            _melding.Text = If(stijl.Gebruiken,
                               VertaalFuncties.VtF($"Bewaard. {SoortNaamT()} van {bedrijf}: vanaf nu met deze eigen lay-out (op elke pc)."),
                               VertaalFuncties.VtF($"Bewaard. {SoortNaamT()} van {bedrijf} blijft met de Crystal-lay-out van TALTENIX tot je het vinkje bovenaan aanzet."))
        Else
            _melding.Text = If(stijl.Gebruiken,
                               VertaalFuncties.VtF($"Bewaard. {SoortNaamT()}: vanaf nu met deze lay-out (op elke pc)."),
                               VertaalFuncties.Vt("Bewaard. Het afdrukken blijft met de Crystal-lay-out van TALTENIX tot je het vinkje bovenaan aanzet."))
        End If
        If bicUitkomst.Item2 Then Vernieuw(0)
        ' Bewaard is raised only after a successful store, here or in the remove branch.
        RaiseEvent Bewaard(Me, EventArgs.Empty)
    End Function

End Class
