' Provides the offer view's text dialogs and two bulk line actions: releasing the posting of
' chosen lines, translating the units of editable lines, editing the begin and end texts with
' their Word paths, and managing the stored standard texts. Every routine reports through the
' shared _melding label instead of throwing. Edits only change the in-memory _offerte and set
' _gewijzigd. Releasing a posting is refused while that flag is set, so the offer must be saved
' first. Dialogs are built in code and shown via Dialoog, where button index 1 is always the
' confirming choice.
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports Avalonia.Media
Imports PrivoNix.Documenten
Imports PrivoNix.Offertes

Partial Public Class OfferteView
	Inherits UserControl
	Implements IHerkenbaar, ILaadbaar

	''' <summary>Annuleert de doorboeking van de gekozen lijnen, zodat je ze opnieuw kan doorboeken.
	''' Het document waar ze naartoe gingen, verandert niet.</summary>
	Private Async Function DoorboekingVerwijderenAsync() As Task
		Dim uitgekozen = GekozenBlok()
		If uitgekozen.Count = 0 Then
			_melding.Text = "Kies eerst de lijnen die opnieuw doorgeboekt mogen worden (een titel neemt alles eronder mee)."
			Return
		End If
		If _gewijzigd Then
			_melding.Text = "Bewaar de offerte eerst; daarna kan je de doorboeking verwijderen."
			Return
		End If
		' Rows with a negative SeqNr are dropped, so only lines with a sequence number of zero or
		' more reach the service calls below.
		Dim volgnummers = (From rij In uitgekozen Select rij.Lijn.SeqNr).Where(Function(s) s >= 0).ToList
		Try
			' The service is asked first how many of these lines are posted. A count of zero ends
			' here with a message and shows no dialog.
			Dim aantal = Await _diensten.Offertes.DoorgeboektAsync(_id, volgnummers)
			If aantal = 0 Then
				_melding.Text = "Geen van de gekozen lijnen is doorgeboekt."
				Return
			End If
			' Index 1 is "Verwijderen"; any other result, including closing the dialog, leaves
			' everything unchanged. The verb follows the count, so with aantal 1 the singular "is"
			' is used.
			If (Await Dialoog.VraagAsync(Me.Vanaf, "Doorboeking verwijderen?",
					VertaalFuncties.VtF($"{aantal} van de gekozen lijnen {If(aantal = 1, VertaalFuncties.Vt("is", "ww"), VertaalFuncties.Vt("zijn", "ww"))} al doorgeboekt. De doorboeking verwijderen, zodat je ze opnieuw kan doorboeken? Het document waar ze naartoe gingen, verandert niet."),
					{"Annuleren", "Verwijderen"})) <> 1 Then Return
			Dim vrijgegeven = Await _diensten.Offertes.DoorboekingVrijgevenAsync(_id, volgnummers)
			' Reports vrijgegeven, the number actually released, which can differ from aantal.
			_melding.Text = VertaalFuncties.VtF($"Doorboeking verwijderd bij {vrijgegeven} {If(vrijgegeven = 1, VertaalFuncties.Vt("lijn", "aantal"), VertaalFuncties.Vt("lijnen", "aantal"))}.")
		Catch ex As Exception
			' Failures from any of the three awaited calls land here. Only the message is shown,
			' and a release that partly succeeded is not undone.
			_melding.Text = VertaalFuncties.Vt("Doorboeking verwijderen lukte niet: ") & ex.Message
		End Try
	End Function

	''' <summary>Vertaalt de eenheid van elke bewerkbare lijn van de "van"-taal naar de "naar"-taal.
	''' Geeft het aantal lijnen dat veranderde.</summary>
	Private Async Function VertaalEenhedenAsync(vanTaal As Integer, naarTaal As Integer) As Task(Of Integer)
		' Languages are compared after Documenttaal.OfNederlands, so two codes that map to the
		' same value count as equal and nothing is translated. It also returns 0 when no offer is
		' loaded.
		If _offerte Is Nothing OrElse Documenttaal.OfNederlands(vanTaal) = Documenttaal.OfNederlands(naarTaal) Then Return 0
		Dim eenheden As List(Of Eenheidvertaling)
		Try
			' On failure this returns 0 just like "nothing changed", so callers can only tell the
			' two apart by the message.
			eenheden = Await _diensten.Artikelen.EenhedenAsync
		Catch ex As Exception
			_melding.Text = VertaalFuncties.Vt("De eenheden vertalen lukte niet: ") & ex.Message
			Return 0
		End Try
		Dim veranderd = 0
		' Only rows with MagBewerken are touched, and the count rises only when the unit really
		' differs. For example, three editable rows where one unit already matches give 2.
		For Each rij In _rijen.Where(Function(x) x.MagBewerken)
			Dim nieuw = Documenttaal.VertaalEenheid(rij.Lijn.Eenheid, vanTaal, naarTaal, eenheden)
			If nieuw <> rij.Lijn.Eenheid Then
				rij.Lijn.Eenheid = nieuw
				veranderd += 1
			End If
		Next
		' NaActie runs only when at least one unit changed.
		If veranderd > 0 Then NaActie()
		Return veranderd
	End Function

	''' <summary>De dialoog waarin je de begin- en eindtekst van deze offerte invult: de tekst boven en
	''' onder de offerte op de afdruk, met eventueel een Word-document aan het begin en einde.
	''' Als er niet bewerkt mag worden, kan je enkel lezen.</summary>
	Private Async Function TekstenAsync(bewerk As Boolean) As Task
		' _offerte is used without a Nothing check, so the caller must have an offer loaded.
		Dim offerte = _offerte
		Dim begintekst = TekstVak(offerte.BeginTekst, bewerk)
		Dim eindtekst = TekstVak(offerte.EindTekst, bewerk)
		Dim wordBegin As New TextBox With {
			.Text = offerte.WordBegin,
			.MaxLength = 100,
			.IsReadOnly = Not bewerk,
			.Watermark = "pad naar een Word-document (leeg = geen)"
		}
		Dim wordEind As New TextBox With {
			.Text = offerte.WordEind,
			.MaxLength = 100,
			.IsReadOnly = Not bewerk,
			.Watermark = "pad naar een Word-document (leeg = geen)"
		}
		Dim deel As New StackPanel With {.Spacing = 8}
		Dim uitleg = Kaart.CreateTextBlock("Zoals het tabblad Tekst van een offerte in TALTENIX: de tekst boven en onder de offerte op de afdruk.", {"Muted"})
		uitleg.TextWrapping = TextWrapping.Wrap
		deel.Children.Add(uitleg)
		deel.Children.Add(TekstBlok("Begintekst", begintekst, False, bewerk))
		deel.Children.Add(TekstBlok("Eindtekst", eindtekst, True, bewerk))
		deel.Children.Add(Kaart.CreateTextBlock("Word-documenten (optioneel)", {"FieldLabel"}))
		deel.Children.Add(WordRij("Begin", wordBegin, bewerk))
		deel.Children.Add(WordRij("Einde", wordEind, bewerk))
		' In read-only mode the only button is "Sluiten" at index 0, so the result can never be 1.
		Dim knoppen = If(bewerk, {"Annuleren", "Overnemen"}, {"Sluiten"})
		Dim uitkomst = Await Dialoog.ToonAsync(Me.Vanaf, "Begin- en eindtekst",
			New ScrollViewer With {.Content = deel, .MaxHeight = 640}, 760, knoppen)
		Dim gesloten = Not (uitkomst = 1)
		' Returns without changes when the dialog is not confirmed, when it is read-only, or when
		' nothing differs. A null Text counts as empty. Texts are compared as they are, but Word
		' paths are compared after trimming, so a path that only gained spaces counts as
		' unchanged.
		If gesloten OrElse Not bewerk OrElse
		   ((If(begintekst.Text, "") = offerte.BeginTekst) AndAlso (If(eindtekst.Text, "") = offerte.EindTekst) AndAlso
			(If(wordBegin.Text, "").Trim = offerte.WordBegin) AndAlso (If(wordEind.Text, "").Trim = offerte.WordEind)) Then
			Return
		End If
		' The values are written straight into the offer and are not saved. _gewijzigd then blocks
		' a posting release until the offer is saved.
		offerte.BeginTekst = If(begintekst.Text, "")
		offerte.EindTekst = If(eindtekst.Text, "")
		offerte.WordBegin = If(wordBegin.Text, "").Trim
		offerte.WordEind = If(wordEind.Text, "").Trim
		_gewijzigd = True
		ToonTekstKnop()
		_melding.Text = "Begin- of eindtekst aangepast. Niet bewaard."
	End Function

	''' <summary>De lijst met standaardteksten voor het begin of het einde, met nieuw, bewaren en verwijderen.
	''' Geeft de tekst terug die gebruikt moet worden, of Nothing.</summary>
	Private Async Function StandaardtekstenAsync(eind As Boolean, huidig As String) As Task(Of String)
		Dim lijst As List(Of Standaardtekst)
		Try
			' Loads the end list when eind is True and the begin list otherwise. On failure it
			' returns Nothing, the same as a cancel.
			lijst = Await _diensten.Offertes.StandaardtekstenAsync(eind)
		Catch ex As Exception
			_melding.Text = VertaalFuncties.Vt("Standaardteksten lezen lukte niet: ") & ex.Message
			Return Nothing
		End Try
		Dim kies As New ListBox With {.ItemsSource = lijst, .Height = 300, .Width = 220}
		Dim omschrijvingVak As New TextBox With {.MaxLength = 20, .Watermark = "korte omschrijving"}
		Dim inhoud As New TextBox With {.AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap, .Height = 260, .VerticalContentAlignment = VerticalAlignment.Top}
		Dim melding = Kaart.CreateTextBlock("", {"Muted"})
		' gekozen is shared by all the handlers below. When it is Nothing, saving sends Id 0 and
		' so creates a new standard text instead of updating one.
		Dim gekozen As Standaardtekst = Nothing
		AddHandler kies.SelectionChanged, Sub()
											  ' Selecting an item copies its fields into the
											  ' editors. When the selection is cleared, gekozen
											  ' becomes Nothing but the editors keep their text.
											  gekozen = TryCast(kies.SelectedItem, Standaardtekst)
											  If gekozen IsNot Nothing Then omschrijvingVak.Text = gekozen.Omschrijving : inhoud.Text = gekozen.Tekst
										  End Sub
		' Reloads the list and reselects by id. Reselecting fires SelectionChanged, so gekozen and
		' the editors follow the saved record. When no item has that id, nothing is selected.
		Dim herlaad = Async Function(id As Integer)
							  lijst = Await _diensten.Offertes.StandaardtekstenAsync(eind)
							  kies.ItemsSource = lijst
							  kies.SelectedItem = lijst.FirstOrDefault(Function(x) x.Id = id)
						  End Function

		Dim nieuw As New Button With {.Content = "Nieuw"}
		Dim nieuwMetTekst As New Button With {.Content = "Nieuw met de huidige tekst"}
		Dim bewaar As New Button With {.Content = "Bewaren"}
		Dim verwijder As New Button With {.Content = "Verwijderen"}
		For Each knop In {nieuw, nieuwMetTekst, bewaar, verwijder} : knop.Classes.Add("Secondary") : Next
		AddHandler nieuw.Click, Sub()
									' Clearing the selection fires the handler with Nothing, which
									' leaves the editors alone. They are emptied explicitly right
									' after.
									gekozen = Nothing : kies.SelectedItem = Nothing
									omschrijvingVak.Text = "" : inhoud.Text = ""
									omschrijvingVak.Focus()
								End Sub
		AddHandler nieuwMetTekst.Click, Sub()
									   gekozen = Nothing : kies.SelectedItem = Nothing
									   ' Starts a new entry prefilled with huidig, the text the
									   ' caller passed in.
									   omschrijvingVak.Text = "" : inhoud.Text = huidig
									   omschrijvingVak.Focus()
								   End Sub
		AddHandler bewaar.Click, Async Sub()
									 Dim naam = If(omschrijvingVak.Text, "").Trim()
									 If naam.Length = 0 Then
										 melding.Text = VertaalFuncties.Vt("Vul een korte omschrijving in.") : Return
									 End If
									 Try
										 ' The returned id is used for the reload. For a new text
										 ' this makes the fresh record selected, so a second save
										 ' updates it instead of creating a duplicate.
										 Dim nieuweId = Await _diensten.Offertes.BewaarStandaardtekstAsync(eind, New Standaardtekst With {.Id = If(gekozen?.Id, 0), .Omschrijving = naam, .Tekst = If(inhoud.Text, "")})
										 Await herlaad(nieuweId)
										 melding.Text = VertaalFuncties.Vt("Standaardtekst bewaard.")
									 Catch ex As Exception
										 melding.Text = VertaalFuncties.Vt("Bewaren lukte niet: ") & ex.Message
									 End Try
								 End Sub
		AddHandler verwijder.Click, Async Sub()
										If gekozen Is Nothing Then
											melding.Text = VertaalFuncties.Vt("Kies eerst een standaardtekst.") : Return
										End If
										If Not (Await Dialoog.VraagAsync(Me.Vanaf, "Standaardtekst verwijderen?",
											VertaalFuncties.VtF($"De standaardtekst ""{gekozen.Omschrijving}"" wordt weggegooid. De offertes waar hij in staat, veranderen niet."),
											{"Annuleren", "Verwijderen"})).Equals(1) Then Return
										Try
											Await _diensten.Offertes.VerwijderStandaardtekstAsync(eind, gekozen.Id)
											' The state is reset before herlaad(0), so the deleted
											' item is not reselected.
											gekozen = Nothing : omschrijvingVak.Text = "" : inhoud.Text = ""
											Await herlaad(0)
											melding.Text = VertaalFuncties.Vt("Standaardtekst verwijderd.")
										Catch ex As Exception
											melding.Text = VertaalFuncties.Vt("Verwijderen lukte niet: ") & ex.Message
										End Try
									End Sub

		Dim rechts As New StackPanel With {.Spacing = 6}
		rechts.Children.Add(omschrijvingVak)
		rechts.Children.Add(inhoud)
		Dim knoppenrij As New WrapPanel With {.ItemSpacing = 6, .LineSpacing = 6}
		For Each knop In {nieuw, nieuwMetTekst, bewaar, verwijder}
			knoppenrij.Children.Add(knop)
		Next
		rechts.Children.Add(knoppenrij)
		rechts.Children.Add(melding)
		' The list takes its natural width, a 12-pixel gap follows, and the editors fill the rest.
		Dim deelvenster As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,12,*")}
		deelvenster.Children.Add(kies)
		Grid.SetColumn(rechts, 2)
		deelvenster.Children.Add(rechts)
		Dim kop = If(eind, "Standaardteksten voor het einde", "Standaardteksten voor het begin")
		Dim uitkomst = Await Dialoog.ToonAsync(Me.Vanaf, kop, deelvenster, 760, {"Annuleren", "Deze tekst gebruiken"})
		If uitkomst <> 1 Then Return Nothing
		' Returns the text in the editor, even if it was never saved. Empty text yields Nothing,
		' the same as cancelling.
		Return If(String.IsNullOrEmpty(inhoud.Text), Nothing, inhoud.Text)
	End Function
End Class
