' Data classes for sales invoices and their side data. Factuur extends Verkoopdocument with due
' date, payment term, structured communication, billing company, status flags and amounts, and
' reports through Vergrendeld whether it may still be edited. Betaling holds one payment, and
' FactuurKeuzelijsten holds the choice lists. Doeldocument describes a referenced quote as one
' display line. DoorboekResultaat collects the invoices produced by posting and the relations
' skipped along the way.
Imports PrivoNix.Relaties

Namespace Documenten

  ''' <summary>
  ''' Gegevens voor een verkoopfactuur, herinnering of kredietnota
  ''' </summary>
  Public Class Factuur
    Inherits Verkoopdocument
    Public Property Soort As FactuurSoort = FactuurSoort.Factuur
    ''' <summary>
    ''' FactuurRegels.Vervaldag can derive a due date from a date and a term code like
    ''' BetalingstermijnCode, but nothing in this class keeps the two in step.
    ''' </summary>
    Public Property Vervaldag As Date = Date.Today
    Public Property BetalingstermijnCode As Integer
    Public Property Betalingstermijn As String = ""
    ''' <summary>
    ''' FactuurRegels.Ogm builds this as 12 digits split 3/4/5 with slashes, the last two digits
    ''' being a mod-97 check where a remainder of 0 becomes 97.
    ''' </summary>
    Public Property Ogm As String = ""
    Public Property Facturatiebedrijf As Integer
    Public Property IsGeboekt As Boolean
    Public Property IsVerstuurd As Boolean
    Public Property IsAfgedrukt As Boolean
    Public Property IsNaarPeppol As Boolean
    Public Property IsBetaald As Boolean
    Public Property Betaald As Double
    Public Property IsAfgewerkt As Boolean
    Public Property Aanmanen As Boolean = True  ' Wordt altijd aangemaand behalve in geval van opzeggen
    Public Property Voorschot As Double
    Public Property Memo As String = ""
    Public Property ExtraVeld1 As String = ""
    Public Property ExtraVeld2 As String = ""
    Public Property ExtraVeld3 As String = ""
    ''' <summary>
    ''' IsGeboekt is tested first, so a booked invoice that also went via Peppol reports the booking
    ''' reason. An empty string means the invoice is still editable.
    ''' </summary>
    Public Overrides ReadOnly Property Vergrendeld As String
      Get
        Return If(IsGeboekt, "doorgeboekt naar de boekhouding: niet meer te wijzigen",
          If(IsNaarPeppol, "via Peppol verstuurd: niet meer te wijzigen", ""))
      End Get
    End Property
  End Class

  Public Class Betaling
    Public Property Volgnr As Integer
    Public Property Datum As Date = Date.Today
    Public Property Bedrag As Double
    Public Property Wijze As Integer = 7
    Public Property WijzeNaam As String = ""
    Public Property Opmerking As String = ""
    Public Property Ontvangen As Double
  End Class

  Public Class FactuurKeuzelijsten
    Public Property Statussen As New List(Of Keuze)
    Public Property BtwCodes As New List(Of BtwCode)
    Public Property Betalingstermijnen As New List(Of Keuze)
    Public Property Facturatiebedrijven As New List(Of Keuze)
    Public Property Betaalwijzen As New List(Of Keuze)
  End Class

  ''' <summary>
  ''' Oude of nieuwe offerte waarnaar het huidige document verwijst.
  ''' </summary>
  Public Class Doeldocument
    Public Property Nummer As String = ""
    Public Property Datum As Date?
    Public Property Referentie As String = ""
    Public Property Klant As String = ""
    Public Property Project As String = ""
    Public Property TotaalExcl As Double
    Public Overrides Function ToString() As String
      ' The amount is formatted with the fixed nl-BE culture, so 1234.5 always shows as "1.234,50
      ' excl." whatever the machine culture. A missing date, or a blank reference or project,
      ' simply drops that segment.
      Return Nummer &
        If(Datum.HasValue, " van " & Datum.Value.ToString("dd/MM/yyyy"), "") &
        If(Referentie.Trim = "", "", "  ·  " & Referentie.Trim) &
        If(Project.Trim = "", "", "  ·  " & Project.Trim) &
        "  ·  " & TotaalExcl.ToString("#,##0.00", Globalization.CultureInfo.GetCultureInfo("nl-BE")) & " excl."
    End Function
  End Class

  ''' <summary>
  ''' De facturen die gegenereerd werden bij het doorboeken.
  ''' </summary>
  Public Class DoorboekResultaat
    ''' <summary>
    ''' Named tuple fields let callers read the result without extra classes. Both lists start empty
    ''' rather than Nothing.
    ''' </summary>
    Public Property Facturen As New List(Of (Nummer As String, Soort As FactuurSoort))
    Public Property Overgeslagen As New List(Of (Relatienummer As String, Reden As String))
  End Class

End Namespace
