' Describes one reservation of an article at a location for a document, with a quantity and an
' optional period. It derives whether that period has ended and a readable document kind.
Namespace Voorraad
Public Class ReservatieRij
    Public Property ArtId As Integer
    Public Property ArtType As Integer = 1
    Public Property Code As String = ""
    Public Property Omschrijving As String = ""

    Public Property DocSoort As Integer
    Public Property DocNummer As String = ""
    Public Property ProjectId As String = ""
    Public Property Klant As String = ""

    Public Property LocatieId As Integer
    Public Property Locatie As String = ""
    Public Property Plaats As String = ""

    Public Property Aantal As Double
    Public Property Van As Date?
    Public Property Tot As Date?

    Public ReadOnly Property IsVervallen As Boolean
        Get
            ' Only the date parts are compared, so a reservation ending today still counts as
            ' active, and one without Tot never expires.
            Return Tot.HasValue AndAlso Tot.Value.Date < Date.Today
        End Get
    End Property

    Public ReadOnly Property DocNaam As String
        Get
            ' Kind 5 and unknown kinds have no name here and fall to the generic text, for example
            ' Soort 5.
            Select Case DocSoort
                Case 1 : Return "Factuur"
                Case 2 : Return "Leveringsbon"
                Case 3 : Return "Orderbevestiging"
                Case 4 : Return "Verkoopofferte"
                Case 6 : Return "Werkbon"
                Case 7 : Return "Werkvoorbereiding"
                Case 8 : Return "Bestelbon"
                Case 9 : Return "Offerte"
                Case Else : Return $"Soort {DocSoort}"
            End Select
        End Get
    End Property

End Class

End Namespace  ' PrivoNix.Voorraad
