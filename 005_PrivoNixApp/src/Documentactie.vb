''' <summary>
''' Een documentactie die een actie (commando) uitvoert voor het huidige document.
''' </summary>
Public Class Documentactie
''' <summary>
''' Korte tekst met de naam van de actie, los te gebruiken in de knop of het item.
''' </summary>
Public Property Tekst As String = ""

''' <summary>
''' Uitgebreidere tekst die de uitvoering van deze documentactie verklaart.
''' </summary>
Public Property Uitleg As String = ""

''' <summary>
''' Asynchronous action for the current document; Nothing until it is assigned.
''' </summary>
Public Property Actie As Func(Of Task)
End Class
