' Builds a screen that fetches time and job registrations from TaltenixMobile into a waiting list,
' shows them in a grid, and lets the user book, ignore or reopen lines. The constructor builds the
' layout and posts a first LaadAsync. Each action (OphalenAsync, BoekAsync, NegeerAsync) calls
' _diensten.TaltenixMobile and then reloads through LaadAsync, which replaces _lijst and rebinds
' the grid. Tel derives the book button's caption, its enabled state and the status text from
' _lijst, so it runs after each reload and from the tick column's callback. Errors from these
' actions are caught and shown as text in _melding.
Imports System.IO
Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Controls.Primitives
Imports Avalonia.Input
Imports Avalonia.Layout
Imports Avalonia.Media
Imports Avalonia.Threading
Imports PrivoNix.Uren

Public Class TaltenixMobileUrenView
	Inherits UserControl

	Private ReadOnly _diensten As Diensten
	''' <summary>
	''' Taken from diensten.NeemTerug at construction; when it is Nothing, the back button opens a
	''' new UrenView instead.
	''' </summary>
	Private ReadOnly _terugNaar As Control
	''' <summary>
	''' Extended selection allows Ctrl- or Shift-click on several rows, which NegeerAsync reads;
	''' booking uses the Kiezen ticks instead.
	''' </summary>
	Private ReadOnly _grid As New DataGrid() With {.AutoGenerateColumns = False, .SelectionMode = DataGridSelectionMode.Extended, .CanUserSortColumns = True}
	Private ReadOnly _melding As TextBlock = Kaart.CreateTextBlock("", "Muted")
	Private ReadOnly _boek As New Button With {.Content = "Boeken"}
	Private ReadOnly _ophalen As New Button With {.Content = "Ophalen uit TaltenixMobile"}
	Private ReadOnly _test As New CheckBox With {.Content = "Testmodus: back-up in de cloud en na het ophalen alles terugzetten", .IsChecked = True}
	Private ReadOnly _tijdsregistraties As New CheckBox With {.Content = "Tijdsregistraties", .IsChecked = True}
	Private ReadOnly _jobregistraties As New CheckBox With {.Content = "Jobregistraties", .IsChecked = True}
	Private ReadOnly _alles As New CheckBox With {.Content = "Ook geboekte en genegeerde tonen"}
	''' <summary>
	''' The reference is replaced on every successful load, and the grid is rebound to the new list.
	''' </summary>
	Private _lijst As New List(Of CloudRegistratie)

	''' <summary>
	''' In the shown code this folder only appears in the text of the test-mode log dialog.
	''' </summary>
	Private Shared ReadOnly SqlMap As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PrivoNix", "TaltenixMobile")

	Public Sub New(diensten As Diensten)
		_diensten = diensten
		_terugNaar = diensten.NeemTerug()
		_melding.TextWrapping = TextWrapping.Wrap
		Dim terugknop = New Button With {.Content = If(_terugNaar IsNot Nothing, "← Terug", "← Uren"), .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(0, 0, 12, 0)}
		terugknop.Classes.Add("Terug")
		AddHandler terugknop.Click, Sub(s, e) _diensten.Ga(If(_terugNaar, New UrenView(_diensten, Nothing)))
		Dim kop As New StackPanel With {.Spacing = 4}
		kop.Children.Add(Kaart.CreateTextBlock("Uren uit TaltenixMobile", "PageTitle"))
		Dim uitleg = Kaart.CreateTextBlock("Haalt de tijds- en jobregistraties op zoals de synctool, maar zet ze eerst in een wachtlijst: nakijken, aanvinken en boeken. Let op: TaltenixMobile geeft elke lijn maar één keer; wat het ERP ophaalt, krijgt de synctool niet meer.", "PageSubtitle")
		uitleg.TextWrapping = TextWrapping.Wrap
		kop.Children.Add(uitleg)
		Dim koprij As New Grid With {.ColumnDefinitions = New ColumnDefinitions("Auto,*"), .Margin = New Thickness(0, 0, 0, 12)}
		koprij.Children.Add(terugknop)
		Grid.SetColumn(kop, 1)
		koprij.Children.Add(kop)
		_ophalen.Classes.Add("Primary")
		' The fetch button is hidden without write access for this right; Tel repeats the same
		' check for the book button.
		_ophalen.IsVisible = _diensten.Mag(46, Aanmelding.Toegang.Schrijf)
		AddHandler _ophalen.Click, Async Sub(s, e) Await OphalenAsync()
		Dim opties As New WrapPanel With {.Margin = New Thickness(0, 0, 0, 10)}
		For Each wat In {CType(_ophalen, Control), CType(_tijdsregistraties, Control), CType(_jobregistraties, Control), CType(_test, Control), CType(_alles, Control)}
			wat.Margin = New Thickness(0, 0, 16, 0)
			wat.VerticalAlignment = VerticalAlignment.Center
			opties.Children.Add(wat)
		Next
		' Toggling this reloads the list, asking the service to include booked and ignored lines
		' or not.
		AddHandler _alles.IsCheckedChanged, Async Sub(s, e) Await LaadAsync()
		' Tick column bound to Kiezen; its callback recounts the selection on each change.
		_grid.Columns.Add(Kolom.Vink("", "Kiezen", Sub() Tel(), 44))
		_grid.Columns.Add(Kolom.Tekst("Medewerker", "Medewerker", 150, 0, Nothing))
		_grid.Columns.Add(Kolom.Tekst("Datum", "Datum", 108, 0, "{0:dd/MM/yyyy}"))
		_grid.Columns.Add(Kolom.Tekst("Tijd", "TijdTekst", 120, 0, Nothing))
		_grid.Columns.Add(Kolom.Rechts(VertaalFuncties.Vt("Uren", "kolom"), "Uren", "{0:0.##}", 60, False))
		_grid.Columns.Add(Kolom.Tekst("Project", "ProjectId", 95, 0, Nothing))
		_grid.Columns.Add(Kolom.Lang("Omschrijving", "Omschrijving", 140, Nothing, 2, False))
		_grid.Columns.Add(Kolom.Tekst("Soort", "SoortTekst", 120, 0, Nothing))
		_grid.Columns.Add(Kolom.Badge(Of CloudRegistratie)("Toestand", Function(c) If(c.Toestand = "Klaar", VertaalFuncties.Vt("Klaar", "tikking"), c.Toestand), 100))
		_grid.Columns.Add(Kolom.Lang("Meldingen", "MeldingTekst", 140, Nothing, 2, False))
		' Only the header-less tick column stays editable: an empty or Nothing header compares
		' equal to "" in Visual Basic, so every other column becomes read-only.
		For Each kolom In _grid.Columns
			If kolom.Header?.ToString() <> "" Then kolom.IsReadOnly = True
		Next

		_boek.Classes.Add("Primary")
		AddHandler _boek.Click, Async Sub(s, e) Await BoekAsync()
		Dim negeren As New Button With {.Content = "Negeren"}
		negeren.Classes.Add("Secondary")
		ToolTip.SetTip(negeren, "De aangeduide lijnen niet boeken (blijven bewaard; met 'ook genegeerde tonen' kan je ze terughalen).")
		AddHandler negeren.Click, Async Sub(s, e) Await NegeerAsync(True)
		Dim herstellen As New Button With {.Content = "Terug open zetten"}
		herstellen.Classes.Add("Secondary")
		AddHandler herstellen.Click, Async Sub(s, e) Await NegeerAsync(False)
		Dim acties As New StackPanel With {.Orientation = Orientation.Horizontal, .Spacing = 8, .Margin = New Thickness(0, 10, 0, 0)}
		For Each wat In {_boek, negeren, herstellen}
			acties.Children.Add(wat)
		Next
		_melding.VerticalAlignment = VerticalAlignment.Center
		acties.Children.Add(_melding)

		Dim rooster As New Grid With {.RowDefinitions = New RowDefinitions("Auto,Auto,*,Auto")}
		rooster.Children.Add(koprij)
		Grid.SetRow(opties, 1)
		rooster.Children.Add(opties)
		Grid.SetRow(_grid, 2)
		rooster.Children.Add(_grid)
		Grid.SetRow(acties, 3)
		rooster.Children.Add(acties)
		Content = rooster
		' Posted to the UI dispatcher so the first load runs after the constructor has returned,
		' not inside it.
		Dispatcher.UIThread.Post(Async Sub() Await LaadAsync())
	End Sub

	Private Sub Tel()
		' Only ticked lines that are still open (Status 0) count, so ticks on booked or ignored
		' lines shown via _alles are ignored.
		Dim gekozen = _lijst.Where(Function(c) c.Kiezen AndAlso c.Status = 0).ToList
		' Example: two open ticked lines of 1.5 and 2.25 hours give "2 lijnen boeken (3.75 u)".
		_boek.Content = If(gekozen.Count <> 0, VertaalFuncties.VtF($"{gekozen.Count} lijnen boeken ({gekozen.Sum(Function(c) c.Uren):0.##} u)"), "Boeken")
		' Needs both at least one counted line and write access.
		_boek.IsEnabled = gekozen.Count > 0 AndAlso _diensten.Mag(46, Aanmelding.Toegang.Schrijf)
		Dim openLijnen = _lijst.Where(Function(c) c.Status = 0).Count()
		' Example: 5 open lines, 2 of them with messages, give "5 open in de wachtlijst, 2 na te
		' kijken."; an empty list gives "De wachtlijst is leeg.".
		_melding.Text = If(_lijst.Count <> 0, VertaalFuncties.VtF($"{openLijnen} open in de wachtlijst") & If(_lijst.Any(Function(c) c.Status = 0 AndAlso c.Meldingen.Count > 0), VertaalFuncties.VtF($", {_lijst.Where(Function(c) c.Status = 0 AndAlso c.Meldingen.Count > 0).Count()} na te kijken"), "") & ".", "De wachtlijst is leeg.")
	End Sub

	Private Async Function LaadAsync() As Task
		' On failure, _lijst and the grid keep their previous contents; only the message changes.
		Try
			_lijst = Await _diensten.TaltenixMobile.WachtlijstAsync(_alles.IsChecked.GetValueOrDefault())
			_grid.ItemsSource = _lijst
			Tel()
		Catch ex As Exception
			_melding.Text = VertaalFuncties.Vt("Laden lukte niet: ") & ex.Message
		End Try
	End Function

	''' <summary>
	''' Returns the login plus a short description of where it came from, which OphalenAsync puts
	''' into its confirmation text.
	''' </summary>
	Private Async Function VerbindingAsync() As Task(Of (TaltenixMobileVerbinding, String))
		Dim ins = Instellingen.Huidig
		Dim url = If(ins.TaltenixMobileUrl <> "", ins.TaltenixMobileUrl, "http://www.mobiel-dienst.example/OfflineServiceV2/CloudOfflineService.asmx")
		Dim aanmelding = Await _diensten.TaltenixMobile.SyncAanmeldingAsync()
		' A complete synctool login stored in the database takes priority, but its URL is always
		' replaced by the configured or default one.
		If aanmelding.IsVolledig Then
			aanmelding.Url = url
			Return (aanmelding, VertaalFuncties.VtF($"de instellingen van de synctool in {ins.Database}"))
		End If
		' This fallback from the ERP settings, with key and password decrypted, may itself be
		' incomplete; the caller checks IsVolledig.
		Return (New TaltenixMobileVerbinding With {
				.Url = url, .Bedrijf = ins.TaltenixMobileBedrijf,
				.Gebruiker = ins.TaltenixMobileGebruiker, .Sleutel = Instellingen.Ontsleutel(ins.TaltenixMobileSleutelVersleuteld), .Wachtwoord = Instellingen.Ontsleutel(ins.TaltenixMobileWachtwoordVersleuteld)}, VertaalFuncties.Vt("de ERP-instellingen"))
	End Function

	Private Async Function OphalenAsync() As Task
		Dim verbinding As (TaltenixMobileVerbinding, String)
		Try
			verbinding = Await VerbindingAsync()
		Catch ex As Exception
			_melding.Text = VertaalFuncties.Vt("Ophalen lukte niet: ") & ex.Message
			Return
		End Try
		Dim aanmelding = verbinding.Item1
		If Not aanmelding.IsVolledig Then
			_melding.Text = VertaalFuncties.VtF($"Geen aanmelding voor TaltenixMobile: de database {Instellingen.Huidig.Database} heeft geen instellingen van de synctool, en ook de ERP-instellingen zijn niet volledig.")
			Return
		End If
		Dim testmodus = _test.IsChecked.GetValueOrDefault()
		Dim clouddatabase = Instellingen.Huidig.CloudConnectionString()
		' Test mode needs a cloud connection string, so it stops here before anything is fetched.
		If testmodus AndAlso clouddatabase = "" Then
			_melding.Text = "Testmodus: vul eerst de clouddatabase in bij Instellingen, zodat het ERP zelf een back-up kan maken en alles terugzetten. Er is niets opgehaald."
			Return
		End If
		Dim tekst = VertaalFuncties.VtF($"Ophalen voor bedrijf '{aanmelding.Bedrijf}' (uit {verbinding.Item2}). ") &
		 VertaalFuncties.Vt(If(testmodus, "Testmodus: het ERP maakt eerst een back-up in de clouddatabase, haalt op en zet daarna alles terug zoals het was; de synctool krijgt dezelfde lijnen nog.", "TaltenixMobile zet de opgehaalde lijnen daarna op 'gesynchroniseerd': de synctool krijgt ze niet meer."))
		' Only answer 1 continues; any other dialog result cancels the fetch.
		If Await Dialoog.VraagAsync(Me, "Ophalen uit TaltenixMobile", tekst, "Annuleren", "Ophalen") <> 1 Then Return
		' Disabled for the whole fetch and re-enabled in Finally, also after an error.
		_ophalen.IsEnabled = False
		_melding.Text = If(testmodus, "Back-up, ophalen en terugzetten…", "Ophalen…")
		Try
			Dim log = ""
			Dim resultaat As OphaalResultaat
			If testmodus Then
				' Test mode returns the result together with a log text; the normal fetch returns
				' only the result, so log stays empty.
				Dim testResultaat = Await _diensten.TaltenixMobile.OphalenTestAsync(aanmelding, clouddatabase, _tijdsregistraties.IsChecked.GetValueOrDefault(), _jobregistraties.IsChecked.GetValueOrDefault())
				resultaat = testResultaat.Item1
				log = testResultaat.Item2
			Else
				resultaat = Await _diensten.TaltenixMobile.OphalenAsync(aanmelding, _tijdsregistraties.IsChecked.GetValueOrDefault(), _jobregistraties.IsChecked.GetValueOrDefault())
			End If
			' Reloading runs Tel, which sets _melding to the count text; the summary below then
			' puts that text at its end.
			Await LaadAsync()
			' Example: one entry per table, such as "Tijdsregistraties: 12 van de dienst", joined
			' with commas.
			Dim perTabel = String.Join(", ", resultaat.PerTabel.Select(Function(x) VertaalFuncties.VtF($"{x.Item1}: {x.Item2} van de dienst")))
			_melding.Text = String.Format("{0}: ", aanmelding.Bedrijf) &
			 If(resultaat.Fout <> "", VertaalFuncties.Vt("niet (alles) opgehaald: ") & resultaat.Fout & " ", "") &
			 If(perTabel <> "", perTabel & " → ", "") &
			 VertaalFuncties.VtF($"{resultaat.Nieuw} nieuw in de wachtlijst") & If(resultaat.AlInWachtlijst > 0, VertaalFuncties.VtF($", {resultaat.AlInWachtlijst} stonden er al"), "") & "." & " " & _melding.Text
			' Shown only when test mode produced a log; a log containing "OPGELET" gets the
			' warning title.
			If log <> "" Then Await Dialoog.VraagAsync(Me, If(log.Contains("OPGELET"), "Testmodus: nakijken!", "Testmodus: teruggezet"), log & VertaalFuncties.VtF($" (Scripts en ruwe antwoorden in {SqlMap}.)"), "OK")
		Catch ex As Exception
			_melding.Text = VertaalFuncties.Vt("Ophalen lukte niet: ") & ex.Message
		Finally
			_ophalen.IsEnabled = True
		End Try
	End Function

	Private Async Function BoekAsync() As Task
		' Commits a pending tick edit into its item first; otherwise the last checkbox click might
		' not yet be in Kiezen.
		_grid.CommitEdit()
		' Uses the same filter as Tel, so the dialog count matches the button caption.
		Dim gekozen = _lijst.Where(Function(c) c.Kiezen AndAlso c.Status = 0).ToList
		If gekozen.Count = 0 Then Return
		' Lines with messages are only reported in the confirmation, not kept out of the booking.
		Dim metMelding = gekozen.Where(Function(c) c.Meldingen.Count > 0).Count()
		If Await Dialoog.VraagAsync(Me, "Uren boeken",
	VertaalFuncties.VtF($"{gekozen.Count} lijnen ({gekozen.Sum(Function(c) c.Uren):0.##} u) boeken als uren?") &
	If(metMelding > 0, VertaalFuncties.VtF($" Bij {metMelding} ervan staat een melding."), ""), "Annuleren", "Boeken") <> 1 Then Return

		Try
			' Item1 is the number of lines booked, Item2 the texts of the lines that were not
			' booked.
			Dim resultaat = Await _diensten.TaltenixMobile.BoekWachtlijstAsync(gekozen)
			Await LaadAsync()
			_melding.Text = VertaalFuncties.VtF($"{resultaat.Item1} lijnen geboekt.") &
	If(resultaat.Item2.Count > 0, VertaalFuncties.Vt(" Niet geboekt: ") & String.Join(" | ", resultaat.Item2.Take(5)), "")
		Catch ex As Exception
			_melding.Text = VertaalFuncties.Vt("Boeken lukte niet: ") & ex.Message
		End Try
	End Function

	Private Async Function NegeerAsync(negeren As Boolean) As Task
		' Acts on the grid's row selection, not on the Kiezen ticks; negeren True ignores the
		' lines, False reopens them.
		Dim gekozen = _grid.SelectedItems.OfType(Of CloudRegistratie).ToList
		If gekozen.Count = 0 Then
			_melding.Text = "Duid eerst lijnen aan (Ctrl- of Shift-klik voor meerdere)."
			Return
		End If
		Try
			Await _diensten.TaltenixMobile.NegeerAsync(gekozen.Select(Function(c) c.Id), negeren)
			Await LaadAsync()
		Catch ex As Exception
			_melding.Text = VertaalFuncties.Vt("Bijwerken lukte niet: ") & ex.Message
		End Try
	End Function

End Class
