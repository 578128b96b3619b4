Imports System.Threading.Tasks
Imports Avalonia.Controls
Imports PrivoNix.Afdrukken
Imports PrivoNix.Data.Routes
Imports PrivoNix.Documenten
Imports PrivoNix.Relaties

''' <summary>
''' Bron van document data.
''' </summary>
Public MustInherit Class DocumentBron

	''' <summary>
	''' This is set only in the constructor and stays the same for the life of the source.
	''' </summary>
	Protected ReadOnly Diensten As Diensten

	Public MustOverride ReadOnly Property Naam As String
	Public MustOverride ReadOnly Property MenuId As Integer
	Public MustOverride ReadOnly Property PdfSoort As DocumentSoort?
	Public MustOverride ReadOnly Property Uitleg As String
	Public MustOverride ReadOnly Property ExtraTitel As String
	Public MustOverride Function LaadLijstenAsync() As Task
	Public MustOverride Function HaalAsync(nummer As String) As Task(Of Documenten.Verkoopdocument)
	Public MustOverride Function NieuwAsync(relatieId As Integer) As Task(Of Documenten.Verkoopdocument)
	Public MustOverride Function BewaarAsync(doc As Verkoopdocument) As Task(Of Documenten.DocumentResultaat)
	Public MustOverride Function Toestand(doc As Verkoopdocument) As String
	Public MustOverride Function Lijst() As Control
	Public MustOverride Function MaakExtra(gewijzigd As Action) As Control
	Public MustOverride Sub VulExtra(doc As Verkoopdocument, magBewaren As Boolean)
	Public MustOverride Sub LeesExtra(doc As Verkoopdocument)

	Protected Sub New(nieuweDiensten As Diensten)
		Me.Diensten = nieuweDiensten
	End Sub

	''' <summary>
	''' Both lists start empty rather than Nothing, so they can be read before anything fills
	''' them.
	''' </summary>
	Public Property Statussen As New List(Of Keuze)
	Public Property BtwCodes As New List(Of BtwCode)

	''' <summary>
	''' Naam enkelvoud kleine letter.
	''' </summary>
	Public ReadOnly Property NaamTaal As String
		Get
			Return VertaalFuncties.Vt(Naam, "aantal")
		End Get
	End Property

	''' <summary>
	''' Naam enkelvoud beginletter hoofdletter.
	''' </summary>
	Public ReadOnly Property TitelTaal As String
		Get
			Dim x As String = NaamTaal
			' x(0) throws when NaamTaal is empty, so the translated name needs at least one
			' character. Only the first character is upper-cased: a translated "offerte"
			' becomes "Offerte".
			Return Char.ToUpper(x(0)) & x.Substring(1)
		End Get
	End Property

	Public ReadOnly Property Titel As String
		Get
			' This uses the untranslated Naam, unlike TitelTaal. An empty Naam makes Naam(0)
			' throw.
			Return Char.ToUpper(Naam(0)) & Naam.Substring(1)
		End Get
	End Property

	''' <summary>
	''' Optionele actie naast opslaan.
	''' </summary>
	Public Overridable ReadOnly Property ActieTekst As String = ""

	''' <summary>
	''' Uitleg bij actie.
	''' </summary>
	Public Overridable ReadOnly Property ActieUitleg As String = ""

	''' <summary>
	''' Ondersteuning voor actie.
	''' </summary>
	Public Overridable Function ActieZichtbaar(doc As Verkoopdocument) As Boolean
		' By default the action shows only for a document that already has a number and is not
		' locked. A new, unsaved document never shows it.
		Return doc.Nummer <> "" AndAlso doc.Vergrendeld = ""
	End Function

	''' <summary>
	''' Voert actie uit.
	''' </summary>
	''' <param name="vanaf">Het formulier die de actie beheert.</param>
	Public Overridable Function ActieAsync(vanaf As Control, doc As Verkoopdocument) As Task(Of (String, Control))
		' The default does nothing and returns empty text with no control.
		Return Task.FromResult(Of (String, Control))(("", Nothing))
	End Function

	''' <summary>
	''' Tweede actie naast opslaan.
	''' </summary>
	Public Overridable ReadOnly Property Actie2Tekst As String = ""

	''' <summary>
	''' Uitleg bij actie2.
	''' </summary>
	Public Overridable ReadOnly Property Actie2Uitleg As String = ""

	''' <summary>
	''' Ondersteuning voor actie2.
	''' </summary>
	Public Overridable Function Actie2Zichtbaar(doc As Verkoopdocument) As Boolean
		' This uses the same rule as ActieZichtbaar: the document must have a number and must
		' not be locked.
		Return doc.Nummer <> "" AndAlso doc.Vergrendeld = ""
	End Function

	''' <summary>
	''' Voert actie2 uit.
	''' </summary>
	''' <param name="vanaf">Het formulier die de actie beheert.</param>
	Public Overridable Function Actie2Async(vanaf As Control, doc As Verkoopdocument) As Task(Of (String, Control))
		Return Task.FromResult(Of (String, Control))(("", Nothing))
	End Function

	''' <summary>
	''' Wordt aangeroepen na wijziging datum.
	''' </summary>
	Public Overridable Sub DatumGewijzigd(datum As Date)

	End Sub

	''' <summary>
	''' Wordt aangeroepen na bewaren.
	''' Geeft foutmelding, of leeg bij success.
	''' </summary>
	Public Overridable Function NaBewarenAsync(nummer As String) As Task(Of String)
		' An empty result means success, so this default never reports an error.
		Return Task.FromResult("")
	End Function

	''' <summary>
	''' Tekst voor datum.
	''' </summary>
	Public Overridable ReadOnly Property DatumLabel As String = "Datum"

	''' <summary>
	''' Tekst voor referentie.
	''' </summary>
	Public Overridable ReadOnly Property ReferentieLabel As String = "Referentie van de klant (bestelbon, werf)"

	''' <summary>
	''' Tekst voor eerste opmerking.
	''' </summary>
	Public Overridable ReadOnly Property Opmerking1Label As String = "Opmerking (komt op het document)"

	''' <summary>
	''' Tekst voor tweede opmerking.
	''' </summary>
	Public Overridable ReadOnly Property Opmerking2Label As String = ""

	''' <summary>
	''' Hoe groot het vak eerste opmerking moet zijn.
	''' </summary>
	Public Overridable ReadOnly Property Opmerking1Hoogte As Double = 0

	''' <summary>
	''' Moet de koppeling extra op een rij?
	''' </summary>
	Public Overridable ReadOnly Property CompacteKop As Boolean = True

	''' <summary>
	''' Moeten de panelen als tabbladen?
	''' </summary>
	Public Overridable ReadOnly Property ExtraAlsTabblad As Boolean = True

	Protected Property KopVinkjesPaneel As Control

	Public Overridable Function KopVinkjes() As Control
		' This returns Nothing unless a subclass has set KopVinkjesPaneel.
		Return KopVinkjesPaneel
	End Function

	Public Overridable Function ExtraSamenvatting() As String
		Return ""
	End Function

	Public Overridable Function KopVelden() As IList(Of Control)
		' Each call returns a new list, so a caller can change it without affecting later
		' calls.
		Return New List(Of Control)
	End Function

	Public Overridable Function ExtraTekstvelden() As IList(Of (String, TextBox))
		Return New List(Of (String, TextBox))
	End Function

	Public Overridable Function ExtraPanelen() As IList(Of Documentpaneel)
		Return New List(Of Documentpaneel)
	End Function

	Protected Property BalkElement As Control

	Public Overridable Function ToevoegbalkExtra() As Control
		' This returns Nothing unless a subclass has set BalkElement.
		Return BalkElement
	End Function

	Public Property TitelsBijwerken As Action

	''' <summary>
	''' Voert extra actie uit.
	''' </summary>
	Public Property Uitvoeren As Func(Of Bronactie, Task)

	''' <summary>
	''' Geeft het adres indien mogelijk, anders Nothing.
	''' </summary>
	Public Property Werfadres As Func(Of Routeadres)

	''' <summary>
	''' Geeft de tekst voor de toevoegknop.
	''' </summary>
	Public Overridable ReadOnly Property LijnKnopTekst As String = ""

	''' <summary>
	''' Geef de kolom waar het kleurfilter op moet staan.
	''' </summary>
	Public Overridable ReadOnly Property AanvullingKolom As String = ""
	''' <summary>
	''' Maak een lijn volgens het document.
	''' </summary>
	''' <param name="vanaf">Het formulier die de actie beheert.</param>
	''' <returns>De te bewaren lijn of Nothing.</returns>
	Public Overridable Function LijnKnopAsync(vanaf As Control, doc As Verkoopdocument) As Task(Of Documenten.DocumentLijn)
		' Nothing means there is no line to save.
		Return Task.FromResult(Of Documenten.DocumentLijn)(Nothing)
	End Function

	''' <summary>
	''' Bewerk de lijn.
	''' </summary>
	''' <param name="vanaf">Het formulier die de actie beheert.</param>
	''' <returns>Of de lijnen verwerkt moeten worden.</returns>
	Public Overridable Function BewerkLijnAsync(vanaf As Control, doc As Verkoopdocument, lijn As DocumentLijn) As Task(Of Boolean)
		' False means the lines do not need to be processed again.
		Return Task.FromResult(False)
	End Function

	''' <summary>
	''' Geeft de project soort of lege tekst als dit geen project maakt.
	''' </summary>
	Public Overridable Function ProjectSoort(doc As Verkoopdocument) As String
		' The match is exact and case-sensitive. Only "offerte" gets a different project type;
		' the listed names map to themselves. Any other name, or a name in different case,
		' returns "" and creates no project.
		Select Case Naam
			Case "offerte"
				Return "verkoopofferte"

			Case "werkbon", "factuur", "creditnota", "leveringsbon", "orderbevestiging", "werkvoorbereiding"
				Return Naam

			Case Else
				Return ""

		End Select
	End Function

	Public Overridable Function Opties() As IList(Of Documentoptie)
		' Each call returns a new, empty list, so the default offers no options.
		Return New List(Of Documentoptie)
	End Function

	''' <summary>
	''' Zet als nog niet doorverkocht.
	''' </summary>
	Public Overridable ReadOnly Property DoorboekSoort As PrivoNix.Data.Documenten.SqlDocumentacties.Soort? = Nothing

	Public Overridable ReadOnly Property Deelleveringen As Boolean = False
	Public Overridable ReadOnly Property SelectieTekst As String = ""
	Public Overridable Function Spoorsoort(doc As Verkoopdocument) As Integer
		Return 0
	End Function
	Public Overridable Function SelectieAsync(vanaf As Control, doc As Verkoopdocument, lijnen As IReadOnlyList(Of DocumentLijn)) As Task(Of (String, Control))
		' Without an override, running on part of the lines always returns this message and no
		' control.
		Return Task.FromResult(Of (String, Control))(("Dit kan niet voor een deel van de lijnen.", Nothing))
	End Function
	Public Overridable Function ExtraActies() As IList(Of Bronactie)
		' Each call returns a new, empty list, so no extra actions exist unless a subclass
		' overrides this.
		Return New List(Of Bronactie)
	End Function

	Public Overridable ReadOnly Property NaarProjectMogelijk As Boolean = False

	Public Overridable Function NaarProjectAsync(vanaf As Control, doc As Verkoopdocument) As Task(Of (String, Control))
		Return Task.FromResult(Of (String, Control))(("", Nothing))
	End Function
	Public Overridable ReadOnly Property VerkoophoeveelheidGebruiken As Boolean = False
	Public Overridable ReadOnly Property DocumentType As Integer = 0
	Public Overridable Function NaPdfAsync(nummer As String) As Task
		Return Task.CompletedTask
	End Function
End Class
