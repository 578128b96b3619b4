Imports System.Text.RegularExpressions

Namespace Uren
''' <summary>
''' Eén klap van een medewerker — via badge, of handmatig.
''' </summary>
Public Class Tikking
    '''<summary>Naam van de medewerker.</summary>
    Public Property Werknemer As String = ""
    '''<summary>Welke badge erop geklapt werd.</summary>
    Public Property Badge As String = ""
    '''<summary>De medewerker van de klap. 0 zolang er geen is.</summary>
    Public Property MedewerkerId As Integer
    '''<summary>Het project waarop geklapt werd.</summary>
    Public Property ProjectId As String = ""
    '''<summary>Wanneer geklapt werd.</summary>
    Public Property Moment As Date
    '''<summary>Tot wanneer — nog leeg zolang het loopt.</summary>
    Public Property Tot As Date?
    '''<summary>True bij een werfmelding.</summary>
    Public Property Werfmelding As Boolean
    '''<summary>True bij thuiswerk.</summary>
    Public Property Thuis As Boolean
    '''<summary>True als geklapt is om op firma te beginnen of te stoppen.</summary>
    Public Property OpFirma As Boolean
    '''<summary>True bij een pauze-klap.</summary>
    Public Property IsPauze As Boolean
    '''<summary>Het adres van de werf.</summary>
    Public Property Adres As String = ""
    '''<summary>Waar de klap vandaan komt, voluit.</summary>
    Public Property Omschrijving As String = ""

    ''' <summary>Zoekt een projectnummer in een werfmelding-omschrijving.</summary>
    Public Shared Function ProjectUit(tekst As String) As String
        ' Null counts as empty. After trimming, the text must start with at most four letters
        ' followed by three or more digits, and the match takes every digit up to the first
        ' non-digit. "ab1234 werf" gives "AB1234"; "abcde123" and "12 werf" give "".
        Dim m As Match = Regex.Match(If(tekst, "").Trim(), "^([A-Za-z]{0,4}\d{3,})")
        Return If(m.Success, m.Groups(1).Value.ToUpperInvariant(), "")
    End Function
End Class
End Namespace
