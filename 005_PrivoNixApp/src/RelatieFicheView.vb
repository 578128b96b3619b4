' Saves the relation record edited in this Avalonia control and reports the outcome to the user. A
' failed VAT check stops the save at once. When another relation already has the same normalized
' VAT number, the user must confirm before anything is stored. The filled-in record is then saved
' and reloaded, the form is refilled, and panels are built on the first save. If the address
' changed while the km field kept its loaded value, a route distance is computed afterwards.
Imports Avalonia.Controls
Imports Avalonia.Media
Imports PrivoNix.Relaties

Partial Public Class RelatieFicheView
    Inherits UserControl

    Private Async Function BewaarAsync() As Task
        Dim btwCode = ControleerBtw()
        ' A non-empty code from ControleerBtw blocks saving; focus goes to the number box when
        ' TxtBtwFout is shown, otherwise to the code list.
        If btwCode <> "" Then
            Await NietBewaardAsync(btwCode, If(FindControl(Of TextBlock)("TxtBtwFout").IsVisible,
                                               CType(FindControl(Of TextBox)("TxtBtw"), Control),
                                               CType(FindControl(Of ComboBox)("CmbBtwCode"), Control)))
            Return
        End If

        Dim bewaarKnop = FindControl(Of Button)("BtnBewaar")
        ' Disabled across the awaits so a second click cannot start another save; Finally resets
        ' it from _magBewaren, also after each early Return.
        bewaarKnop.IsEnabled = False
        Try

            Dim btwNr = RelatieRegels.NormaalBtw(Lees("TxtBtw"))
            ' Checks only numbers longer than four characters, and only for a new record (Id 0) or
            ' a changed number; the record's own Id is filtered out.
            If btwNr.Length > 4 AndAlso
               (_fiche.Id = 0 OrElse btwNr <> RelatieRegels.NormaalBtw(_fiche.Btw)) Then
                Dim bestaande = (Await _diensten.Relaties.MetBtwAsync(btwNr)).
                    Where(Function(r) r.Id <> _fiche.Id).
                    ToList()
                If bestaande.Count > 0 Then
                    Dim toch = Await Dialoog.VraagAsync(Me,
                        "Dit btw-nummer bestaat al",
                        VtF($"Het btw-nummer {btwNr} staat al bij:{Environment.NewLine}{String.Join(Environment.NewLine, bestaande.Take(5).Select(Function(r) r.Naam))}{Environment.NewLine}{Environment.NewLine}Meestal is dat dezelfde klant: open die dan in plaats van een tweede aan te maken. Er wordt niets bewaard, tenzij je bewust een tweede relatie met hetzelfde btw-nummer wil."),
                        "Niet bewaren", "Toch bewaren")
                    ' Only the second button, index 1, lets the save go on.
                    If toch <> 1 Then
                        Melding(VtF($"Niet bewaard: het btw-nummer {btwNr} staat al bij {bestaande(0).Naam}."), True)
                        FindControl(Of TextBox)("TxtBtw").Focus()
                        Return
                    End If
                End If
            End If

            Dim fiche = Ingevuld()
            ' Keeps the record as loaded so the address and km can be compared after _fiche is
            ' replaced.
            Dim vorige = _fiche
            Dim resultaat = Await _diensten.Relaties.BewaarAsync(fiche)
            If resultaat.Fout <> "" Then
                Await NietBewaardAsync(resultaat.Fout, Nothing)
                Return
            End If

            ' Must be read before the reload below replaces _fiche with the saved record and its
            ' new Id.
            Dim eerstBewaard = _fiche.Id = 0

            _fiche = Await _diensten.Relaties.HaalAsync(resultaat.Id)
            _id = resultaat.Id

            Vul()
            If eerstBewaard Then
                Await MaakPanelenAsync()
            End If

            FindControl(Of Border)("KaartSnel").IsVisible = False

            Melding((Vt("Bewaard. ") & resultaat.Melding).Trim, False)

            Dim adresWijzigde = eerstBewaard OrElse
                Not (vorige.Straat = _fiche.Straat AndAlso
                     vorige.Postcode = _fiche.Postcode AndAlso
                     vorige.Gemeente = _fiche.Gemeente AndAlso
                     vorige.Land = _fiche.Land)
            ' Example: the address changed and the km field still holds the loaded 12, so a route
            ' is computed; if the user had typed 15, the computation is skipped.
            If adresWijzigde AndAlso fiche.Afstand.GetValueOrDefault() = vorige.Afstand.GetValueOrDefault() Then

                Dim ficheId = _fiche.Id
                Dim labelAfstand = _fiche.Afstand.GetValueOrDefault()
                Afstandberekening.VanzelfBerekenen(_diensten,
                                 Data.Routes.Routeadres.Van(_fiche.Straat, _fiche.Postcode, _fiche.Gemeente, GekozenLandcode()),
                                 ficheId, 0,
                                 labelAfstand,
                                 Sub(nieuw, foute)
                                     ' A km typed in the meantime is not overwritten.
                                     If nieuw.HasValue AndAlso _afstand.Km.GetValueOrDefault() = labelAfstand Then _afstand.Km = nieuw
                                     _afstand.ToonMelding(foute)
                                 End Sub)
            End If

        Catch ex As Exception
            Melding(Vt("Niet bewaard: ") & ex.Message, True)
        Finally
            bewaarKnop.IsEnabled = _magBewaren
        End Try
    End Function

    Private Async Function NietBewaardAsync(reden As String, veld As Control) As Task
        Melding(Vt("Niet bewaard: ") & Vt(reden), True)
        Await Dialoog.VraagAsync(Me, "Niet bewaard",
                                 Vt(reden) & Environment.NewLine & Environment.NewLine &
                                 Vt("Pas het aan en klik opnieuw op Bewaren."),
                                 "OK")
        ' Errors from the service pass Nothing, so focus stays where it is.
        If veld IsNot Nothing Then veld.Focus()
    End Function

End Class
