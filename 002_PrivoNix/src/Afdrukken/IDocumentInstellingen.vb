' Lists, fetches and saves document settings keyed by an Integer report. LaatsteDocumentAsync
' pairs a String with a nullable DocumentSoort.
Namespace Afdrukken
Public Interface IDocumentInstellingen

    ' Lijst

    Function LijstAsync() As Task(Of List(Of DocumentInstellingKort))
    Function LijstenAsync() As Task(Of DocumentInstellingLijsten)

    ' Fiche

    Function HaalAsync(report As Integer) As Task(Of DocumentInstelling)
    Function BewaarAsync(d As DocumentInstelling) As Task(Of String)
    Function LaatsteDocumentAsync(report As Integer) As Task(Of (String, DocumentSoort?))
End Interface
End Namespace
