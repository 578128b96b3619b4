' Loads the TaltenixMobile planning for the board's period and merges it into the board this view
' shows. The connection comes from the sync registration, or from stored settings with the key and
' password decrypted. Missing employees are looked up and added, matching items are added, and the
' board choice list is rebuilt. After each service lookup the code checks that `_bord` is still
' the same board, so a stale result is dropped.
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Input
Imports Avalonia.Media
Imports PrivoNix.App.Avalonia
Imports PrivoNix.Contract
Imports PrivoNix.Data
Imports PrivoNix.Logica
Imports PrivoNix.Uren
Imports PrivoNix.Utils
Partial Public Class PlanbordView
    Inherits UserControl

    ''' <summary>
    ''' Falls back to the settings only when the sync registration is not complete; the stored
    ''' values are used as they are.
    ''' </summary>
    Private Async Function TaltenixMobileVerbindingAsync() As Task(Of TaltenixMobileVerbinding)
        Dim mobiel = Await _diensten.TaltenixMobile.SyncAanmeldingAsync()
        If Not mobiel.IsVolledig Then
            Dim inst = Instellingen.Huidig
            mobiel = New TaltenixMobileVerbinding With {
                .Bedrijf = inst.TaltenixMobileBedrijf,
                .Gebruiker = inst.TaltenixMobileGebruiker,
                .Sleutel = Instellingen.Ontsleutel(inst.TaltenixMobileSleutelVersleuteld),
                .Wachtwoord = Instellingen.Ontsleutel(inst.TaltenixMobileWachtwoordVersleuteld)
            }
        End If
        Return mobiel
    End Function


    ''' <summary>
    ''' The period covers `Dagen` days including `Van`: `Van` on the 1st with 7 days ends on the
    ''' 7th.
    ''' </summary>
    Private Async Function TaltenixMobileAsync(bord As Planbord) As Task
        Try
            Dim mobiel = Await TaltenixMobileVerbindingAsync()

            ' Haal de planning van TaltenixMobile op voor de periode van het bord.
            Dim planning = Await _diensten.TaltenixMobilePlanning.PlanningAsync(Instellingen.Huidig.CloudRechtstreeks, mobiel,
                                                                             bord.Van,
                                                                             bord.Van.AddDays(bord.Dagen - 1))

            ' Controleer dat het nog hetzelfde bord is.
            If bord IsNot _bord Then
                Exit Function
            End If

            ' Voeg de TaltenixMobile-planning toe aan het bord.
            ' Selecteer de medewerkers van de planning die nog niet op dit bord staan.
            Dim opHetBord = bord.Medewerkers.Select(Function(m) m.Item1).ToHashSet
            ' Employees are taken from both the items and the boards' member lists; `Distinct`
            ' keeps each id once for the name lookup.
            Dim nietOpHetBord = planning.Items.Select(Function(x) x.MedewerkerId).
                Concat(planning.Borden.SelectMany(Function(b) b.Medewerkers)).
                Where(Function(id) Not opHetBord.Contains(id)).
                Distinct.
                ToList
            If nietOpHetBord.Any Then
                ' Zoek de namen van deze medewerkers erbij.
                Dim bijTeVoegen = Await _diensten.Planbord.MedewerkersAsync(nietOpHetBord)
                If bord IsNot _bord Then
                    Exit Function
                Else
                    ' The whole list is re-sorted on `Item2`, and `opHetBord` is rebuilt so that
                    ' items of the added employees pass the filter below.
                    bord.Medewerkers = (bord.Medewerkers.Concat(bijTeVoegen).OrderBy(Function(m) m.Item2)).ToList
                    opHetBord = bord.Medewerkers.Select(Function(m) m.Item1).ToHashSet
                End If
            End If
            ' Items of employees that are still not on the board are left out.
            bord.Items.AddRange(planning.Items.Where(Function(x) opHetBord.Contains(x.MedewerkerId)))

            ' Vul de keuzelijst met de borden van TaltenixMobile.
            Dim gekozenBord = TryCast(_bordKeuze.SelectedItem, PlanbordBord)
            ' The code is kept so the same board stays selected after `ItemsSource` is replaced;
            ' without a match the first entry is chosen.
            Dim bordCode = gekozenBord?.Code
            _cmBorden = planning.Borden
            If _cmBorden.Any Then
                Dim borden As New List(Of Object) From {"Alle medewerkers"}
                borden.AddRange(_cmBorden)
                _bordKeuze.ItemsSource = borden
                _bordKeuze.SelectedItem = If(_cmBorden.FirstOrDefault(Function(a) a.Code = bordCode), borden(0))
            End If
            ' With no boards, the previous list stays in place but is hidden.
            _bordKeuze.IsVisible = _cmBorden.Any

            ' Teken de items.
            Teken()

            ' Toon eventuele meldingen van TaltenixMobile.
            Dim meldingen = planning.Meldingen.ToList
            If planning.NietGekoppeld.Count > 0 Then
                ' At most six names are listed; with nine, three are reported as "others".
                meldingen.Add(VtF($"Niet gekoppeld aan een TALTENIX-medewerker (niet op het bord): {String.Join(", ", planning.NietGekoppeld.Take(6))}") &
                    If(planning.NietGekoppeld.Count > 6, VtF($" en {planning.NietGekoppeld.Count - 6} anderen"), "") & ".")
            End If
            If meldingen.Count > 0 Then
                Melding(Vt("TaltenixMobile: ") & String.Join(" ", meldingen), True)
            End If
        Catch ex As Exception
            ' Any failure ends up here as a message, and the board keeps what it had before.
            Melding(Vt("Planning van TaltenixMobile niet geladen: ") & ex.Message, True)
        End Try
    End Function


End Class
