Namespace Eigen
#Region "Eigen knoppen"

''' <summary>
''' When-codes.
''' </summary>
Public NotInheritable Class KnopWanneer
	''' <summary>
	''' Nooit is the empty string, so a new EigenKnop with its default Wanneer counts as Nooit.
	''' </summary>
	Public Const Nooit As String = ""
	Public Const Bewaren As String = "bewaren"
	Public Const Dagelijks As String = "dagelijks"
	Public Const Datum As String = "datum"
	Public Const Klik As String = "klik"

	Private Sub New()
	End Sub

	''' <summary>
	''' Klik and datum return the code itself, unknown codes pass through unchanged, and Nothing
	''' becomes an empty string.
	''' </summary>
	Public Shared Function Label(w As String) As String
		Select Case w
			Case Klik : Return Klik
			Case Bewaren : Return "bij bewaren"
			Case Dagelijks : Return "elke dag"
			Case Datum : Return Datum
			Case Else : Return If(w, "")
		End Select
	End Function
End Class

''' <summary>
''' Soort stap.
''' </summary>
Public NotInheritable Class StapSoort
	Public Const VeldZetten As String = "veld"
	Public Const Taak As String = "taak"
	Public Const Werkbon As String = "werkbon"
	Public Const Offerte As String = "offerte"
	Public Const Mail As String = "mail"
	Public Const Chat As String = "chat"
	Public Const Pdf As String = "pdf"
	Public Const NieuweRij As String = "rij"
	Public Const Excel As String = "excel"
	Public Const Webhook As String = "webhook"

	''' <summary>
	''' The order of this list is the order Alle returns; Label takes the first match.
	''' </summary>
	Private Shared _Alle As IReadOnlyList(Of (Soort As String, Naam As String)) =
		New List(Of (Soort As String, Naam As String)) From {
		(VeldZetten, "Veld zetten"),
		(Taak, "Taak maken"),
		(Werkbon, "Werkbon maken"),
		(Offerte, "Verkoopofferte maken"),
		(Mail, "Mail met sjabloon"),
		(Chat, "Chatbericht"),
		(Pdf, "PDF met huisstijl"),
		(NieuweRij, "Rij in een andere tabel"),
		(Excel, "Excel naar een map"),
		(Webhook, "Webhook")
	}

	Private Sub New()
	End Sub

	Public Shared ReadOnly Property Alle As IReadOnlyList(Of (Soort As String, Naam As String))
		Get
			Return _Alle
		End Get
	End Property

	Public Shared Function Label(soort As String) As String
		' An unknown code yields the code itself as its label.
		Return (From s In Alle Where s.Soort = soort Select s.Naam).DefaultIfEmpty(soort).First
	End Function

	''' <summary>
	''' Stap die geldt voor alle rijen in plaats van voor de ene rij van het formulier.
	''' </summary>
	Public Shared Function VoorAlleRijen(soort As String) As Boolean
		' Only Excel steps run for all rows; every other kind uses the form's single row.
		Return soort = Excel
	End Function
End Class

''' <summary>
''' Eén stap van een eigen knop.
''' </summary>
Public Class KnopStap
	''' <summary>
	''' A new step defaults to setting a field.
	''' </summary>
	Public Property Soort As String = StapSoort.VeldZetten
	Public Property Veld As String = ""
	Public Property Waarde As String = ""
	Public Property Aan As String = ""
	Public Property Onderwerp As String = ""
	Public Property Tekst As String = ""
	Public Property Dagen As Integer
	Public Property Url As String = ""
	Public Property Map As String = ""
	Public Property Bestand As String = ""
	Public Property Tabel As String = ""
	''' <summary>
	''' Keys compare case-sensitively here, unlike EigenPdfVraag.Waarden.
	''' </summary>
	Public Property Waarden As New Dictionary(Of String, String)
	Public Property Sjabloon As String = ""
End Class

''' <summary>
''' Eigen knop bij een tabel.
''' </summary>
Public Class EigenKnop
	Public Property Id As Integer
	Public Property TabelId As Integer
	Public Property Naam As String = ""
	' Klik: handmatige knop; anders automatisch via Wanneer
	Public Property Klik As Boolean = True
	' Dagelijks, datum; naar KnopWanneer
	Public Property Wanneer As String = ""
	' Alleen bij datum: datumveld in tabel die bepaalt wanneer de knop klaar staat
	Public Property DatumVeld As String = ""
	Public Property Dagen As Integer = 30
	' Bij datum: of de knop ook opgeroepen moet worden als de datum in het verleden ligt
	Public Property OokVerleden As Boolean
	Public Property VanafUur As Integer = 7
	' Uitsluitend uitvoeren als voorwaarde voldaan wordt
	Public Property VoorwaardeVeld As String = ""
	' Inverse voorwaarde
	Public Property VoorwaardeNiet As Boolean
	Public Property VoorwaardeWaarde As String = ""
	Public Property Proef As Boolean
	Public Property Actief As Boolean = True
	Public Property Volgorde As Integer

	Public Property Stappen As New List(Of KnopStap)
	Public Property DoorId As Integer
	Public Property DoorNaam As String = ""

	Public Property GewijzigdOp As DateTime?
	Public Property GewijzigdDoor As String = ""

	Public Property LaatsteDag As DateTime?

	Public ReadOnly Property Automatisch As Boolean
		Get
			' Bewaren and klik are not automatic; only daily and date-driven buttons count as
			' automatic.
			Return Wanneer = KnopWanneer.Dagelijks OrElse Wanneer = KnopWanneer.Datum
		End Get
	End Property
End Class

''' <summary>
''' Logregel van een eigen knop.
''' </summary>
Public Class KnopLogRegel
	Public Property Id As Long
	Public Property Tijd As DateTime
	Public Property TabelId As Integer
	Public Property KnopId As Integer
	Public Property Knop As String = ""
	Public Property RijId As Long?
	Public Property Wanneer As String = ""
	Public Property Stap As String = ""
	Public Property Uitkomst As String = ""
	Public Property Melding As String = ""
	Public Property Door As String = ""
	Public Property Pc As String = ""

	Public ReadOnly Property WanneerTekst As String
		Get
			' Same label rules as KnopWanneer.Label, including an empty string for Nothing.
			Return KnopWanneer.Label(Wanneer)
		End Get
	End Property
End Class
#End Region

#Region "Eigen PDF-sjablonen"
''' <summary>
''' Vraag die bij aanmaak van een PDF beantwoord moet worden
''' </summary>
Public Class EigenPdfVraag
	Public Property Titel As String = ""
	Public Property Tabel As String = ""
	''' <summary>
	''' A list keeps its order and allows duplicate keys, unlike Waarden.
	''' </summary>
	Public Property Velden As New List(Of KeyValuePair(Of String, String))
	''' <summary>
	''' Keys ignore case, so field names that differ only in case share one entry.
	''' </summary>
	Public Property Waarden As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
	Public Property RelatieId As Integer
	Public Property Project As String = ""
	Public Property Sjabloon As String = ""
End Class
#End Region

End Namespace
