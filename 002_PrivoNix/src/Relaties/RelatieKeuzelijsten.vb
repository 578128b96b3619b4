Namespace Relaties

''' <summary>Verzameling van keuzes.</summary>
Public Class RelatieKeuzelijsten

    ''' <summary>Keuzes voor een lijst.</summary>
    Public Property Landen As New List(Of Keuze)

    ''' <summary>Keuzes voor een lijst.</summary>
    Public Property Talen As New List(Of Keuze)

    ''' <summary>Keuzes voor een lijst.</summary>
    Public Property BtwTypes As New List(Of Keuze)

    ''' <summary>Keuzes voor een lijst.</summary>
    Public Property BtwCodes As New List(Of BtwCodeKeuze)

    ''' <summary>Id van het btw-percentage waarmee we rekenen in de producten.</summary>
    Public Property StandaardBtwCode As Integer

    ''' <summary>Keuzes voor een lijst.</summary>
    Public Property Betalingstermijnen As New List(Of Keuze)

End Class

End Namespace
