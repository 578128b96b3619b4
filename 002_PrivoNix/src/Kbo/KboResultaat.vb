' Holds a KBO search result (a list of companies plus a total count) and maps Belgian postal codes
' to province names. VanPostcode parses the code, walks the province names in list order, asks
' Gebieden for each province's inclusive number ranges and returns the first province whose range
' contains the number, or an empty string.
Namespace Kbo
    Public Class KboResultaat

        Public Property Ondernemingen As New System.Collections.Generic.List(Of KboOnderneming)
        Public Property Totaal As Integer

    End Class

#Disable Warning BC42025
    ''' <summary>
    ''' provincies en postcodes van België 
    ''' </summary>
    Public Module KboProvincies

        Public ReadOnly Property Namen As IReadOnlyList(Of String) = {"Antwerpen", "Brussel", "Henegouwen", "Limburg", "Luik", "Luxemburg", "Namen", "Oost-Vlaanderen", "Vlaams-Brabant", "Waals-Brabant", "West-Vlaanderen"}

        ''' <summary>
        ''' Ranges are inclusive and do not overlap; a name not listed here, including one differing
        ''' only in case, gets an empty array, so no postcode ever matches it.
        ''' </summary>
        Public Function Gebieden(naam As String) As (Integer, Integer)()
            Select Case naam
                Case "Brussel" : Return {(1000, 1299)}
                Case "Waals-Brabant" : Return {(1300, 1499)}
                Case "Vlaams-Brabant" : Return {(1500, 1999), (3000, 3499)}
                Case "Antwerpen" : Return {(2000, 2999)}
                Case "Limburg" : Return {(3500, 3999)}
                Case "Luik" : Return {(4000, 4999)}
                Case "Namen" : Return {(5000, 5999)}
                Case "Henegouwen" : Return {(6000, 6599), (7000, 7999)}
                Case "Luxemburg" : Return {(6600, 6999)}
                Case "West-Vlaanderen" : Return {(8000, 8999)}
                Case "Oost-Vlaanderen" : Return {(9000, 9999)}

                Case Else : Return {}
            End Select
        End Function

        Public Function VanPostcode(postcode As String) As String
            Dim cp As Integer
            ' A null postcode is treated as empty, and any text that does not parse as an integer
            ' returns "", for example "B-3500".
            If Not Integer.TryParse(If(postcode, "").Trim, cp) Then Return ""

            For Each provincie As String In Namen
                Dim gebied = Gebieden(provincie)
                ' For example "3500" fails Antwerpen (2000–2999) and matches Limburg (3500–3999),
                ' while "1700" matches the first Vlaams-Brabant range.
                If gebied.Any(Function(g) (cp >= g.Item1 AndAlso cp <= g.Item2)) Then
                    Return provincie
                End If
            Next

            ' Numbers outside 1000–9999, such as 999 or 10000, fall through to here.
            Return ""
        End Function

    End Module
#Enable Warning BC42025
End Namespace
