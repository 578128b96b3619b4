' Holds one signature request for a quote: the recipient, token and link, send and expiry moments,
' the current status and the signer's name, role, remark, IP and PDF hash. Two read-only
' properties turn Status and Soort into display text.
Namespace Documenten
Public Class Handtekeningaanvraag
  Public Property Id As Integer
  Public Property Soort As PrivoNix.Afdrukken.DocumentSoort
  Public Property Nummer As String = ""
  Public Property Token As String = ""
  Public Property Link As String = ""
  Public Property Email As String = ""
  Public Property Klant As String = ""
  Public Property Titel As String = ""
  Public Property Verstuurd As Date
  Public Property Vervalt As Date
  Public Property Status As Handtekeningstatus
  Public Property Bekeken As Date?
  Public Property Beslist As Date?
  Public Property Naam As String = ""
  Public Property Functie As String = ""
  Public Property Opmerking As String = ""
  Public Property Ip As String = ""
  Public Property PdfHash As String = ""
  Public Property Verwerkt As Boolean
  ''' <summary>
  ''' Wie de aanvraag gemaakt heeft.
  ''' </summary>
  Public Property Door As String = ""

  Public ReadOnly Property StatusTekst As String
    Get
      ' Any status other than the four listed, including the enum's default, shows as waiting for
      ' a signature.
      Select Case Status
        Case Handtekeningstatus.Getekend : Return "Getekend"
        Case Handtekeningstatus.Geweigerd : Return "Geweigerd"
        Case Handtekeningstatus.Ingetrokken : Return "Ingetrokken"
        Case Handtekeningstatus.Vervallen : Return "Vervallen"
        Case Else : Return "Wacht op handtekening"
      End Select
    End Get
  End Property

  Public ReadOnly Property SoortTekst As String
    Get
      ' Only GroteOfferte is labelled "Offerte"; every other document kind reads as
      ' "Verkoopofferte".
      Return If(Soort <> PrivoNix.Afdrukken.DocumentSoort.GroteOfferte, "Verkoopofferte", "Offerte")
    End Get
  End Property
End Class
End Namespace
