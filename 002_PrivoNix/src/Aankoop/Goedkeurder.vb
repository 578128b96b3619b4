Namespace Aankoop

    ''' <summary>
    ''' An approver may come from a user account, an employee record or both; Bron reports which.
    ''' </summary>
    Public Class Goedkeurder
        Public Property Naam As String = ""
        Public Property Email As String = ""
        Public Property IsGebruiker As Boolean
        Public Property GebruikerId As Integer
        Public Property MedewerkerId As Integer
        Public Property Wachtend As Integer
        Public Property Toegewezen As Integer

        Public ReadOnly Property Bron As String
            Get
                ' The user side follows IsGebruiker, not GebruikerId. Only a user with a non-zero
                ' MedewerkerId gets the combined label, and neither a user nor an employee id
                ' gives "Onbekend".
                If Not IsGebruiker OrElse MedewerkerId = 0 Then
                    Return If(Not IsGebruiker, If(MedewerkerId = 0, "Onbekend", "Medewerker"), "Gebruiker")
                End If
                Return "Gebr. + medew."
            End Get
        End Property
        Public Property NieuwEmail As String = ""
    End Class

    ''' Beheerinstellingen voor het bevestigen van aankoopstaten.
    Public Class GoedkeurInstellingen
        ' Naam(-bron) van de financieel medewerker die deze taak uitvoert.
        Public Property Financieel As String = ""
        ' Projectleiders die de financiele lijnen toekennen mogen de taak
        ' ook uitvoeren.
        Public Property Projectleider As Boolean = True
        ' Herinneringsfrequentie: 0 geen, 1 dagelijks, 2 wekelijks.
        Public Property Herinnering As Integer
        ' De dag (1=ma ... 5=vr) waarop wekelijks een mail verzonden wordt.
        Public Property Weekdag As Integer = 1
        ' Na hoeveel dagen opeenvolgende herinneringen wegvallen; standaard
        ' 120 dagen.
        Public Property MaxDagen As Integer = 120
        ' Optioneel mailadres voor test (leeg: naar de financieel medewerker).
        Public Property TestAdres As String = ""
        ' Wanneer werden de herinneringen het laatst verzonden?
        Public Property LaatstVerstuurd As DateTime?
    End Class

    ''' Inhoud van een herinnering voor een goedkeurder die taken
    ''' in behandeling heeft (nog niet goedgekeurd).
    Public Class Herinnering
        Public Property Naam As String = ""
        Public Property Email As String = ""
        Public Property Facturen As New List(Of AankoopfactuurKort)
        Public Property Onderwerp As String = ""
        Public Property Html As String = ""
    End Class
End Namespace
