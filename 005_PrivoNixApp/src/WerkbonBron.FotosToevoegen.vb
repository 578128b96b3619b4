' Lets the user attach photos to the current work order. A file picker collects the files, then
' each file is read fully into memory, checked against MaxFotoGrootte and passed to the work-order
' service. Afterwards the photo list and a status message are refreshed. Attaching needs a current
' work order number, and storing also needs _magBewaren.
Imports Avalonia.Controls
Imports Avalonia.Media
Imports Avalonia.Platform.Storage
Imports PrivoNix.Data
Imports PrivoNix.Documenten

Partial Public Class WerkbonBron
    Inherits DocumentBron


    ' ================================================================================
    ' FOTO'S BIJ WERKBON
    ' ================================================================================

    ''' <summary>Opent een bestandsdialoog om één of meer foto's aan de huidige werkbon toe te voegen.</summary>
    Private Async Function KiesFotosAsync() As Task
        Dim tl = TopLevel.GetTopLevel(_fotoToevoegen)
        ' The top level supplies the storage provider, so without a window or a current number
        ' nothing can be attached.
        If tl Is Nothing OrElse _huidigNummer = "" Then Return

        Dim bestanden = Await tl.StorageProvider.OpenFilePickerAsync(New FilePickerOpenOptions With {
            .Title = VtF($"Foto's bij werkbon {_huidigNummer}"),
            .AllowMultiple = True,
            .FileTypeFilter = {
                New FilePickerFileType("Foto's") With {.Patterns = {"*.jpg", "*.jpeg", "*.png", "*.gif", "*.bmp", "*.heic", "*.webp"}},
                FilePickerFileTypes.All
            }
        })

        ' A cancelled dialog yields no files, so nothing is stored or reloaded.
        If bestanden Is Nothing OrElse bestanden.Count = 0 Then Return

        Await VoegFotosToeAsync(bestanden)
    End Function

    ''' <summary>Leest elke geselecteerde bestand en voegt het toe als foto aan de werkbon.
    ''' Bestanden groter dan 25 MB worden overgeslagen.</summary>
    Private Async Function VoegFotosToeAsync(bestanden As IEnumerable(Of IStorageFile)) As Task
        If _huidigNummer = "" OrElse Not _magBewaren Then Return

        ' Captured once so every file in this batch goes to the same work order, even if
        ' _huidigNummer changes during the awaits.
        Dim nummer = _huidigNummer
        Dim overgeslagen As New List(Of String)
        Dim toegevoegd = 0

        For Each bestand As IStorageFile In bestanden
            Try
                Dim bytes As Byte()
                Using bron = Await bestand.OpenReadAsync()
                    Using geheugen As New IO.MemoryStream()
                        Await bron.CopyToAsync(geheugen)
                        bytes = geheugen.ToArray()
                    End Using
                End Using

                ' The size is checked only after the whole file is already in memory.
                If bytes.Length > MaxFotoGrootte Then
                    overgeslagen.Add(VtF($"{bestand.Name}: groter dan 25 MB"))
                    Continue For
                End If

                ' An empty string means success, and any other text is the reason the photo was
                ' refused.
                Dim fout = Await Diensten.Werkbonnen.FotoToevoegenAsync(nummer, bestand.Name, bytes)
                If fout = "" Then
                    toegevoegd += 1
                Else
                    overgeslagen.Add(fout)
                End If
            Catch ex As Exception
                ' A failing file is reported and the loop continues with the next one.
                overgeslagen.Add($"{bestand.Name}: {ex.Message}")
            End Try
        Next

        Await LaadFotosAsync(True)

        ' With failures, the message lists them, prefixed by the added count if any. With no
        ' failures and nothing added, the message stays unchanged.
        If overgeslagen.Count > 0 Then
            _fotoMelding.Text = If(toegevoegd > 0, VtF($"{toegevoegd} toegevoegd. "), "") & Vt("Niet toegevoegd: ") & String.Join("; ", overgeslagen)
        ElseIf toegevoegd > 0 Then
            _fotoMelding.Text = If(toegevoegd = 1, "1 foto toegevoegd.", VtF($"{toegevoegd} foto's toegevoegd."))
        End If
    End Function


    Public Overrides Async Function BewerkLijnAsync(vanaf As Control, doc As Verkoopdocument, lijn As DocumentLijn) As Task(Of Boolean)
        ' Uren: open de multi-regel invoer-popup.
        If lijn.IsUren AndAlso Not lijn.IsDoorgeboekt Then
            Dim resultaat = Await UrenAsync(vanaf, doc, lijn)
            ' True only when the popup returned a result. Cancelled popups and all other lines
            ' give False.
            Return resultaat IsNot Nothing
        End If
        Return False
    End Function


End Class
