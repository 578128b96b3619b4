' Shows one price agreement for a customer inside an Avalonia user control, and lets the user edit
' its description and article lines and then save, relink or delete it through the services object
' passed in. The panel starts with a loading placeholder. On its first attachment to the visual
' tree, LaadAsync decides what to show: a not-found text, the empty-state screen, a customer
' picker, or the full editor built by Bouw. Article lines live in _rijen, which is bound to the
' grid. Row edits raise events that set the unsaved flag and refresh the summary line. Actions
' that change linked customers or prices on the server first pass through NietBewaardAsync, then
' reload the agreement and invoke NaWijziging.
Imports System.Collections.ObjectModel
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Templates
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Documenten
Imports PrivoNix.Relaties

''' <summary>
''' Paneel om een prijsafspraak te raadplegen of aan te maken.
''' Na een wijziging roept het <see cref="NaWijziging"/> op.
''' </summary>
Public Class PrijsafspraakPaneel
	Inherits UserControl

	''' <summary>
	''' Services used for every rights check, search and load/save call of the agreement.
	''' </summary>
	Private ReadOnly _diensten As Diensten
	''' <summary>
	''' Customer the panel was opened for, where 0 means none. It decides whether a missing
	''' agreement leads to the customer picker (0) or to the empty-state screen (non-zero).
	''' </summary>
	Private ReadOnly _relatieId As Integer
	''' <summary>
	''' When embedded, titles use the smaller SectionTitle style and the grid gets a lower maximum
	''' height (460 instead of 620).
	''' </summary>
	Private ReadOnly _ingebed As Boolean
	''' <summary>
	''' Optional callback that receives the header text, for example "Prijsafspraak (3)" for a saved
	''' agreement with three lines, or "Prijsafspraak" when nothing is loaded.
	''' </summary>
	Private ReadOnly _kop As Action(Of String)

	''' <summary>
	''' Rows bound to the grid. BewaarAsync copies their Lijn objects back into the agreement, so
	''' until saving this collection, not _afspraak.Lijnen, holds the edited lines.
	''' </summary>
	Private ReadOnly _rijen As New ObservableCollection(Of AfspraakRij)
	''' <summary>
	''' Status line in the button bar. Gewijzigd reads its text so that the "Niet bewaard" message
	''' is not rewritten on every edit.
	''' </summary>
	Private ReadOnly _melding As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(12, 0, 0, 0)}

	''' <summary>
	''' Number of the loaded agreement; empty for a new, unsaved one or when nothing is loaded.
	''' </summary>
	Private _nummer As String
	''' <summary>
	''' Agreement currently shown, or Nothing before loading, when none exists and after deletion;
	''' most actions exit early on Nothing.
	''' </summary>
	Private _afspraak As Prijsafspraak
	Private _optieAan As Boolean 'staat de optie 'Verkoopprijzen aan de hand van de prijszetting' aan?
	''' <summary>
	''' Unsaved-changes flag. Row and description edits set it; Bouw and deletion reset it.
	''' NietBewaardAsync reads it before any server action that reloads.
	''' </summary>
	Private _gewijzigd As Boolean
	''' <summary>
	''' These controls are created by Bouw and replaced on every rebuild; they stay Nothing until an
	''' agreement has been built, which is why several handlers test them for Nothing.
	''' </summary>
	Private _grid As DataGrid
	Private _referentie As TextBox
	Private _bewaar As Button
	Private _som As TextBlock
	Private _artikel As ZoekVak 'zoeker voor een artikel te plaatsen op de afspraak
	''' <summary>
	''' Wordt opgeroepen nadat de afspraak bewaard, gewijzigd of verwijderd werd
	''' </summary>
	Public Property NaWijziging As Action

	''' <summary>
	''' A Nothing number is treated as empty and trimmed. Nothing is fetched here: loading waits
	''' until the control is attached.
	''' </summary>
	Public Sub New(diensten As Diensten,
				   Optional nummer As String = "",
				   Optional relatieId As Integer = 0,
				   Optional ingebed As Boolean = False,
				   Optional kop As Action(Of String) = Nothing)
		_diensten = diensten
		_nummer = If(nummer, "").Trim()
		_relatieId = relatieId
		_ingebed = ingebed
		_kop = kop
		' Placeholder that stays until LaadAsync replaces Content.
		Content = Kaart.Laden("Prijsafspraak laden…")

		' Ctrl+S saves only while the save button exists, is enabled and is visible. It therefore
		' follows the same rights as the button and is ignored while a save is running, because
		' BewaarAsync disables the button.
		AddHandler KeyDown, Async Sub(s, e)
								If e.Key = Key.S AndAlso e.KeyModifiers.HasFlag(KeyModifiers.Control) AndAlso
								   _bewaar IsNot Nothing AndAlso _bewaar.IsEnabled AndAlso _bewaar.IsVisible Then
									' Marked handled before the await, so the key press stops here
									' even though saving continues asynchronously.
									e.Handled = True
									Await BewaarAsync()
								End If
							End Sub
		' data vragen bij het eerste verschijnen

		AddHandler AttachedToVisualTree, Sub(s, e)
											 ' The flag makes loading happen once. Detaching and
											 ' reattaching the control does not reload or discard
											 ' edits.
											 If Not _gestart Then
												 _gestart = True
												 ' Posted to the UI thread so the attach event
												 ' finishes before the async load starts replacing
												 ' Content.
												 Dispatcher.UIThread.Post(Async Sub()
																			  Await LaadAsync(_nummer)
																		  End Sub)
											 End If
										 End Sub

	End Sub

	''' <summary>
	''' Set by the AttachedToVisualTree handler in the constructor.
	''' </summary>
	Private _gestart As Boolean = False

	''' <summary>
	''' Er zijn wijzigingen die nog niet bewaard zijn 
	''' </summary>
	Public ReadOnly Property IsGewijzigd As Boolean
		Get
			Return _gewijzigd
		End Get
	End Property


	''' <summary>
	''' Rights on the agreement itself: add rights while the loaded agreement has no number yet, and
	''' change rights otherwise, including when nothing is loaded.
	''' </summary>
	Private ReadOnly Property MagWijzigen As Boolean
		Get
			Return _diensten.Mag(51, If(_afspraak IsNot Nothing AndAlso _afspraak.Nummer = "", Aanmelding.Toegang.Voegtoe, Aanmelding.Toegang.Wijzigen))
		End Get
	End Property

	''' <summary>
	''' A line action needs both the header rights from MagWijzigen and the requested detail right,
	''' so a user who can edit lines but not the agreement still gets a read-only grid.
	''' </summary>
	Private Function MagLijn(nodig As Aanmelding.Toegang) As Boolean
		Return MagWijzigen AndAlso _diensten.MagDetail(51, nodig)
	End Function


	''' <summary>
	''' Empty-state screen for a customer without an agreement. The create button only appears with
	''' add rights and always creates for _relatieId.
	''' </summary>
	Private Sub ToonGeenAfspraak()
		Dim box As New StackPanel With {.Spacing = 10, .MaxWidth = 720, .HorizontalAlignment = HorizontalAlignment.Left}
		With box.Children
			.Add(Kaart.CreateTextBlock("Deze klant heeft nog geen prijsafspraak.", "SectionTitle"))
			Dim tekst As TextBlock = Kaart.CreateTextBlock("Met een prijsafspraak krijgt de klant voor de artikels die erin staan altijd de afgesproken prijs of korting, op elke offerte, orderbevestiging, werkbon, leveringsbon en factuur. TALTENIX noemt dit een prijszetting.", "Muted")
			tekst.TextWrapping = TextWrapping.Wrap
			.Add(tekst)
			' With the option off, the explanation's callback reloads with an empty number.
			' Because _relatieId is set on this screen, LaadAsync looks up the customer's number
			' again.
			If Not _optieAan Then
				.Add(OptieUitleg(_diensten, Async Sub()
												Await LaadAsync("")
											End Sub))
			End If
			Dim maak As New Button With {.Content = "+  Prijsafspraak maken",
										 .IsVisible = _diensten.Mag(51, Aanmelding.Toegang.Voegtoe),
										 .HorizontalAlignment = HorizontalAlignment.Left}
			maak.Classes.Add("Primary")
			AddHandler maak.Click, Async Sub(s, e) Await NieuwVoorKlantAsync(_relatieId)
			.Add(maak)
		End With
		Content = box
	End Sub

	''' <summary>
	''' Zoeker van een klant voor een nieuwe prijsafspraak
	''' </summary>
	Private Sub KiesKlant()
		' Customer picker, shown when neither a number nor a customer was given. Choosing a
		' customer goes through NieuwVoorKlantAsync, which opens an existing agreement rather than
		' creating a second one.
		Dim zoekKlant As ZoekVak
		Dim box As New StackPanel With {.Spacing = 10, .MaxWidth = 720, .HorizontalAlignment = HorizontalAlignment.Left}
		With box.Children
			.Add(Kaart.CreateTextBlock("Nieuwe prijsafspraak", If(_ingebed, "SectionTitle", "PageTitle")))
			.Add(Kaart.CreateTextBlock("Voor welke klant?", "FieldLabel"))
			zoekKlant = New ZoekVak With {
				.Watermark = "Zoek de klant: naam, klantnummer, gemeente, btw-nummer…",
				.NietsGevonden = "Niets gevonden."}
			' Quick search limited to customers, at most 30 results, cancellable through the token
			' the search box passes in.
			zoekKlant.Snel = Async Function(t, annuleer) Await _diensten.Relaties.ZoekAsync(t, RelatieFilter.Klanten, False, 30, annuleer)
			zoekKlant.Weergave = Function(o)
									 Dim k As RelatieKort = o
									 Return Kaart.CreateTextBlock(k.Naam & If(k.Nummer <> "", "  ·  " & k.Nummer, "") & If(k.Gemeente <> "", "  ·  " & k.Gemeente, ""), "Body")
								 End Function
			AddHandler zoekKlant.Gekozen, Async Sub(o)
											  Dim k As RelatieKort = o
											  Await NieuwVoorKlantAsync(k.Id)
										  End Sub
			.Add(zoekKlant)
		End With
		Content = box
		' Focus is posted at Background priority so the search box is already in the visual tree
		' when it receives focus.
		Dispatcher.UIThread.Post(Sub() zoekKlant.Focus2(), DispatcherPriority.Background)
	End Sub

	''' <summary>
	''' Uitleg dat de optie uit staat, met een knop om ze aan te zetten voor wie de opties mag wijzigen
	''' </summary>
	Public Shared Function OptieUitleg(d As Diensten, naAanzetten As Action) As Control
		' Shared, so it builds the notice without any panel state. Clicking the button stores the
		' setting as "1" and only then calls naAanzetten. On failure, the exception message
		' replaces the explanation text and the callback is not called.
		Dim box As New StackPanel With {.Spacing = 8}
		Dim tekst As TextBlock = Kaart.CreateTextBlock("Prijsafspraken gelden nu nog nergens: de optie 'Verkoopprijzen aan de hand van de prijszetting' staat uit (Bedrijfsinstellingen › Algemeen › Artikels en prijzen; in TALTENIX: Opties). Zolang ze uit staat, krijgen documenten de gewone prijzen, in de ERP én in TALTENIX.")
		tekst.TextWrapping = TextWrapping.Wrap
		box.Children.Add(tekst)
		' The enable button is offered only to users with change rights on the settings menu;
		' others just read the explanation.
		If d.Mag(Aanmelding.TaltenixMenu.Instellingen, Aanmelding.Toegang.Wijzigen) Then
			Dim aan As New Button With {.Content = "Optie aanzetten (ook voor TALTENIX)", .HorizontalAlignment = HorizontalAlignment.Left}
			aan.Classes.Add("Secondary")
			AddHandler aan.Click, Async Sub(s, e)
									  Try
										  Await d.Bedrijfsinstellingen.BewaarAsync(New Dictionary(Of String, String) From {{"Setting:UsePricingForSalesPrice", "1"}})
										  naAanzetten?.Invoke()
									  Catch ex As Exception
										  tekst.Text = Vt("Aanzetten lukte niet: ") & ex.Message
									  End Try
								  End Sub
			box.Children.Add(aan)
		End If
		Dim kader As New Border With {.Child = box}
		kader.Classes.Add("Uitleg")
		Return kader
	End Function


	''' <summary>
	''' Kadertje met uitleg
	''' </summary>
	Private Shared Function Uitleg(tekst As String) As Control
		' Same bordered "Uitleg" style as OptieUitleg, but with plain text and no button.
		Dim t As TextBlock = Kaart.CreateTextBlock(tekst)
		t.TextWrapping = TextWrapping.Wrap
		Dim kader As New Border With {.Child = t}
		kader.Classes.Add("Uitleg")
		Return kader
	End Function


	''' <summary>
	''' Bouwt het paneel voor de geladen afspraak <see cref="_afspraak" />
	''' </summary>
	Private Sub Bouw()
		' Requires _afspraak to be non-null. Each run replaces Content and creates new
		' _referentie, _artikel, _grid, _som and _bewaar controls, and refills the shared _rijen
		' collection.
		Dim a As Prijsafspraak = _afspraak
		' Computed once, so controls built here keep their read-only state until the next Bouw,
		' for example after a reload.
		Dim mag As Boolean = MagWijzigen
		Dim inhoud As New StackPanel With {.Spacing = 12}

		' header
		Dim koptekst = If(a.Nummer = "", VtF($"Nieuwe prijsafspraak voor {a.Klant}"), VtF($"Prijsafspraak {a.Nummer}"))
		Dim header As New StackPanel With {.Spacing = 4}
		header.Children.Add(Kaart.CreateTextBlock(koptekst, If(_ingebed, "SectionTitle", "PageTitle")))
		' A new agreement gets a note that its number comes with the first save. A saved one shows
		' customer, customer number when present, and creator, with the change stamp only when
		' GewijzigdOp has a value. A read-only note is appended when mag is False.
		Dim subkop = If(a.Nummer = "", Vt("Nog niet bewaard. Het nummer volgt bij het eerste bewaren (een verkoopofferte met het vinkje Prijszetting, zoals in TALTENIX)."),
						VtF($"{a.Klant}{If(a.Klantnummer <> "", "  ·  " & a.Klantnummer, "")}  ·  aangemaakt door {a.AangemaaktDoor}") &
						If(a.GewijzigdOp.HasValue, VtF($"  ·  laatst gewijzigd {a.GewijzigdOp:dd/MM/yyyy HH:mm} door {a.GewijzigdDoor}"), "")) &
					 If(mag, "", Vt("  ·  enkel lezen (rechten in TALTENIX)"))
		Dim ondertitel = Kaart.CreateTextBlock(subkop, If(_ingebed, "Muted", "PageSubtitle"))
		ondertitel.TextWrapping = TextWrapping.Wrap
		header.Children.Add(ondertitel)
		inhoud.Children.Add(header)

		If Not _optieAan Then
			' After the option is switched on, the same agreement is reloaded. The message is set
			' after the reload so Bouw cannot hide it.
			inhoud.Children.Add(OptieUitleg(_diensten, Async Sub()
														   Await LaadAsync(_nummer)
														   Melding("De optie staat aan: afspraken gelden nu op nieuwe lijnen, ook in TALTENIX.")
													   End Sub))
		End If

		' mededelingen voor de kaart
		Dim vergeten As List(Of String) = a.Klanten.Where(Function(k) Not k.KrijgtVerkoopprijzen).Select(Function(k) k.Naam).ToList()
		If vergeten.Count > 0 Then inhoud.Children.Add(Uitleg(VtF($"{String.Join(", ", vergeten)} {Vt(If(vergeten.Count = 1, "krijgt", "krijgen"))} standaard de adviesprijs. Een prijsafspraak geldt enkel als de prijsbepaling van het document Verkoopprijs is, zoals in TALTENIX. Kies op de klantfiche (Algemeen) een prijsbepaling, bv. Verkoopprijs 1.")))
		' Extra notices: one when the agreement is flagged as not checked but still referenced,
		' and one when it carries lines of other kinds that this screen neither shows nor changes.
		If a.IsNietAangevinkt Then inhoud.Children.Add(Uitleg(VtF($"In TALTENIX staat offerte {a.Nummer} niet (meer) als prijszetting aangevinkt, maar er wijzen nog klanten naar. TALTENIX en de ERP passen ze daarom toch toe. Wil je dat niet meer, verwijder dan de afspraak: de klanten worden losgemaakt.")))
		If a.AndereLijnen > 0 Then inhoud.Children.Add(Uitleg(VtF($"Deze afspraak komt uit TALTENIX en heeft nog {a.AndereLijnen} andere lijn(en) (tekst, arbeid…). Die tellen niet mee en blijven gewoon staan.")))

		' omschrijving en klanten in een kaartje
		Dim algemeen As New StackPanel With {.Spacing = 8}
		algemeen.Children.Add(Kaart.CreateTextBlock("Omschrijving", "FieldLabel"))
		' Description limited to 50 characters and read-only without rights.
		_referentie = New TextBox With {.Text = a.Referentie, .Watermark = "bv. Raamcontract 2026 (komt in 'Uw referentie' van de offerte)", .MaxLength = 50, .IsReadOnly = Not mag, .MaxWidth = 520, .HorizontalAlignment = HorizontalAlignment.Left, .MinWidth = 360}
		' Only a real difference from the stored description marks the agreement changed, so
		' typing the original text back adds nothing new. Any flag set while building is cleared
		' at the end of Bouw.
		AddHandler _referentie.TextChanged, Sub(s, e)
												If _afspraak IsNot Nothing AndAlso If(_referentie.Text, "") <> _afspraak.Referentie Then Call Gewijzigd()
											End Sub
		algemeen.Children.Add(_referentie)
		algemeen.Children.Add(Kaart.CreateTextBlock("Geldt voor", "FieldLabel"))
		algemeen.Children.Add(Klanten(a, mag))
		Dim algemeenKaart As New Border With {.Child = algemeen}
		algemeenKaart.Classes.Add("Card")
		algemeenKaart.Classes.Add("Compact")
		inhoud.Children.Add(algemeenKaart)

		' het model
		Dim model As New StackPanel With {.Spacing = 8}
		model.Children.Add(Kaart.CreateTextBlock("Artikels en afgesproken prijzen", "SectionTitle"))
		Dim modelUitleg = Kaart.CreateTextBlock(VtF($"Typ een korting % (de prijs volgt de artikelprijs bij 'Prijzen bijwerken') of meteen de afgesproken prijs (een vaste prijs). Gewone prijs = wat deze klant zonder afspraak krijgt ({a.Prijsbepaling.Omschrijving().ToLowerInvariant()}), met het verschil. Rechtsklik: prijs volgens adviesprijs of verkoopprijs 1–3."), "Muted")
		modelUitleg.TextWrapping = TextWrapping.Wrap
		model.Children.Add(modelUitleg)
		' Searcher hidden without the add right on lines. It stays in the layout because
		' VoegArtikelToe and NieuwVoorKlantAsync refer to it.
		_artikel = Artikelzoeker()
		_artikel.IsVisible = MagLijn(Aanmelding.Toegang.Voegtoe)
		model.Children.Add(_artikel)
		_grid = MaakGrid(mag)
		' Cleared before refilling because the same collection survives reloads. Each line passes
		' through VoegRijToe so its change event is hooked.
		_rijen.Clear()
		For Each lijn In a.Lijnen
			VoegRijToe(New AfspraakRij(lijn) With {.MagWijzigen = MagLijn(Aanmelding.Toegang.Wijzigen)})
		Next
		_grid.ItemsSource = _rijen
		model.Children.Add(_grid)
		_som = Kaart.CreateTextBlock("", "Muted")
		model.Children.Add(_som)
		Dim modelKaart As New Border With {.Child = model}
		modelKaart.Classes.Add("Card")
		inhoud.Children.Add(modelKaart)

		' balk
		Dim balk As New WrapPanel With {.Orientation = Orientation.Horizontal}
		_bewaar = New Button With {.Content = "Bewaren (Ctrl+S)", .IsVisible = mag, .Margin = New Thickness(0, 0, 8, 6)}
		_bewaar.Classes.Add("Primary")
		AddHandler _bewaar.Click, Async Sub(s, e) Await BewaarAsync()
		balk.Children.Add(_bewaar)
		' Price updating works by agreement number, so it is only offered once the agreement is
		' saved.
		Dim bijwerken As New Button With {.Content = "Prijzen bijwerken…", .IsVisible = mag AndAlso a.Nummer <> "", .Margin = New Thickness(0, 0, 8, 6)}
		bijwerken.Classes.Add("Secondary")
		ToolTip.SetTip(bijwerken, "De prijzen opnieuw uit de artikels (bv. na een nieuwe prijslijst), zoals 'Prijsaanpassing prijszettingen' in TALTENIX. Een vaste prijs blijft. Je ziet eerst wat er verandert.")
		AddHandler bijwerken.Click, Async Sub(s, e) Await BijwerkenAsync()
		balk.Children.Add(bijwerken)
		Dim excel As New Button With {.Content = "Excel", .Margin = New Thickness(0, 0, 8, 6)}
		excel.Classes.Add("Secondary")
		AddHandler excel.Click, Async Sub(s, e)
									' Exports what the grid shows; the file is named after the
									' number, or after the customer while the agreement is new.
									Await TabelExport.ExporteerAsync(_grid, Nothing, Vt("Prijsafspraak ") & If(a.Nummer = "", a.Klant, a.Nummer))
								End Sub
		balk.Children.Add(excel)
		' Deletion needs a saved agreement and the separate delete right on the agreement.
		Dim verwijderen As New Button With {.Content = "Prijsafspraak verwijderen", .IsVisible = a.Nummer <> "" AndAlso _diensten.Mag(51, Aanmelding.Toegang.Verwijderen), .Margin = New Thickness(0, 0, 8, 6)}
		verwijderen.Classes.Add("Secondary")
		AddHandler verwijderen.Click, Async Sub(s, e) Await VerwijderAsync()
		balk.Children.Add(verwijderen)
		balk.Children.Add(Ouder.Los(_melding))
		inhoud.Children.Add(balk)

		' Reset after building so the freshly loaded state counts as saved.
		_gewijzigd = False
		Dim scroll As New ScrollViewer With {.Content = inhoud}
		Content = scroll
		ToonSom()
		' Header callback, with the line count taken from the loaded agreement rather than from
		' unsaved rows.
		_kop?.Invoke(If(a.Nummer = "", Vt("Prijsafspraak (nieuw)"), VtF($"Prijsafspraak ({a.Lijnen.Count})")))
	End Sub


	''' <summary>
	''' De klanten die deze afspraak krijgen, met koppelen en losmaken
	''' </summary>
	Private Function Klanten(a As Prijsafspraak, mag As Boolean) As Control
		' One pill per linked customer. The price label is drawn in a different colour when the
		' customer does not get sales prices.
		Dim panel As New WrapPanel With {.Orientation = Orientation.Horizontal}
		For Each k In a.Klanten
			Dim pil As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 6}
			pil.Children.Add(New TextBlock With {.Text = k.Naam & If(k.Klantnummer <> "", "  ·  " & k.Klantnummer, ""), .FontWeight = FontWeight.SemiBold, .VerticalAlignment = VerticalAlignment.Center})
			pil.Children.Add(New TextBlock With {.Text = k.Prijzen, .FontSize = 11, .Foreground = Thema.Borstel(If(k.KrijgtVerkoopprijzen, "#5F6773", "#C05621")), .VerticalAlignment = VerticalAlignment.Center})
			' The main customer cannot be unlinked here. An unsaved agreement has no number to
			' unlink from, so the button also needs a number and rights.
			If mag AndAlso Not k.IsHoofdklant AndAlso a.Nummer <> "" Then
				Dim ontkoppel As New Button With {.Content = Iconen.Maak("verwijder", 12, ""), .Padding = New Thickness(6, 2)}
				ontkoppel.Classes.Add("Ghost")
				ToolTip.SetTip(ontkoppel, VtF($"{k.Naam} krijgt deze afspraak niet meer."))
				AddHandler ontkoppel.Click, Async Sub(s, e) Await LosmakenAsync(k)
				pil.Children.Add(ontkoppel)
			End If
			Dim pilKader As New Border With {.Child = pil, .Padding = New Thickness(10, 5), .Margin = New Thickness(0, 0, 8, 6), .CornerRadius = New CornerRadius(6), .BorderThickness = New Thickness(1), .BorderBrush = Thema.Borstel("#D5DAE1")}
			ToolTip.SetTip(pilKader, Vt(If(k.IsHoofdklant, "De klant van de afspraak zelf.", "Krijgt dezelfde afspraak.")) & If(k.Gemeente <> "", " " & k.Gemeente, ""))
			panel.Children.Add(pilKader)
		Next
		' Linking another customer needs a saved, editable agreement. A new one only shows a hint;
		' a saved read-only one shows nothing extra.
		If a.Nummer <> "" AndAlso mag Then
			Dim nogEenKlant As New ZoekVak With {.Watermark = "+ Nog een klant met deze afspraak (bv. een ander gebouw van dezelfde syndicus)…",
										 .NietsGevonden = "Niets gevonden.",
										 .MinWidth = 420}
			nogEenKlant.Snel = Async Function(t, annuleer) Await _diensten.Relaties.ZoekAsync(t, RelatieFilter.Klanten, False, 30, annuleer)
			nogEenKlant.Weergave = Function(o)
							   Dim k As RelatieKort = o
							   Return Kaart.CreateTextBlock(k.Naam & If(k.Nummer <> "", "  ·  " & k.Nummer, "") & If(k.Gemeente <> "", "  ·  " & k.Gemeente, ""), "Body")
						   End Function
			AddHandler nogEenKlant.Gekozen, Async Sub(o)
										Dim k As RelatieKort = o
										Await KoppelenAsync(k)
									End Sub
			panel.Children.Add(nogEenKlant)
		ElseIf a.Nummer = "" Then
			panel.Children.Add(Kaart.CreateTextBlock("Andere klanten koppel je na het eerste bewaren.", "Muted"))
		End If
		Return panel
	End Function

	''' <summary>
	''' Zoeker om artikels aan de afspraak toe te voegen
	''' </summary>
	Private Function Artikelzoeker() As ZoekVak
		' Both the quick search and the slower description search pass the agreement's customer
		' and pricing mode, so the listed price matches what that customer would get. They read
		' _afspraak when a search runs, not when the searcher is built.
		Dim zoekArt As New ZoekVak With {
				.Watermark = "Artikel toevoegen: code of omschrijving (leeg = wat deze klant vaak krijgt)",
				.NietsGevonden = "Niets gevonden.",
				.Snel = Async Function(t, annuleer) Await _diensten.Artikelen.ZoekSnelAsync(t, _afspraak.RelatieId, 30, annuleer, _afspraak.Prijsbepaling, 0),
				.Traag = Async Function(t, annuleer) Await _diensten.Artikelen.ZoekInOmschrijvingAsync(t, _afspraak.RelatieId, 30, annuleer, _afspraak.Prijsbepaling, 0)}
		' Each result shows description and code on the left, and price with unit and price source
		' on the right.
		zoekArt.Weergave = Function(o)
							   Dim art As Artikel = o
							   Dim lijn As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,Auto"), .Margin = New Thickness(4, 2), .MinWidth = 520}
							   Dim links As New StackPanel
							   links.Children.Add(New TextBlock With {.Text = art.Omschrijving, .FontWeight = FontWeight.SemiBold, .TextTrimming = TextTrimming.CharacterEllipsis, .MaxWidth = 420})
							   links.Children.Add(New TextBlock With {.Text = art.Artikelcode, .FontSize = 11, .Foreground = Thema.Borstel("#5F6773")})
							   lijn.Children.Add(links)
							   Dim rechts As New StackPanel With {.HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(16, 0, 0, 0)}
							   rechts.Children.Add(New TextBlock With {.Text = Fmt.Prijs(art.Prijs) & If(art.Eenheid <> "", " / " & art.Eenheid, ""), .FontWeight = FontWeight.SemiBold, .HorizontalAlignment = HorizontalAlignment.Right})
							   rechts.Children.Add(New TextBlock With {.Text = art.Prijsbron, .FontSize = 11, .Foreground = Thema.Borstel("#5F6773"), .HorizontalAlignment = HorizontalAlignment.Right})
							   Grid.SetColumn(rechts, 1)
							   lijn.Children.Add(rechts)
							   Return lijn
						   End Function
		' Choosing a result adds it and moves the focus to its agreed-price cell.
		AddHandler zoekArt.Gekozen, Sub(o) VoegArtikelToe(DirectCast(o, Artikel), True)
		Return zoekArt
	End Function


	''' <summary>
	''' De tabel met de artikels en de afgesproken prijzen
	''' </summary>
	Private Function MaakGrid(mag As Boolean) As DataGrid
		' The whole grid is read-only without the change right on lines, whatever the per-column
		' settings say.
		Dim tabel As New DataGrid With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Extended, .IsReadOnly = Not MagLijn(Aanmelding.Toegang.Wijzigen)}
		tabel.MaxHeight = If(_ingebed, 460, 620)
		tabel.CanUserSortColumns = True
		Dim alleenLezen = Function(c As DataGridTextColumn) As DataGridTextColumn
					c.IsReadOnly = True
					Return c
				End Function
		' Number column with Kolom.Bewerkbaar formatting, but given its own Default-mode binding
		' and forced read-only. Gross price and regular price are therefore shown, never edited.
		Dim getalKolom = Function(header As String, pad As String, breedte As Double) As DataGridTextColumn
					Dim c As DataGridTextColumn = Kolom.Bewerkbaar(header, pad, breedte, True, 0)
					c.Binding = New Avalonia.Data.Binding(pad, Avalonia.Data.BindingMode.Default)
					c.IsReadOnly = True
					Return c
				End Function
		tabel.Columns.Add(alleenLezen(Kolom.Tekst("Code", "Artikelcode", 150, 0, Nothing)))
		tabel.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 200, Nothing, 3, False))
		tabel.Columns.Add(alleenLezen(Kolom.Tekst("Eenh.", "Eenheid", 75, 0, Nothing)))
		tabel.Columns.Add(alleenLezen(Kolom.Tekst("Basis", "Basis", 160, 0, Nothing)))
		tabel.Columns.Add(getalKolom("Brutoprijs", "Brutoprijs", 110))
		' Only discount and agreed price are editable number columns; the agreed-price header text
		' is looked up again in VoegArtikelToe.
		tabel.Columns.Add(Kolom.Bewerkbaar("Korting %", "Korting", 100, True, 0))
		tabel.Columns.Add(Kolom.Bewerkbaar("Afgesproken prijs", "Prijs", 150, True, 0))
		tabel.Columns.Add(getalKolom("Gewone prijs", "ZonderAfspraak", 175))
		' The remove column exists only with the delete right on lines. A null row gets an empty
		' text block instead of a button.
		If MagLijn(Aanmelding.Toegang.Verwijderen) Then
			tabel.Columns.Add(New DataGridTemplateColumn With {
				.Header = "", .Width = New DataGridLength(44), .IsReadOnly = True,
				.CellTemplate = New FuncDataTemplate(Of AfspraakRij)(
					Function(r, ns)
						If r Is Nothing Then Return New TextBlock
						Dim kruis As New Button With {.Content = Iconen.Maak("verwijder", 14, ""), .Padding = New Thickness(8, 4)}
						kruis.Classes.Add("Ghost")
						ToolTip.SetTip(kruis, "Artikel uit de afspraak halen (Delete; met Ctrl+klik of Shift+klik meerdere)")
						AddHandler kruis.Click, Sub(s, e) Verwijder({r})
						Return kruis
					End Function, False)})
		End If
		AddHandler tabel.KeyDown, Sub(s, e)
									  ' Delete removes all selected rows, except while a cell's
									  ' TextBox has the key, so Delete still erases characters
									  ' during editing.
									  If e.Key = Key.Delete AndAlso MagLijn(Aanmelding.Toegang.Verwijderen) AndAlso Not TypeOf e.Source Is TextBox Then
										  Verwijder(tabel.SelectedItems.OfType(Of AfspraakRij).ToList())
										  e.Handled = True
									  End If
								  End Sub
		' The context menu exists only with the change right on lines. Price types 1 to 4 map to
		' the advice price (1) and sales prices 1 to 3 (2 to 4); for example, the third item calls
		' ZetBasisAsync(3).
		If MagLijn(Aanmelding.Toegang.Wijzigen) Then
			Dim menu As New ContextMenu
			Dim opties As New List(Of MenuItem)
			For i As Integer = 1 To 4
				' Copied per iteration because the lambda would otherwise share the single loop
				' variable and every item would use its final value.
				Dim m As Integer = i
				Dim optie As New MenuItem With {.Header = VtF($"Prijs volgens {If(m = 1, Vt("de adviesprijs"), VtF($"verkoopprijs {m - 1}"))} (de korting blijft)")}
				AddHandler optie.Click, Async Sub(s, e) Await ZetBasisAsync(m)
				opties.Add(optie)
			Next
			If MagLijn(Aanmelding.Toegang.Verwijderen) Then
				Dim verw As New MenuItem With {.Header = "Uit de afspraak halen"}
				AddHandler verw.Click, Sub(s, e) Verwijder(tabel.SelectedItems.OfType(Of AfspraakRij).ToList())
				opties.Add(verw)
			End If
			menu.ItemsSource = opties
			tabel.ContextMenu = menu
		End If
		Return tabel
	End Function

	''' <summary>
	''' Toevoegen aan de gridrijen
	''' </summary>
	Private Sub VoegRijToe(r As AfspraakRij)
		' Rows must be added through here to be tracked: each row's change event marks the
		' agreement changed and recomputes the summary.
		AddHandler r.Gewijzigd, Sub()
									Call Gewijzigd()
									Call ToonSom()
								End Sub
		_rijen.Add(r)
	End Sub

	''' <summary>
	''' Toevoegen van een artikel dat gekozen werd in de artikelzoeker
	''' </summary>
	''' <param name="art">Het artikel</param>
	''' <param name="focus">Zet de focus op de afgesproken prijs van de nieuwe lijn</param>
	Private Sub VoegArtikelToe(art As Artikel, Optional focus As Boolean = True)
		' Silently ignored when nothing is loaded. An article already in the agreement is selected
		' and reported instead of being added a second time.
		If _afspraak Is Nothing OrElse art Is Nothing Then Exit Sub
		' staat het al op de afspraak?
		Dim bestaand = _rijen.FirstOrDefault(Function(x) x.Lijn.ArtikelId = art.Id)
		If bestaand IsNot Nothing Then
			_grid.SelectedItem = bestaand
			_grid.ScrollIntoView(bestaand, Nothing)
			Melding(VtF($"{art.Artikelcode} staat al in de afspraak."))
			Exit Sub
		End If
		' The line follows the customer's pricing only in sales-price mode. For example, a
		' customer in that mode with price type 3 gives a line with type 3 and the customer's
		' discount group; any other mode gives type 1 and group 0. A type outside 1 to 4 also
		' falls back to 1.
		Dim prijsbepaling = _afspraak.Prijsbepaling
		Dim kortingsopmaak = prijsbepaling.Wijze = PrijsWijze.Verkoopprijs
		Dim lijn As New PrijsafspraakLijn With {
			.ArtikelId = art.Id,
			.Artikelcode = art.Artikelcode,
			.Omschrijving = art.Omschrijving,
			.Eenheid = art.Eenheid,
			.Prijstype = If(kortingsopmaak AndAlso prijsbepaling.Prijstype >= 1 AndAlso prijsbepaling.Prijstype <= 4, prijsbepaling.Prijstype, 1),
			.Kortingsgroep = If(kortingsopmaak, prijsbepaling.Kortingsgroep, 0),
			.Korting = art.Korting,
			.Standaardprijs = art.Standaardprijs,
			.Prijs = art.Prijs,
			.Catalogusprijs = art.Catalogusprijs,
			.Kostprijs = art.Kostprijs,
			.BtwCode = art.BtwCode,
			.ZonderAfspraak = art.Prijs}
		' The regular price and the agreed price both start at the searched price, which was
		' already computed for this customer, so a new line starts with no difference.
		Dim nieuw As New AfspraakRij(lijn) With {.MagWijzigen = MagLijn(Aanmelding.Toegang.Wijzigen)}
		VoegRijToe(nieuw)
		Call Gewijzigd()
		Call ToonSom()
		' The searcher is emptied so the next article can be typed at once.
		_artikel?.Leeg()
		' Posted at Background priority so the grid has created the new row before it is selected.
		' Editing then starts in the column whose header equals "Afgesproken prijs".
		If focus Then
			Dispatcher.UIThread.Post(Sub()
										 _grid.SelectedItem = nieuw
										 _grid.ScrollIntoView(nieuw, Nothing)
										 _grid.CurrentColumn = _grid.Columns.FirstOrDefault(Function(c) Equals(c.Header, "Afgesproken prijs"))
										 _grid.Focus(NavigationMethod.Unspecified, KeyModifiers.None)
										 _grid.BeginEdit()
									 End Sub, DispatcherPriority.Background)
		End If
	End Sub


	''' <summary>
	''' Verwijderen van lijnen uit de afspraak (nog niet bewaard)
	''' </summary>
	''' <param name="rijen">De geselecteerde rijen</param>
	Private Sub Verwijder(rijen As IEnumerable(Of AfspraakRij))
		' Materialised first because the argument may be the grid's SelectedItems, which changes
		' while rows are removed. Removal is local only and needs a save.
		Dim teVerwijderen As List(Of AfspraakRij) = rijen.ToList
		If teVerwijderen.Count = 0 Then Exit Sub
		For Each r In teVerwijderen
			_rijen.Remove(r)
		Next
		Call Gewijzigd()
		Call ToonSom()
		Melding(VtF($"{teVerwijderen.Count} artikel(s) uit de afspraak gehaald. Nog niet bewaard."))
	End Sub

	''' <summary>
	''' Gemiddeld verschil tussen de afgesproken prijs en de gewone prijs
	''' </summary>
	Private Sub ToonSom()
		' Does nothing before Bouw has created the summary text block.
		If _som Is Nothing Then Exit Sub
		' Rows without a regular price, or with a zero one, are left out of the average to avoid
		' dividing by zero.
		Dim metGewonePrijs = _rijen.Where(Function(r) r.Lijn.ZonderAfspraak.HasValue AndAlso r.Lijn.ZonderAfspraak.Value <> 0).ToList()
		' Mean percentage difference. For example, agreed prices 90 and 95 against regular prices
		' of 100 give -10 and -5, which average to -7.5 and are shown as 7.5 % below. An average
		' of exactly 0 also reads as below.
		Dim gemiddeldVerschil As Double = If(metGewonePrijs.Count <> 0, metGewonePrijs.Average(Function(r) (r.Lijn.Prijs - r.Lijn.ZonderAfspraak.Value) / r.Lijn.ZonderAfspraak.Value * 100), 0)
		Dim tekst As String
		If Not _rijen.Any Then
			tekst = Vt("Nog geen artikels. Zoek hierboven een artikel om toe te voegen.")
		Else
			' Line count, then the average when at least one row has a regular price, then how
			' many lines are marked as already converted into a document.
			tekst = VtF($"{_rijen.Count} artikel(s)") &
				If(metGewonePrijs.Count > 0, VtF($" · gemiddeld {Math.Abs(gemiddeldVerschil):0.#} % {Vt(If(gemiddeldVerschil <= 0, "onder", "boven"), "prijs")} de gewone prijs van de klant"), "") &
				If(_rijen.Any(Function(r) r.Lijn.IsOmgezet), VtF($" · {_rijen.Where(Function(r) r.Lijn.IsOmgezet).Count()} lijn(en) werden in TALTENIX al omgezet naar een document; hun prijs kan je nog aanpassen"), "")
		End If
		_som.Text = tekst
	End Sub

	''' <summary>
	''' Markeert de afspraak als gewijzigd
	''' </summary>
	Private Sub Gewijzigd()
		' Sets the flag. The message is replaced by "Niet bewaard." unless it already starts with
		' that text, so any other status message is overwritten by the first edit.
		_gewijzigd = True
		If _melding.Text = "" OrElse Not _melding.Text.StartsWith(Vt("Niet bewaard")) Then Call Melding("Niet bewaard.")
	End Sub

	''' <summary>
	''' Melding wijzigen
	''' </summary>
	Private Sub Melding(tekst As String)
		_melding.Text = tekst
	End Sub


	''' <summary>
	''' Laden
	''' </summary>
	Private Async Function LaadAsync(nummer As String) As Task
		' Reads the option state on every load, so its notices stay current after it is switched
		' on.
		Try
			_optieAan = Await _diensten.Prijsafspraken.AanAsync() ' staat de optie aan
			nummer = If(nummer, "")
			' With no number but a known customer, the customer's own agreement is looked up; an
			' empty result means the customer has none.
			If nummer = "" AndAlso _relatieId <> 0 Then nummer = Await _diensten.Prijsafspraken.NummerVoorKlantAsync(_relatieId)
			_afspraak = If(nummer = "", Nothing, Await _diensten.Prijsafspraken.HaalAsync(nummer))
			' Outcomes when no agreement is found. A number without a customer shows "does not
			' exist". A customer shows the empty-state screen. Neither opens the customer picker.
			' Any exception replaces the whole panel with the failure text.
			If _afspraak Is Nothing Then
				If nummer <> "" AndAlso _relatieId = 0 Then
					Content = Kaart.CreateTextBlock(VtF($"Prijsafspraak {nummer} bestaat niet (meer)."), "Muted")
				ElseIf _relatieId <> 0 Then
					ToonGeenAfspraak()
				Else
					KiesKlant()
				End If
				_kop?.Invoke("Prijsafspraak")
			Else
				' Keeps the number actually loaded, so later reloads, such as the option callback
				' in Bouw, reopen the same agreement.
				_nummer = _afspraak.Nummer
				Bouw()
			End If
		Catch ex As Exception
			Content = Kaart.CreateTextBlock(Vt("Laden mislukt: ") & ex.Message, "Muted")
		End Try
	End Function


	''' <summary>
	''' Een afspraak maken voor de gekozen klant, of zijn bestaande afspraak openen
	''' </summary>
	Private Async Function NieuwVoorKlantAsync(relatieId As Integer) As Task
		Try
			' A customer has at most one agreement, so an existing one is opened with an
			' explanatory message instead of creating another.
			Dim bestaat As String = Await _diensten.Prijsafspraken.NummerVoorKlantAsync(relatieId)
			If bestaat <> "" Then
				Await LaadAsync(bestaat)
				Call Melding(VtF($"Deze klant heeft al prijsafspraak {bestaat}: die staat hier open."))
			Else
				_afspraak = Await _diensten.Prijsafspraken.NieuwAsync(relatieId)
				' Nothing from NieuwAsync is shown as a deleted customer. Otherwise _nummer is
				' cleared so the panel treats the agreement as new until the first save.
				If _afspraak Is Nothing Then
					Content = Kaart.CreateTextBlock("Deze klant bestaat niet meer.", "Muted")
					Exit Function
				End If
				_nummer = ""
				Bouw()
				Call Melding("Voeg de artikels toe en geef per artikel een prijs of korting; daarna Bewaren.")
				' Focus goes to the article searcher once Bouw's controls are in the visual tree.
				Dispatcher.UIThread.Post(Sub() _artikel?.Focus2(), DispatcherPriority.Background)
			End If
		Catch ex As Exception
			Call Melding(Vt("Lukte niet: ") & ex.Message)
		End Try
	End Function

	''' <summary>
	''' Alle geselecteerde lijnen op een prijstype zetten volgens het artikel
	''' </summary>
	Private Async Function ZetBasisAsync(prijstype As Integer) As Task
		' Acts on the grid selection; without one it only shows a message.
		Dim geselecteerd As List(Of AfspraakRij) = _grid.SelectedItems.OfType(Of AfspraakRij).ToList()
		If geselecteerd.Count = 0 Then
			Call Melding("Kies eerst een of meer lijnen.")
			Exit Function
		End If
		Try
			' Fetches the prices of all selected articles in one call. Rows whose article is
			' missing from the result are skipped, but they are still counted in the final
			' message.
			Dim prijzen As Dictionary(Of Integer, ArtikelPrijzen) = Await _diensten.Artikelen.PrijzenAsync(geselecteerd.Select(Function(x) x.Lijn.ArtikelId), "")
			For Each rij As AfspraakRij In geselecteerd
				Dim bron As ArtikelPrijzen = Nothing
				If prijzen.TryGetValue(rij.Lijn.ArtikelId, bron) Then
					' The rules class rewrites the line from the chosen price type; Ververs makes
					' the row show the new values.
					Prijsafspraakregels.ZetBasis(rij.Lijn, prijstype, bron)
					rij.Ververs()
				End If
			Next
			Call Gewijzigd()
			Call ToonSom()
			Call Melding(VtF($"{geselecteerd.Count} lijn(en): prijs volgens {If(prijstype = 1, Vt("de adviesprijs"), VtF($"verkoopprijs {prijstype - 1}"))}. Nog niet bewaard."))
		Catch ex As Exception
			Call Melding(Vt("Lukte niet: ") & ex.Message)
		End Try
	End Function

	''' <summary>
	''' Bewaren
	''' </summary>
	Private Async Function BewaarAsync() As Task
		' Silently does nothing without an agreement or rights. A pending cell edit is committed
		' first, otherwise a value still being typed would be lost.
		If _afspraak Is Nothing OrElse Not MagWijzigen Then Exit Function
		_grid?.CommitEdit()
		_afspraak.Referentie = If(_referentie?.Text, "").Trim()
		_afspraak.Lijnen = _rijen.Select(Function(r) r.Lijn).ToList()
		' A new agreement needs at least one line; an existing one may be saved with none.
		If _afspraak.Nummer = "" AndAlso _afspraak.Lijnen.Count = 0 Then
			Call Melding("Voeg eerst minstens één artikel toe.")
			Exit Function
		End If
		' Disabled during the call so Ctrl+S and a second click cannot start a parallel save.
		_bewaar.IsEnabled = False
		Try
			Dim resultaat As DocumentResultaat = Await _diensten.Prijsafspraken.BewaarAsync(_afspraak)
			If resultaat.Fout <> "" Then
				Call Melding(resultaat.Fout)
			Else
				' Reloads by the number the service returns, which for a first save is the newly
				' assigned one. Bouw then resets the unsaved flag and creates a new save button.
				Await LaadAsync(resultaat.Nummer)
				' Built after the reload, so it names the customers as they are now stored.
				Melding(VtF($"Bewaard ({DateTime.Now:HH:mm}). Nieuwe lijnen op documenten van {String.Join(", ", _afspraak.Klanten.Select(Function(k) k.Naam))} krijgen deze prijzen") & If(_optieAan, ".", Vt(" zodra de optie aan staat.")))
				NaWijziging?.Invoke()
			End If
		Catch ex As Exception
			Melding(Vt("Bewaren lukte niet: ") & ex.Message)
		Finally
			' Re-enables whichever button exists at this point, which after a successful reload is
			' the one just rebuilt.
			If _bewaar IsNot Nothing Then _bewaar.IsEnabled = True
		End Try
	End Function

	''' <summary>
	''' Vraagt om eerst te bewaren als er wijzigingen nog niet bewaard zijn; False als de gebruiker annuleert
	''' </summary>
	Private Async Function NietBewaardAsync() As Task(Of Boolean)
		' Returns True straight away when nothing is unsaved. Only a dialog result of 1 saves; any
		' other result returns False.
		If Not _gewijzigd Then Return True
		Dim keuze = Await Dialoog.VraagAsync(Me, "Eerst bewaren?", "De afspraak heeft wijzigingen die nog niet bewaard zijn.",
											 "Annuleren", "Bewaren")
		If keuze <> 1 Then Return False
		Await BewaarAsync()
		' True only if saving cleared the flag through a successful reload. A service error or
		' exception leaves it set and returns False.
		Return Not _gewijzigd
	End Function

	''' <summary>
	''' Een klant aan deze afspraak koppelen: een klant heeft maar één afspraak
	''' </summary>
	Private Async Function KoppelenAsync(r As RelatieKort) As Task
		' Linking needs a saved agreement; a customer already on it only gets a message.
		If _afspraak Is Nothing OrElse _afspraak.Nummer = "" Then Exit Function
		If _afspraak.Klanten.Any(Function(k) k.RelatieId = r.Id) Then
			Melding(VtF($"{r.Naam} heeft deze afspraak al.")) : Exit Function
		End If
		' Unsaved edits are dealt with first because the reload after linking would discard them.
		If Not Await NietBewaardAsync() Then Exit Function
		Try
			Dim andere As String = Await _diensten.Prijsafspraken.NummerVoorKlantAsync(r.Id)
			' If the customer belongs to another agreement, the user must confirm moving it. Any
			' result other than 1 stops here.
			If andere <> "" AndAlso andere <> _afspraak.Nummer AndAlso Await Dialoog.VraagAsync(Me, "Andere prijsafspraak", VtF($"{r.Naam} heeft nu prijsafspraak {andere}. Een klant heeft maar één afspraak (zoals in TALTENIX): krijgt {r.Naam} voortaan deze ({_afspraak.Nummer})?"), "Annuleren", "Deze afspraak geven") <> 1 Then Exit Function
			' The service returns error text, with an empty string meaning success; on success the
			' agreement is reloaded to show the new pill.
			Dim fout As String = Await _diensten.Prijsafspraken.KlantKoppelenAsync(_afspraak.Nummer, r.Id)
			If fout <> "" Then Melding(fout) : Exit Function
			Await LaadAsync(_afspraak.Nummer)
			Melding(VtF($"{r.Naam} krijgt nu ook deze afspraak."))
			NaWijziging?.Invoke()
		Catch ex As Exception
			Melding(Vt("Lukte niet: ") & ex.Message)
		End Try
	End Function

	''' <summary>
	''' Klant losmaken: documenten die al gemaakt zijn, blijven zoals ze zijn
	''' </summary>
	Private Async Function LosmakenAsync(k As PrijsafspraakKlant) As Task
		' Asks about unsaved edits before the unlink confirmation, because the reload afterwards
		' rebuilds the editor.
		If _afspraak Is Nothing OrElse Not Await NietBewaardAsync() Then Exit Function
		If Await Dialoog.VraagAsync(Me, "Klant losmaken?",
									VtF($"{k.Naam} krijgt deze afspraak niet meer: nieuwe lijnen krijgen weer de gewone prijzen. Documenten die al gemaakt zijn, blijven zoals ze zijn."),
									"Annuleren", "Losmaken") <> 1 Then Exit Function
		Try
			Dim fout As String = Await _diensten.Prijsafspraken.KlantLosmakenAsync(_afspraak.Nummer, k.RelatieId)
			If fout <> "" Then Melding(fout) : Exit Function
			Await LaadAsync(_afspraak.Nummer)
			Melding(VtF($"{k.Naam} is losgemaakt."))
			NaWijziging?.Invoke()
		Catch ex As Exception
			Melding(Vt("Lukte niet: ") & ex.Message)
		End Try
	End Function

	''' <summary>
	''' De prijzen opnieuw uit de artikels
	''' </summary>
	Private Async Function BijwerkenAsync() As Task
		' Needs a saved agreement and no pending edits. The update dialog returns False when
		' nothing was applied, and then no reload or callback follows.
		If _afspraak Is Nothing OrElse _afspraak.Nummer = "" OrElse Not Await NietBewaardAsync() Then Exit Function
		If Not Await PrijsafspraakBijwerken.ToonAsync(Me, _diensten, _afspraak.Nummer) Then Exit Function
		Await LaadAsync(_afspraak.Nummer)
		Melding("Prijzen bijgewerkt.")
		NaWijziging?.Invoke()
	End Function

	''' <summary>
	''' Verwijderen, niet terug te halen
	''' </summary>
	Private Async Function VerwijderAsync() As Task
		' Only a saved agreement can be deleted; a new one has no number to send.
		If _afspraak Is Nothing OrElse _afspraak.Nummer = "" Then Exit Function
		' Taken before deleting, because _afspraak is cleared afterwards.
		Dim klantNamen As String = String.Join(", ", _afspraak.Klanten.Select(Function(k) k.Naam))
		If Await Dialoog.VraagAsync(Me, VtF($"Prijsafspraak {_afspraak.Nummer} verwijderen?"),
									VtF($"De afspraak met {_rijen.Count} artikel(s) verdwijnt; {If(klantNamen = "", Vt("de klant krijgt"), klantNamen & " " & Vt(If(_afspraak.Klanten.Count = 1, "krijgt", "krijgen")))} weer de gewone prijzen. Documenten die al gemaakt zijn, houden hun prijzen. Dit kan niet ongedaan gemaakt worden."),
									"Annuleren", "Verwijderen") <> 1 Then Exit Function
		Try
			Dim fout As String = Await _diensten.Prijsafspraken.VerwijderAsync(_afspraak.Nummer)
			If fout <> "" Then Melding(fout) : Exit Function
			' Kept for the final message, because _afspraak is set to Nothing below.
			Dim oudNummer As String = _afspraak.Nummer
			' Clearing the state and the flag means no later action offers to save the deleted
			' agreement. A panel opened for a customer returns to the empty-state screen;
			' otherwise only a confirmation text remains.
			_afspraak = Nothing
			_nummer = ""
			_gewijzigd = False
			NaWijziging?.Invoke()
			If _relatieId <> 0 Then
				Call ToonGeenAfspraak()
				_kop?.Invoke("Prijsafspraak")
			Else
				Content = Kaart.CreateTextBlock(VtF($"Prijsafspraak {oudNummer} is verwijderd."), "Muted")
			End If
		Catch ex As Exception
			Melding(Vt("Verwijderen lukte niet: ") & ex.Message)
		End Try
	End Function

End Class
