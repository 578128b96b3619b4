' Gives each document kind that a line can be booked through to an integer constant, and turns a
' kind into its Dutch display name. DocumentLijn.Spoor and Herkomst.ToString use Naam to label
' booking trails.
Namespace Documenten

Public NotInheritable Class Doorboekspoor
    Public Const Order As Integer = 1
    Public Const Leveringsbon As Integer = 2
    Public Const Factuur As Integer = 3
    Public Const Offerte As Integer = 4
    Public Const Project As Integer = 5
    Public Const Voorraad As Integer = 6
    Public Const Bestelbon As Integer = 7
    Public Const Werkbon As Integer = 9
    Public Const Werkvoorbereiding As Integer = 11
    Public Const Onderhoudscontract As Integer = 13
    Public Const Creditnota As Integer = 21

    ''' <summary>
    ''' The private constructor stops instances, so callers use only the constants and the shared
    ''' Naam.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function Naam(soort As Integer) As String
        Select Case soort
            Case Doorboekspoor.Order : Return "Orderbevestiging"
            Case Doorboekspoor.Leveringsbon : Return "Leveringsbon"
            Case Doorboekspoor.Factuur : Return "Factuur"
            Case Doorboekspoor.Offerte : Return "Offerte"
            Case Doorboekspoor.Project : Return "Project"
            Case Doorboekspoor.Voorraad : Return "Voorraad"
            Case Doorboekspoor.Bestelbon : Return "Bestelbon"
            Case Doorboekspoor.Werkbon : Return "Werkbon"
            Case Doorboekspoor.Werkvoorbereiding : Return "Werkvoorbereiding"
            Case Doorboekspoor.Onderhoudscontract : Return "Onderhoudscontract"
            Case Doorboekspoor.Creditnota : Return "Creditnota"
            ' An unlisted code such as 8 still yields a readable label, "Soort 8", instead of
            ' failing.
            Case Else : Return $"Soort {soort}"
        End Select
    End Function

End Class

End Namespace
