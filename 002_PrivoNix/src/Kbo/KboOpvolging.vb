Namespace Kbo
    ''' <summary>
    ''' De keuzelijsten voor de opvolging van prospect-ondernemingen.
    ''' </summary>
    Public Module KboOpvolging

        ''' <summary>
        ''' StatusVoor returns only values from this list; rename them together.
        ''' </summary>
        Public ReadOnly Property Statussen As IReadOnlyList(Of String) =
            {"Te contacteren", "Gecontacteerd", "Terugbellen", "Afspraak", "Offerte",
             "Klant geworden", "Geen interesse"}

        Public ReadOnly Property Kanalen As IReadOnlyList(Of String) =
            {"Telefoon", "Teams", "E-mail", "Bezoek"}

        Public ReadOnly Property Uitkomsten As IReadOnlyList(Of String) =
            {"Gesproken", "Niet bereikt", "Afspraak gemaakt", "Terugbellen", "Geen interesse"}

        ''' <summary>
        ''' De status die een uitkomst van een contactmoment meebrengt; de overige
        ''' uitkomsten geven "Gecontacteerd".
        ''' </summary>
        Public Function StatusVoor(uitkomst As String) As String
            ' Any other text, including "Gesproken", an empty string or Nothing, gives
            ' "Gecontacteerd"; "Niet bereikt" leads to a follow-up call.
            Select Case uitkomst
                Case "Afspraak gemaakt" : Return "Afspraak"
                Case "Terugbellen", "Niet bereikt" : Return "Terugbellen"
                Case "Geen interesse" : Return "Geen interesse"
                Case Else : Return "Gecontacteerd"
            End Select
        End Function

    End Module
End Namespace
