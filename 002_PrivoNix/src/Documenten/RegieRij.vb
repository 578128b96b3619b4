Namespace Documenten

''' <summary>
''' Regieregel in regieregister.
''' </summary>
Public Class Regierij

#Region " Properties "

  ''' <summary>
  ''' Used as its integer value in Sleutel, so renumbering the enum changes every key.
  ''' </summary>
  Public Property Soort() As RegieSoort

  ''' <summary>
  ''' Rowid of PK bij regieregister.
  ''' </summary>
  Public Property Volgnr As Integer
  Public Property WerknemerId As Integer
  Public Property Datum As Date
  Public Property Omschrijving As String = ""
  ''' <summary>
  ''' Artikelcode of foutcode
  ''' </summary>
  Public Property Code As String = ""
  Public Property Eenheid As String = ""
  Public Property Aantal As Double
  Public Property Prijs As Double
  Public Property Kostprijs As Double
  ''' <summary>
  ''' Controle voorafgaand aan Afrekenen en Archiveren. 
  ''' Geen controle: 0, verplichte controle: niet-nul.
  ''' </summary>
  Public Property Validatie As Integer
  ''' <summary>
  ''' Id van het artikel in ArtikelMetRelaties.
  ''' </summary>
  Public Property ArtikelId As Integer
  Public Property ArtikelType As Integer
  ''' <summary>
  ''' De rekening waarop deze regel geboekt gaat worden (vastgelegd in ArtikelRelaties).
  ''' </summary>
  Public Property Rekening As String = ""

  ''' <summary>
  ''' Te factureren fase van het project, of ruwe bouw voor bedrijfsgebouwen.
  ''' </summary>
  Public Property Fase As Integer

  Public Property Prijstype As Integer

#End Region ' Properties

#Region " Afleiden "

  ''' <summary>
  ''' Het gefactureerde bedrag: Aantal * Prijs.
  ''' </summary>
  Public ReadOnly Property Bedrag() As Double
    Get
      ' Rounded to 2 decimals with halves away from zero. Example: Aantal 0.5 × Prijs 0.25 =
      ' 0.125, which becomes 0.13.
      Return Math.Round(Aantal * Prijs, 2, MidpointRounding.AwayFromZero)
    End Get
  End Property

  ''' <summary>
  ''' Unieke sleutel voor deze regel in het afrekenlog.
  ''' </summary>
  Public ReadOnly Property Sleutel() As String
    Get
      ' The key combines Soort, the date as yyyyMMdd, WerknemerId and Volgnr. The time of day is
      ' dropped, so uniqueness depends on Volgnr within the same type, day and employee.
      Return $"{CInt(Soort)}|{Datum:yyyyMMdd}|{WerknemerId}|{Volgnr}"
    End Get
  End Property

#End Region ' Afleiden

End Class

''' <summary>
''' Factuuropties t.b.v. regieformulieren, voorschotfacturen, deelfacturen.
''' </summary>
Public Class RegieFactuurOpties

  Public Property Samenvatten As Boolean

End Class

Public Class ProjectOvername

  ''' <summary>
  ''' Uniek sleutelwoord van deze wijziging, het veld in het kwestie.
  ''' </summary>
  Public Property Sleutel As String = ""

  ''' <summary>
  ''' De titel van de waarde die gewijzigd wordt.
  ''' </summary>
  Public Property Titel As String = ""

  ''' <summary>
  ''' De huidige waarde van het veld (nog niet overgenomen).
  ''' </summary>
  Public Property Nu As String = ""
  ''' <summary>
  ''' De voorgestelde nieuve waarde.
  ''' </summary>
  Public Property Wordt As String = ""
  ''' <summary>
  ''' De door de gebruiker gekozen nieuwe waarde: Wordt of Nu.
  ''' </summary>
  Public Property Aan As Boolean = True

  Public Property Uitleg As String = ""

End Class

End Namespace
