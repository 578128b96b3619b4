Namespace Aanmelding

  ''' <summary>
  ''' Een aangemelde gebruiker met z'n rechten.
  ''' </summary>
  Public Class Gebruiker

    Public Property Id As Integer

    Public Property Login As String = ""

    Public Property Naam As String = ""

    Public Property IsAdministrator As Boolean

    ''' <summary>Voorkeur-taal.</summary>
    Public Property Taal As Integer = 1

    ''' <summary>Per menu-id (TaltenixMenu.*) het toegangsniveau.</summary>
    Public Property Rechten As New Dictionary(Of Integer, Toegang)

    ''' <summary>De menu-id's waar de gebruiker enkel z'n eigen gegevens ziet.</summary>
    Public Property EnkelEigen As New HashSet(Of Integer)

    ''' <summary>Per menu-id het toegangsniveau voor de detailinhoud.</summary>
    Public Property DetailRechten As New Dictionary(Of Integer, Toegang)

    ''' <summary>De licentie van de installatie en welke modules er deel van uitmaken.</summary>
    Public Property Licentie As New Licentie

    Public Property KostprijzenVerborgen As Boolean

    Public Property AankoopprijzenVerborgen As Boolean

    Public Property PersoneelsprijzenTonen As Boolean

    ''' <summary>
    ''' A menu closed by the licence is refused even for administrators, so the licence check must
    ''' stay before the administrator check. A menu with no entry in Rechten gives no access.
    ''' Otherwise the stored level must be at least the one needed, compared by Toegang's underlying
    ''' value.
    ''' </summary>
    Public Function Mag(menuId As Integer, nodig As Toegang) As Boolean
      If Licentie.GeslotenMenus.Contains(menuId) Then Return False
      If IsAdministrator Then Return True

      Dim niveau As Toegang
      Return Rechten.TryGetValue(menuId, niveau) AndAlso niveau >= nodig
    End Function

    ''' <summary>Voor de detailinhoud van een scherm.</summary>
    Public Function MagDetail(menuId As Integer, nodig As Toegang) As Boolean
      ' This uses the same check order as Mag, but reads DetailRechten, which is kept separately
      ' from Rechten.
      If Licentie.GeslotenMenus.Contains(menuId) Then Return False
      If IsAdministrator Then Return True

      Dim niveau As Toegang
      Return DetailRechten.TryGetValue(menuId, niveau) AndAlso niveau >= nodig
    End Function

  End Class

End Namespace
