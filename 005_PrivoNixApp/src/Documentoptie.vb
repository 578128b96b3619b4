Imports PrivoNix
Imports Microsoft.Win32

''' <summary>
''' Een documentoptie die standaard niet-zichtbaar is, maar optioneel zichtbaar gemaakt kan worden.
''' </summary>
Public Class Documentoptie
  Private Const RegisterSleutel As String = "Software\VB and VBA Program Settings\Taltenix\Settings"

  ''' <summary>
  ''' De naam en het locatie van het gebruikersinstellingenbestand, zonder extensie.
  ''' </summary>
  Public Property Bestand As String = ""

  ''' <summary>
  ''' De naam van de xaml die verwijst naar het gebruikersinstellingenbestand, zonder extensie.
  ''' </summary>
  Public Property Scherm As String = ""

  ''' <summary>
  ''' De naam van de gebruikersinstelling die deze documentoptie bevat.
  ''' </summary>
  Public Property Naam As String = ""

  ''' <summary>
  ''' Korte tekst die gebruikt wordt in GUIs en dergelijks om de gebruiker de opties te tonen
  ''' </summary>
  Public Property Tekst As String = ""

  ''' <summary>
  ''' De standaardwarde
  ''' </summary>
  Public Property Standaard As Boolean

  ''' <summary>
  ''' Uitgebreidere tekst die de werking van deze documentoptie verklaart.
  ''' </summary>
  Public Property Uitleg As String = ""

  ''' <summary>
  ''' Geeft aan of deze documentoptie in de ERP opgeslagen wordt of in Windows (Register voor Windows, INI-bestanden voor WINE).
  ''' </summary>
  Public Property InErp As Boolean = True

  ''' <summary>
  ''' Wordt geroepen na de wijziging van deze documentoptie, bijvoorbeeld vanuit een Sjabloon.
  ''' </summary>
  Public Property NaWijziging As Action

  Public Property BedrijfId As String = ""

  ''' <summary>
  ''' Geeft aan dat de waarde in het Windows-register gelezen en geschreven moet worden, ookal is InErp waar.
  ''' </summary>
  Public Property Register As Boolean

  ''' <summary>
  ''' Leest de waarde van de documentoptie.
  ''' </summary>
  Public Function Lees() As Boolean
    ' When Register is set, the value comes from the current user's registry key, whatever InErp
    ' says.
    If Register Then
      Try
        Using key = Registry.CurrentUser.OpenSubKey(RegisterSleutel)
          ' A missing key or a non-string value gives an empty string, so the default is returned.
          Dim waarde = If(TryCast(key?.GetValue(Naam), String), "").Trim()
          If waarde = "" Then
            Return Standaard
          Else
            ' Only "1", "-1" and "True" in any case count as true; "0" and any other text give
            ' False.
            If waarde = "1" Then
              Return True ' 1 is in QBasic True
            ElseIf waarde.Equals("True", StringComparison.OrdinalIgnoreCase) Then
              Return True
            ElseIf waarde = "-1" Then
              Return True ' Ook de zichtbare waarde van "True" in QBasic.
            Else
              Return False
            End If
          End If
        End Using
      Catch
        ' Any error while reading the registry falls back to the default instead of failing.
        Return Standaard
      End Try
    End If
    Return TaltenixGebruikersinstellingen.Lees(Bestand, Scherm, Naam, Standaard, "UserSettings")
  End Function

  ''' <summary>
  ''' Schrijft een nieuwe waarde voor de documentoptie.
  ''' </summary>
  Public Sub Zet(waarde As Boolean)
    If Register Then
      ' CreateSubKey creates the key when absent and opens it for writing; errors here are not
      ' caught.
      Using key = Registry.CurrentUser.CreateSubKey(RegisterSleutel) ' Of OpenSubKey
        ' Written as "1" or "0" text, matching what Lees accepts.
        key.SetValue(Naam, If(waarde, "1", "0"))
      End Using
    Else
      TaltenixGebruikersinstellingen.ZetTekst(Bestand, Scherm, Naam, If(waarde, "1", "0"), "UserSettings")
    End If
  End Sub

End Class
