' Supplies the werkbon-specific behaviour of a document source built on DocumentBron: fixed labels
' and texts, the shared list of werkbon options, the state text, the rules for when the actions
' are visible, and the header controls. The actions themselves are handed to helpers such as
' DoorboekenAsync, Voorraadactie, WerkbonKopieren, OrderUitvoeren and WerkbonVerplaatsen; the
' werkbon's Nummer is passed along and "" counts as not yet saved. The header state lives in
' instance fields: chosen employee ids, time boxes and the three extra-field arrays.
' ExtraSamenvatting, ToonMeerKnop and ToonVeldNamen read those fields back, so the controls must
' be built first; MaakVelden fills the three arrays that ToonVeldNamen uses.
Imports Avalonia.Controls
Imports Avalonia.Layout
Imports PrivoNix.Afdrukken
Imports PrivoNix.Documenten
Imports PrivoNix.Gebruikers
Imports PrivoNix.Aanmelding
Imports PrivoNix.Data.Documenten

Partial Public Class WerkbonBron
	Inherits DocumentBron

	''' <summary>
	''' The lookup lists; WerknemerNaam searches its Werknemers by Id.
	''' </summary>
	Private _lijsten As New WerkbonKeuzelijsten()
	Private _afgewerkt As CheckBox
	Private _geannuleerd As CheckBox
	Private _van As TextBox
	Private _tot As TextBox
	Private _techniekers As WrapPanel
	Private _kiesTechnieker As ComboBox
	Private _staat As TextBlock
	''' <summary>
	''' Ids of the chosen employees, in order; ExtraSamenvatting turns them into names and shows the
	''' first one by name.
	''' </summary>
	Private ReadOnly _gekozen As New List(Of Integer)
	Private _voorkeuren As New GebruikerVoorkeuren()
	Private _gewijzigd As Action
	Private _magBewaren As Boolean
	Private _vullen As Boolean
	Private _km As TextBox
	Private _forfait As TextBox
	Private _kmFactureren As CheckBox
	Private _kmBerekenen As Button
	Private _laatsteContract As Integer
	Private _afspraakMail As Button
	Private _kopVinkjes As Control
	Private _huidigNummer As String = ""
	Private _inAanvraag As CheckBox
	Private _gepland As CheckBox
	Private _naarCloud As CheckBox
	Private _vervolgbon As CheckBox
	Private _bonBinnen As CheckBox
	Private _inBestelling As CheckBox
	Private _voorUitvoering As CheckBox
	Private _betaald As CheckBox
	Private _voorafbetaald As CheckBox
	Private _meerVinkjes As WrapPanel
	Private _meerKnop As Button
	Private _onzeRef As TextBox
	Private _intern As TextBox
	Private _veldenPaneel As Control
	''' <summary>
	''' Three slots each (indices 0 to 2), one per extra field, matching every For i = 0 To 2 loop
	''' and the three field columns.
	''' </summary>
	Private ReadOnly _veldWaarden(2) As TextBox
	Private ReadOnly _veldLabels(2) As TextBlock
	Private ReadOnly _veldNaamVakken(2) As TextBox
	Private _veldNamen As String() = {"", "", ""}
	Private _namenWijzigen As Button
	''' <summary>
	''' Set to True on every text change in a name box, so it also turns True when a name is typed
	''' and then restored.
	''' </summary>
	Private _namenGewijzigd As Boolean
	Private _fotoPaneel As Control
	Private _fotos As WrapPanel
	Private _fotoMelding As TextBlock
	Private _fotoToevoegen As Button
	Private _aantalFotos As Integer
	Private _fotosVan As String

	''' <summary>
	''' Always 9: the document is not read, so every werkbon gets the same value.
	''' </summary>
	Public Overrides Function Spoorsoort(doc As Verkoopdocument) As Integer
		Return 9
	End Function

	Public Sub New(diensten As Diensten)
		MyBase.New(diensten)
	End Sub

	Public Overrides ReadOnly Property Naam As String = "werkbon"
	Public Overrides ReadOnly Property ExtraTitel As String = "Uitvoering"
	Public Overrides ReadOnly Property MenuId As Integer = 71
	Public Overrides ReadOnly Property PdfSoort As DocumentSoort? = DocumentSoort.Werkbon

	Public Overrides ReadOnly Property Uitleg As String = "Voorraad: 'Voorraad afboeken bij bewaren' " &
		"naast de knop 'Uren…'. Contractprijzen: kies het contract bij de uren. Reserveren: knop " &
		"'Voorraad…'; picken: tabblad Picken bij Werkbonnen."

	Public Overrides ReadOnly Property DatumLabel As String = "Datum (uitvoering)"

	Public Overrides ReadOnly Property ReferentieLabel As String = "Referentie van de klant (bestelbon, werf)"

	Public Overrides ReadOnly Property Opmerking1Label As String = "Wat moet er gebeuren (werkbeschrijving)"

	Public Overrides ReadOnly Property Opmerking2Label As String = "Opmerking"

	Public Overrides ReadOnly Property Opmerking1Hoogte As Double = 64

	Public Overrides ReadOnly Property LijnKnopTekst As String = "Uren…"

	Private _lijnenBij As New List(Of Integer)

	Public Property Vooraf As (Datum As Date, Start As TimeSpan?, Eind As TimeSpan?, PersoneelId As Integer)?

	''' <summary>
	''' Stamped by MaakOptie on every werkbon option as its file and screen.
	''' </summary>
	Private Const OptieBestand = "WorkdocSettings.xml"
	Private Const OptieScherm = "FWorkDoc"

	Public Overrides ReadOnly Property ActieUitleg As String = "Maakt een factuur of leveringsbon van wat " &
		"er op deze werkbon nog door te boeken is: lijn per lijn of als 1 lijn (zoals TALTENIX)."

	Public Overrides ReadOnly Property Actie2Tekst As String = "Voorraad…"

	Public Overrides ReadOnly Property Actie2Uitleg As String = "Het materiaal dat nog niet van de " &
		"voorraad komt, reserveren (voor de picklijst) of meteen afboeken van de standaardlocatie van " &
		"elk artikel."

	Private _afboeken As CheckBox

	Public Overrides ReadOnly Property CompacteKop As Boolean = True

	Private Const MaxFotoGrootte As Integer = 26214400

	''' <summary>
	''' Shared by every instance and kept in the order declared; each entry passes name, text,
	''' default, inErp and explanation, e.g. CopyRemark defaults to True and has InErp True.
	''' </summary>
	Friend Shared ReadOnly WerkbonOpties As New List(Of Documentoptie) From {
		MaakOptie("StandardInvoice", "Te factureren standaard aanvinken", False, True,
		  "Een nieuwe werkbon: materiaal, uren en km te factureren, validatie in regie."),
		MaakOptie("CopyRemark", "Opmerking overnemen", True, True,
		  "Een nieuwe werkbon krijgt de opmerking van de vorige werkbon van deze klant."),
		MaakOptie("UseEAN", "Met EAN-code werken", False, False,
		  "In TALTENIX zoek je met deze optie op EAN-code. In de ERP vind je een artikel altijd ook op " &
			  "zijn EAN-code, met of zonder deze optie."),
		MaakOptie("UseLaborPrice", "Uren boeken aan de hand van uurcodes", True, False,
		  "In TALTENIX herrekent de werkbon de uurprijs volgens de uurcode. De ERP herrekent bestaande " &
			  "uren niet: de uurprijs blijft zoals ingevuld of zoals de ERP ze voorstelt bij een " &
			  "nieuwe urenlijn."),
		MaakOptie("StartFollowUp", "Betalingsopvolging starten na afsluiten bon", False, False,
		  "In TALTENIX opent het venster van de betalingen als je een gewijzigde werkbon sluit. In de " &
			  "ERP gebeurt er dan niets: open de betalingen zelf op de factuur."),
		MaakOptie("AutomaticToBeExecuted", "‘Voor uitvoering’ automatisch aanvinken", False, True,
		  "Bij bewaren: als al het materiaal gepickt en geleverd is, komt de werkbon op ‘voor uitvoering’."),
		MaakOptie("AutomaticInOrder", "‘In bestelling’ automatisch aanvinken", False, True,
		  "Bij bewaren: als er nog materiaal te picken of te leveren is, komt de werkbon op " &
			  "‘in bestelling’."),
		MaakOptie("AutomaticReserveOrder", "Automatisch reserveren/bestellen", False, True,
		  "Bij bewaren, voor elke nieuwe materiaallijn: ligt er genoeg vrij in voorraad, dan wordt ze " &
			  "gereserveerd; anders komt ze op ‘te bestellen’."),
		MaakOptie("TransferMemo", "Omschrijving der werken overnemen", False, True,
		  "Bij factureren of doorboeken naar een leveringsbon komt de omschrijving der werken onderaan " &
			  "het memo."),
		MaakOptie("StandardFlSent", "‘Naar Cloud’ standaard aanvinken", False, True,
		  "Een nieuwe werkbon gaat meteen naar Taltenix Cloud."),
		MaakOptie("AllowanceNotOnManualArticles", "‘Toeslag op aankoopprijs’ niet toepassen op manuele artikelen", False, False,
		  "In TALTENIX geldt dit bij het herrekenen van de prijzen van de werkbon. De ERP herrekent die " &
			  "prijzen niet en past de toeslag dus ook niet aan.")
	}

	''' <summary>
	''' Builds one option and fills in the fixed OptieBestand and OptieScherm, so the list above
	''' gives only what differs per option.
	''' </summary>
	Private Shared Function MaakOptie(naam As String, tekst As String, standaard As Boolean, inErp As Boolean,
								  uitleg As String) As Documentoptie
		Return New Documentoptie With {.Bestand = OptieBestand, .Scherm = OptieScherm,
			.Naam = naam, .Tekst = tekst, .Standaard = standaard, .InErp = inErp, .Uitleg = uitleg}
	End Function

	''' <summary>
	''' Returns the shared list itself, not a new list, so every call and every instance gets the
	''' same object.
	''' </summary>
	Public Overrides Function Opties() As IList(Of Documentoptie)
		Return WerkbonOpties
	End Function

	Public Overrides ReadOnly Property DoorboekSoort As SqlDocumentacties.Soort?
		Get
			Return SqlDocumentacties.Soort.Werkbon
		End Get
	End Property

	''' <summary>
	''' The order of the checks sets priority: a werkbon that is both cancelled and invoiced shows
	''' "Geannuleerd", and an invoiced, finished one shows "Gefactureerd". CType throws if doc is
	''' not a Werkbon.
	''' </summary>
	Public Overrides Function Toestand(doc As Verkoopdocument) As String
		Dim w = CType(doc, Werkbon)
		If w.IsGeannuleerd Then Return "Geannuleerd"
		If w.IsGefactureerd Then Return "Gefactureerd"
		If w.IsAfgewerkt Then Return "Afgewerkt"
		Return "Open"
	End Function

	Public Overrides Function Lijst() As Control
		Return New WerkbonnenView(Diensten)
	End Function

	Public Overrides ReadOnly Property ActieTekst As String
		Get
			' Change rights on either of the two rights is enough; with neither the text is "",
			' which also hides SelectieTekst.
			If Not Diensten.Mag(14, Toegang.Wijzigen) AndAlso Not Diensten.Mag(34, Toegang.Wijzigen) Then Return ""
			Return "Doorboeken…"
		End Get
	End Property

	''' <summary>Een bewaarde werkbon die niet gefactureerd, geannuleerd of geblokkeerd is, is door te boeken.</summary>
	Public Overrides Function ActieZichtbaar(doc As Verkoopdocument) As Boolean
		Dim w = CType(doc, Werkbon)
		Return w.Nummer <> "" AndAlso Not w.IsGefactureerd AndAlso Not w.IsGeannuleerd AndAlso Not w.IsGeblokkeerd
	End Function

	''' <summary>
	''' Doorboeken van de werkbon.
	''' </summary>
	Public Overrides Function ActieAsync(vanaf As Control,
										 doc As Verkoopdocument) _
		As Task(Of (String, Control))

		' Nothing as the line list means the whole werkbon; SelectieAsync passes only the chosen
		' lines to the same method.
		Return DoorboekenAsync(vanaf, doc, Nothing)
	End Function

	Public Overrides ReadOnly Property SelectieTekst As String
		Get
			' Follows ActieTekst, so the selection action needs the same rights as the full
			' action.
			If ActieTekst = "" Then Return ""
			Return "Gekozen lijnen doorboeken…"
		End Get
	End Property

	Public Overrides Function SelectieAsync(vanaf As Control, doc As Verkoopdocument,
										 lijnen As IReadOnlyList(Of DocumentLijn)) _
		As Task(Of (String, Control))

		Return DoorboekenAsync(vanaf, doc, lijnen)
	End Function

	Public Overrides Function Actie2Zichtbaar(doc As Verkoopdocument) As Boolean
		Dim w = CType(doc, Werkbon)
		' True only for a saved, unblocked, uncancelled werkbon with at least one line that is not
		' hours, has an article with ArtikelType 1, is neither booked off nor reserved, and has a
		' quantity other than zero (negative quantities count too).
		Return (w.Nummer <> "") AndAlso (Not w.IsGeblokkeerd) AndAlso (Not w.IsGeannuleerd) AndAlso
			w.Lijnen.Any(Function(l) Not l.IsUren AndAlso l.ArtikelId <> 0 AndAlso l.ArtikelType = 1 AndAlso Not l.IsAfgeboekt AndAlso Not l.IsGereserveerd AndAlso l.Aantal <> 0)
	End Function

	Public Overrides Function ExtraActies() As IList(Of Bronactie)
		' A new list of four actions on each call; the lambdas capture Diensten and receive the
		' document when they run.
		Return New List(Of Bronactie) From {
			New Bronactie With {.Tekst = "Kopiëren (vervolgbon)…",
				.Uitleg = "Een kopie van deze werkbon: als vervolgbon (het nummer met een letter " &
					"erachter, vinkje Vervolgbon) of met een nieuw nummer, zoals Kopiëren in TALTENIX.",
				.Actie = Function(vanaf As Control, doc As Verkoopdocument) WerkbonKopieren.KopieerAsync(vanaf, Diensten, doc)},
			New Bronactie With {.Tekst = "Materiaal bestellen…",
				.Uitleg = "Het materiaal dat nog niet besteld is en niet van de voorraad komt: per " &
					"leverancier een bestelbon, met de werkbon en het project erop (Doorboeken › " &
					"Bestelbon in TALTENIX).",
				.Actie = Function(vanaf As Control, doc As Verkoopdocument) OrderUitvoeren.WerkbonBestellenAsync(vanaf, Diensten, doc.Nummer)},
			New Bronactie With {.Tekst = "Lijnen naar een andere werkbon…",
				.Uitleg = "Materiaal- en urenlijnen verplaatsen naar een andere open werkbon " &
					"(Verplaatsen naar andere werkbon in TALTENIX).",
				.Actie = Function(vanaf As Control, doc As Verkoopdocument) WerkbonVerplaatsen.VerplaatsAsync(vanaf, Diensten, doc)},
			Voorraadactie.RestantActie(Diensten, VoorraadDocument.Uitvoerdoc,
				Function(nr) VerkoopdocumentView.Werkbon(Diensten, nr))}
	End Function

	''' <summary>
	''' Afboeken van de lijnen die nog geen reservatie hebben, van de standaardlocatie van het artikel.
	''' </summary>
	Public Overrides Function Actie2Async(vanaf As Control,
										  doc As Verkoopdocument) _
		As Task(Of (String, Control))

		' Hands over a function that builds the werkbon view for this number, not a ready view, so
		' the view is only built if the helper calls it.
		Return Voorraadactie.AfboekenAsync(vanaf, Diensten, VoorraadDocument.Uitvoerdoc, doc.Nummer,
			Function() VerkoopdocumentView.Werkbon(Diensten, doc.Nummer))
	End Function

	Public Overrides Function KopVinkjes() As Control
		' Returns the field as is, so it is Nothing until the header checkboxes have been built.
		Return _kopVinkjes
	End Function

	Public Overrides Function ToevoegbalkExtra() As Control
		Return _afboeken
	End Function

	' De naam van een gekozen werknemer; "" als hij niet in de lijst staat.
	Private Function WerknemerNaam(id As Integer) As String
		' ?. gives Nothing when no employee has this id, and If turns that into "".
		Return If(_lijsten.Werknemers.FirstOrDefault(Function(w) w.Id = id)?.Naam, "")
	End Function

	''' <summary>
	''' Samenvatting van het vensterdeel: de gekozen werknemers en de tijd (van–tot).
	''' </summary>
	Public Overrides Function ExtraSamenvatting() As String
		Dim teTonen As New List(Of String)

		' de gekozen werknemers
		Dim namen = _gekozen.Select(AddressOf WerknemerNaam).Where(Function(n) n <> "").ToList()
		If namen.Count > 0 Then
			' With one or two names all are shown, e.g. "A, B"; with three names A, B, C it shows
			' "A +2".
			teTonen.Add(If(namen.Count <= 2, String.Join(", ", namen),
				$"{namen(0)} +{namen.Count - 1}"))
		End If

		' de tijd (van…tot…)
		Dim vanTekst = If(_van?.Text, "").Trim() : Dim totTekst = If(_tot?.Text, "").Trim()
		' Van "08:00" with an empty tot gives "08:00"; with tot "12:00" it gives "08:00–12:00". A
		' tot without a van shows nothing.
		If vanTekst <> "" Then teTonen.Add(vanTekst & If(totTekst <> "", "–" & totTekst, ""))

		Return String.Join(" · ", teTonen)
	End Function

	Private Sub ToonMeerKnop()
		' Nothing to update until the button has been built.
		If _meerKnop Is Nothing Then Return
		' While the extra checkboxes are open, the button only offers to close them.
		If _meerVinkjes.IsVisible Then _meerKnop.Content = "Minder ▴" : Return
		' Collects the captions of the ticked checkboxes in the panel; CStr expects each caption
		' to be text.
		Dim aangevinkt = _meerVinkjes.Children.OfType(Of CheckBox) _
			.Where(Function(c) c.IsChecked.GetValueOrDefault()).Select(Function(c) CStr(c.Content)).ToList()
		' Closed with nothing ticked gives "Meer ▾"; with ticked boxes X and Y it shows the
		' translated "Meer: " followed by "X, Y ▾".
		_meerKnop.Content = If(aangevinkt.Count = 0, "Meer ▾", VertaalFuncties.Vt("Meer: ") & String.Join(", ", aangevinkt) & " ▾")
	End Sub

	Public Overrides Function KopVelden() As IList(Of Control)
		' Label with tooltip above the reference box; KopVelden expects _onzeRef to be set before
		' it is called.
		Dim vak As New StackPanel With {.Spacing = 6}
		Dim titel = Kaart.CreateTextBlock("Onze referentie", {"FieldLabel"})
		ToolTip.SetTip(titel, "Onze eigen referentie; wordt vaak ingevuld bij het doorboeken " &
			"(bv. het dossier).")
		vak.Children.Add(titel) : vak.Children.Add(_onzeRef)
		Return New List(Of Control) From {vak}
	End Function

	Public Overrides Function ExtraTekstvelden() As IList(Of (String, TextBox))
		' One tuple of label and box, so the interne opmerking is shown with the other text
		' fields.
		Return New List(Of (String, TextBox)) From {("Interne opmerking (niet op de afdruk)", _intern)}
	End Function

	Private Function MaakVelden(gewijzigd As Action) As Control
		' Columns 0, 2 and 4 hold the three fields, with 16-wide gaps between them, and the Auto
		' column 6 holds the button.
		Dim veld As New Grid With {.ColumnDefinitions = New ColumnDefinitions("*,16,*,16,*,16,Auto")}

		For i = 0 To 2
			_veldLabels(i) = Kaart.CreateTextBlock("", {"FieldLabel"})

			' Name boxes start hidden; the button swaps them with the labels.
			_veldNaamVakken(i) = New TextBox With {
				.IsVisible = False, .MaxLength = 50,
				.Watermark = VertaalFuncties.VtF($"Naam van extra veld {i + 1}")}
			' Typing a name marks the names as changed and reports the change like any other edit.
			AddHandler _veldNaamVakken(i).TextChanged, Sub(s, e)
														   _namenGewijzigd = True
														   gewijzigd()
													   End Sub

			' Each change in a value box only reports the change; the values are not checked here.
			_veldWaarden(i) = New TextBox With {.MaxLength = 255}
			AddHandler _veldWaarden(i).TextChanged, Sub(s, e) gewijzigd()

			Dim kol As New StackPanel With {.Spacing = 6}
			kol.Children.Add(_veldLabels(i))
			kol.Children.Add(_veldNaamVakken(i))
			kol.Children.Add(_veldWaarden(i))
			' i * 2 puts the fields in columns 0, 2 and 4, skipping the gap columns.
			Grid.SetColumn(kol, i * 2)
			veld.Children.Add(kol)
		Next

		_namenWijzigen = New Button With {
				.Content = "✎  Namen wijzigen",
				.VerticalAlignment = VerticalAlignment.Bottom
			}
		_namenWijzigen.Classes.Add("Ghost")
		ToolTip.SetTip(_namenWijzigen, "De namen van de extra velden kiezen. Ze gelden voor alle werkbonnen en iedereen (zoals " &
				"in TALTENIX), en worden bewaard met deze werkbon.")
		AddHandler _namenWijzigen.Click, Sub(s, e)
											 ' All three name boxes are always shown or hidden
											 ' together, so the first box tells the state of all.
											 Dim toon = Not _veldNaamVakken(0).IsVisible
											 For i = 0 To 2
												 _veldNaamVakken(i).IsVisible = toon
												 _veldLabels(i).IsVisible = Not toon
											 Next
											 _namenWijzigen.Content = If(toon, "✓  Klaar", "✎  Namen wijzigen")
											 ' When editing closes, the labels take the newly
											 ' typed names.
											 If Not toon Then ToonVeldNamen()
										 End Sub
		Grid.SetColumn(_namenWijzigen, 6)
		veld.Children.Add(_namenWijzigen)
		Return veld
	End Function

	''' <summary>
	''' Needs MaakVelden to have filled the arrays; a label is visible only while its name box is
	''' hidden.
	''' </summary>
	Private Sub ToonVeldNamen()
		For i = 0 To 2
			Dim n = If(_veldNaamVakken(i).Text, "").Trim()
			' A name "  Werf " becomes the label "Werf"; a blank name in slot i = 1 gives the
			' translated "Extra veld 2".
			_veldLabels(i).Text = If(n = "", VertaalFuncties.VtF($"Extra veld {i + 1}"), n)
			_veldLabels(i).IsVisible = Not _veldNaamVakken(i).IsVisible
		Next
	End Sub

End Class
