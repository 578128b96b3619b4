Namespace Aanmelding

  ''' <summary>
  ''' De licentie van de installatie en welke modules er deel van uitmaken.
  ''' </summary>
  Public Class Licentie

    ''' <summary>Naam van de licentiehouder.</summary>
    Public Property Naam As String = ""

    ''' <summary>Het aantal gebruikers van de licentie.</summary>
    Public Property AantalGebruikers As Integer

    ''' <summary>Module-id (TaltenixModule) naar modulenaam, voor de aanwezige modules.</summary>
    Public Property Modules As New Dictionary(Of Integer, String)

    ''' <summary>De ontbrekende modules: module-id (TaltenixModule) naar modulenaam.</summary>
    Public Property Ontbrekend As New Dictionary(Of Integer, String)

    ''' <summary>De menu-id's (TaltenixMenu.*) die gesloten zijn.</summary>
    Public Property GeslotenMenus As New HashSet(Of Integer)

    ''' <summary>Ligt deze module in je licentie?</summary>
    Public Function Heeft(m As TaltenixModule) As Boolean
      ' Only Ontbrekend decides here, and Modules is not consulted. A module listed in neither
      ' dictionary counts as present, so an empty Ontbrekend grants every module.
      Return Not Ontbrekend.ContainsKey(CInt(m))
    End Function

  End Class

  ''' <summary>
  ''' Boodschappen voor wie de kostprijzen of aankoopprijzen verborgen zijn.
  ''' </summary>
  Public NotInheritable Class Kostprijsrecht

    ''' <summary>
    ''' Const strings are copied into the code that uses them, so changing this text needs a rebuild
    ''' of those callers.
    ''' </summary>
    Public Const Melding As String =
      "Kostprijzen en marges zijn voor jou verborgen (instelling van je gebruiker in TALTENIX)."

    Public Const AankoopMelding As String =
      "Aankoopprijzen zijn voor jou verborgen (instelling van je gebruiker in TALTENIX)."

    ''' <summary>
    ''' The class only holds constants and cannot be instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

  End Class

End Namespace
